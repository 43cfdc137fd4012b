' Records events from one or more detectors into a single text file. ProcessMode_1 opens each
' selected port, works through its start-up lines to find the header and the device name, and
' registers the port in DetectorPorts under the same index as its name in DeviceNames. It then
' writes the header, the device list and a blank line, and polls every port in turn without end,
' writing each line with a timestamp and the detector's name. The loop has no exit of its own:
' Ctrl+C reaches SignalHandler, whose QuitProgram closes all the ports and ends the process.
Imports System.IO.Ports
Imports System.Threading

Module modMode_1

    Friend Sub ProcessMode_1()


        Dim data_path As String = System.IO.Directory.GetCurrentDirectory()
        Dim header1 As String = ""
        Dim header2 As String = ""
        Dim header3 As String = ""
        Dim header4 As String = ""
        Dim header5 As String = ""
        Dim device_name As String = ""
        Dim filename As String = ""

        Try
            Console.WriteLine("Enter file name (default: " & data_path & "/CW_data.txt):")
            filename = Console.ReadLine()
            Dim DeviceNames As New List(Of String)

            If filename = "" Then
                filename = data_path & "/CW_data.txt"
            End If
            ' A name typed with either separator is rewritten for the platform; for example,
            ' "runs\a.txt" becomes "runs/a.txt" outside Windows.
            filename = CorrectPath(filename, False)

            Console.WriteLine("Saving data to: " & filename)
            AddHandler Console.CancelKeyPress, New ConsoleCancelEventHandler(AddressOf SignalHandler)

            For i As Integer = 0 To ArduinoPort.Count - 1

                Dim ComPort As New SerialPort(SelectedPortNames(i))  'stores the id name of the serial used
                ComPort.BaudRate = 9600
                ComPort.DataBits = 8
                ComPort.Parity = Parity.None
                ComPort.StopBits = StopBits.One
                Thread.Sleep(1000)

                ComPort.Open() 'Opens the serial port
                header1 = ComPort.ReadLine()

                ' When the first line reports a failed SD start, one more line is skipped and the
                ' line after it becomes header1.
                If header1.Contains("SD initialization failed") Then
                    Console.WriteLine("...SDCard.ino detected.")
                    Console.WriteLine("...SDcard initialization failed.")
                    ComPort.ReadLine()
                    header1 = ComPort.ReadLine()
                End If

                ' When this marker arrives, one line is skipped and "write" is sent; after one
                ' more skipped line, the next line becomes header1.
                If header1.Contains("CosmicWatchDetector") Then
                    Console.WriteLine("...SDCard.ino code detected.")
                    Console.WriteLine("...SDcard intialized correctly.")
                    ComPort.ReadLine()


                    ComPort.Write("write")
                    ComPort.ReadLine()
                    header1 = ComPort.ReadLine()
                End If


                ' Each port overwrites the header variables, so the file gets the header of the
                ' last port opened.
                header2 = ComPort.ReadLine()
                header3 = ComPort.ReadLine()
                header4 = ComPort.ReadLine()
                header5 = ComPort.ReadLine()
                device_name = ComPort.ReadLine.Trim()
                If device_name.Contains("Device ID: ") Then
                    ' For example, "Device ID: Alpha" leaves "Alpha"; a line without that prefix
                    ' is used whole.
                    device_name = device_name.Split("Device ID: ", StringSplitOptions.None).Last
                End If

                DeviceNames.Add(device_name)

                ' The key comes from the current count (0, 1, 2 and so on), which matches index i
                ' in DeviceNames and in the polling loop.
                DetectorPorts.Add(DetectorPorts.Count, ComPort)

            Next

            Using sw As New System.IO.StreamWriter(filename)
                ' AutoFlush pushes each line to disk at once, since the process ends through
                ' Environment.Exit without ever leaving this Using block.
                sw.AutoFlush = True
                sw.WriteLine(header1)
                sw.WriteLine(header2)
                sw.WriteLine(header3)
                sw.WriteLine(header4)
                sw.WriteLine(header5)

                Dim str_names As String = ""
                Console.WriteLine(vbCrLf & "-- Detector Names --")
                For i As Integer = 0 To DeviceNames.Count - 1
                    Console.WriteLine(DeviceNames(i))
                    ' A name containing ÿ or ? triggers the naming warning and ends the mode.
                    If DeviceNames(i).Contains("ÿ"c) Or DeviceNames(i).Contains("?") Then
                        Console.WriteLine("--- Error ---")
                        Console.WriteLine("You should name your CosmicWatch Detector first.")
                        Console.WriteLine("Simply change the DetName variable in the Naming.ino script,")
                        Console.WriteLine("and upload the code to your Arduino.")
                        Console.WriteLine("Exiting ...")
                        ' Leaving the Using block closes the file with only the header lines
                        ' written.
                        Exit Sub
                    End If
                Next

                Console.WriteLine(vbCrLf & "Taking data ...")
                Console.WriteLine("Press Ctl+C to terminate process")

                If ArduinoPort.Count > 1 Then
                    For i As Integer = 0 To ArduinoPort.Count - 1
                        ' With two detectors named A and B this gives "A, B, "; a single detector
                        ' gives just "A".
                        str_names &= DeviceNames(i) & ", "
                    Next
                Else
                    str_names &= DeviceNames(0)
                End If

                sw.WriteLine("Device ID(s): " & str_names)


                sw.WriteLine()


                Do
                    For i As Integer = 0 To ArduinoPort.Count - 1
                        ' Only ports with waiting bytes are read, so a quiet detector does not
                        ' hold up the others; "got-it" is sent back after each line is written.
                        If DetectorPorts(i).BytesToRead > 0 Then
                            Dim data As String = DetectorPorts(i).ReadLine().Trim()
                            sw.WriteLine(DateTime.Now.ToString & " " & data & " " & DeviceNames(i))
                            DetectorPorts(i).Write("got-it")
                        End If
                    Next

                Loop
            End Using

        Catch ex As Exception
            Console.WriteLine("ProcessMode_1() Erroro: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub


    Private Sub SignalHandler(sender As Object, e As ConsoleCancelEventArgs)
        Console.WriteLine("modMode_1.SignalHandler()")
        QuitProgram()
    End Sub


End Module
