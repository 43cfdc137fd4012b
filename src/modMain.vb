' Runs the program from start to end. Main installs a Ctrl+C handler on Windows, loops until a
' mode from 1 to 4 and at least one valid port are chosen, keeps the chosen port names in
' SelectedPortNames and hands control to the matching ProcessMode routine. Settings pass between
' these steps through the shared fields in modGlobals rather than through arguments. In mode 4 two
' threads meet at the shared queue: RUN enqueues timestamped serial lines, and ProcessMode_4
' accepts WebSocket clients and calls checkQueue to pass each line on. QuitProgram closes any open
' serial ports and ends the process with code 1.
Imports System.IO.Ports
Imports System.Threading
Imports System.Collections.Concurrent

Module modMain

    Sub Main(args As String())
        ' Registered first, so that on Windows a Ctrl+C during any prompt already goes through
        ' QuitProgram.
        InstallHandler()
        ShowWelcome()

        'Request operational mode
        Do
            ModeGreeting()
            mode = GetMode()
        Loop Until mode >= 1 And mode <= 4


        'Find available serial ports to use
        port_list = GetSerialPorts()


        'Select Arduino ports to use.
        Do
            ArduinoPort = SelectArduinoPorts()
        Loop Until ArduinoPort.Count > 0


        ' Modes 2 to 4 use only SelectedPortNames(0), so a selection such as "1,2" is refused for
        ' them.
        If mode <> 1 Then 'connot connect to the server and save to file quite yet
            If ArduinoPort.Count > 1 Then
                Console.WriteLine("--- Error ---")
                Console.WriteLine("You selected multiple detectors.")
                Console.WriteLine("This options is only compatible when recording to the computer.")
                Console.WriteLine("Exiting...")
                Exit Sub
            End If
        End If

        If ArduinoPort.Count = 1 Then
            Console.WriteLine(vbCrLf & "The selected port is:")
        Else
            Console.WriteLine(vbCrLf & "The selected ports are: ")
        End If

        For i As Integer = 0 To ArduinoPort.Count - 1
            ' The typed numbers are 1-based, so entry 2 maps to port_list(1); SelectedPortNames
            ' keeps the order in which the numbers were typed.
            Dim selected_port_name As String = port_list(ArduinoPort(i) - 1)
            SelectedPortNames.Add(selected_port_name)

            Console.Write(vbTab & "[" & (i + 1).ToString & "] " & selected_port_name)

        Next
        Console.Write(vbCrLf)

        Select Case mode
            Case 1 'Record to computer

                ProcessMode_1()

            Case 2 'Copy data from SD card to computer

                ProcessMode_2()


            Case 3 'Remove data from SD card


                ProcessMode_3()


            Case 4 'Connect to server


                ProcessMode_4()


        End Select


    End Sub

    Sub InstallHandler()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            AddHandler Console.CancelKeyPress, New ConsoleCancelEventHandler(AddressOf Handler)
        End If
    End Sub


    Sub Handler(sender As Object, args As Object)
        Console.WriteLine("You pressed Ctrl+C!")
        Console.WriteLine("Main.Handler()")
        QuitProgram()
    End Sub

    Sub signal_handler(sender As Object, e As ConsoleCancelEventArgs)
        Console.WriteLine("You pressed Ctrl+C!")
        Console.WriteLine("Main.signal_handler()")
        QuitProgram()
    End Sub

    ''' <summary>
    ''' DetectorPorts is keyed 0, 1, 2 and so on, in the order mode 1 adds ports, so counting from 0
    ''' to Count-1 reaches each one.
    ''' </summary>
    Sub QuitProgram()
        If IsNothing(ComPort) = False Then
            ComPort.Close()
        End If

        For i As Integer = 0 To DetectorPorts.Count - 1
            If IsNothing(DetectorPorts(i)) = False Then
                DetectorPorts(i).Close()
            End If
        Next
        Environment.Exit(1)
    End Sub

    ''' <summary>
    ''' Drains every queued line and sends it to each client whose sending flag is still true; a
    ''' client whose send once failed stays in the list but is skipped from then on. The calls are
    ''' late-bound, so any object in clients needs a sending member and a WriteMessage method.
    ''' </summary>
    Sub checkQueue()
        Dim tmp As Object = Nothing
        Dim con As Object
        Do While queue.TryDequeue(tmp)
            For Each con In clients
                If con.sending = True Then
                    con.WriteMessage(tmp)
                End If
            Next
        Loop
    End Sub


    Class DataCollectionProcess
        Dim queue As Queue(Of Object)
        Dim comport As SerialPort

        Public Sub New(queue As Queue(Of Object))
            Me.queue = queue
            comport = New SerialPort(SelectedPortNames(0))
            comport.BaudRate = 9600
            comport.DataBits = 8
            comport.Parity = Parity.None
            comport.StopBits = StopBits.One
        End Sub


        Public Sub Close()
            comport.Close()
        End Sub


        ''' <summary>
        ''' Draws an exponentially distributed waiting time from a uniform Rnd value u in [0, 1);
        ''' because 1 - u stays above zero, the logarithm is finite. With rate 2 and u = 0.5 the
        ''' result is ln 2 / 2, about 0.35.
        ''' </summary>
        Public Function NextTime(rate As Double) As Double
            Return -Math.Log(1.0 - Rnd()) / rate
        End Function

    End Class

    Sub Console_CancelKeyPress(sender As Object, e As ConsoleCancelEventArgs)
        ' Cancelling the event keeps the process running after Ctrl+C, unless a handler registered
        ' earlier, such as Handler on Windows, has already ended it.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Serves the detector's lines to the pages that connect to ws://localhost:9090/. Clients are
    ''' accepted on this thread only, so checkQueue never sees the list change.
    ''' </summary>
    Private Sub ProcessMode_4()
        Try
            AddHandler Console.CancelKeyPress, New ConsoleCancelEventHandler(AddressOf signal_handler)

            ComPort = New SerialPort(SelectedPortNames(0)) 'stores the id name of the serial used
            ComPort.BaudRate = 9600
            ComPort.DataBits = 8
            ComPort.Parity = Parity.None
            ComPort.StopBits = StopBits.One
            ' The port is opened before the reader thread starts, because RUN calls ReadLine on it
            ' right away.
            ComPort.Open()

            Dim listener As New System.Net.HttpListener()
            listener.Prefixes.Add("http://localhost:9090/")
            listener.Start()
            Console.WriteLine("Page connects to: ws://localhost:9090/")

            Dim thread As New Thread(AddressOf RUN)
            thread.Start()

            ' Only one accept is pending at a time and it is polled; once it completes, the
            ' request is upgraded to a WebSocket with no subprotocol and a new accept is started.
            Dim request As Task(Of System.Net.HttpListenerContext) = listener.GetContextAsync()
            Do Until BreakReading = True
                If request.IsCompleted Then
                    clients.Add(New clsWebSocket(request.Result.AcceptWebSocketAsync(Nothing).Result.WebSocket))
                    request = listener.GetContextAsync()
                End If
                checkQueue()
                Threading.Thread.Sleep(10)
            Loop

        Catch ex As Exception
            Console.WriteLine("modMain.ProcessMode_4() Error: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Ends quietly when QuitProgram closes the port under ReadLine.
    ''' </summary>
    Private Sub RUN()

        Try
            Do Until BreakReading = True
                Dim data As String = ComPort.ReadLine()
                queue.Enqueue(DateTime.Now.ToString & " " & data)
            Loop
        Catch ex As ObjectDisposedException
        End Try

    End Sub

    Private Class Background
        Public comport As SerialPort
        Public queue As ConcurrentQueue(Of String)

        Public Sub New()
            queue = New ConcurrentQueue(Of String)
        End Sub

        Public Sub RUN()
            Console.WriteLine("Running...")
            Do
                Dim data As String = comport.ReadLine
                queue.Enqueue(DateTime.Now.ToString & " " & data)
            Loop

        End Sub



    End Class


End Module
