' Stand-in for the muon detector, an Arduino on a serial port. It speaks the detector's side of the
' serial protocol on standard input and output, lines ending in CR LF, and exits when its input
' ends. stubs/detector.sh joins it to a pseudo-terminal. The event values are drawn at random.
'   (no option)    the plain sketch: five header lines, "Device ID: NAME", then event lines
'   --sd DIR       the SD-card sketch, DIR playing the card: waits for "read", "remove" or "write";
'                  a blank line follows each file that it reads out
'   --sd-failed    the SD-card sketch with no card, then as the plain sketch
'   --name NAME    the device name
Module Detector

    'Greeting line of the SD-card sketch, as the program compares it
    Const SdGreeting As String = "CosmicWatchDetector"

    'Last text received
    Dim received As String = ""

    Sub Main(args As String())
        Dim name As String = "StandIn"
        Dim sdDir As String = Nothing
        Dim sdFailed As Boolean = False
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--name" Then
                i += 1
                name = args(i)
            ElseIf args(i) = "--sd" Then
                i += 1
                sdDir = args(i)
            ElseIf args(i) = "--sd-failed" Then
                sdFailed = True
            End If
        Next

        Dim reader As New Threading.Thread(AddressOf ReadInput)
        reader.IsBackground = True
        reader.Start()

        If sdFailed Then
            Send("SD initialization failed")
            Send("Recording without the SD card")
        ElseIf IsNothing(sdDir) = False Then
            Send(SdGreeting)
            Send("Device ID: " & name)

            Dim command As String = WaitForCommand()
            If command = "read" Then
                For Each path As String In IO.Directory.GetFiles(sdDir).Order()
                    Send("opening: " & IO.Path.GetFileName(path))
                    For Each line As String In IO.File.ReadAllLines(path)
                        Send(line)
                    Next
                    Send("EOF")
                    Send("")
                Next
                Send("Done")
            ElseIf command = "remove" Then
                For Each path As String In IO.Directory.GetFiles(sdDir).Order()
                    IO.File.Delete(path)
                    Send("Deleted: " & IO.Path.GetFileName(path))
                Next
                Send("Done...")
            End If
            If command <> "write" Then
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
            End If
            Send("Writing to the SD card as well")
        End If

        PlainSketch(name)
    End Sub

    ''' <summary>
    ''' Five header lines and the name, then one event line at exponentially distributed intervals,
    ''' about three a second: event count, time in ms, ADC value, SiPM mV, dead time in ms,
    ''' temperature.
    ''' </summary>
    Sub PlainSketch(name As String)
        Dim rng As New Random()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim count As Integer = 0
        Dim deadTime As Integer = 0

        Send("##########################################################################")
        Send("### Muon detector stand-in, values drawn at random")
        Send("### Event Time[ms] ADC[0-1023] SiPM[mV] Deadtime[ms] Temp[C]")
        Send("##########################################################################")
        Send("### Event lines follow the device name")
        Send("Device ID: " & name)

        Do
            Threading.Thread.Sleep(CInt(-Math.Log(1.0 - rng.NextDouble()) / 3.0 * 1000))
            count += 1
            deadTime += rng.Next(1, 5)
            Dim adc As Integer = rng.Next(0, 1024)
            Send(String.Join(" ", count, clock.ElapsedMilliseconds, adc, (adc * 0.35).ToString("0.00", Globalization.CultureInfo.InvariantCulture),
                             deadTime, (20 + rng.NextDouble() * 5).ToString("0.00", Globalization.CultureInfo.InvariantCulture)))
        Loop
    End Sub

    Sub Send(line As String)
        Console.Out.Write(line & vbCrLf)
    End Sub

    ''' <summary>
    ''' Commands arrive with no newline, so the received text is searched for each one.
    ''' </summary>
    Function WaitForCommand() As String
        Do
            For Each command As String In {"read", "remove", "write"}
                If received.Contains(command) Then
                    Return command
                End If
            Next
            Threading.Thread.Sleep(20)
        Loop
    End Function

    Sub ReadInput()
        Dim input As IO.Stream = Console.OpenStandardInput()
        Dim buffer(255) As Byte
        Do
            Dim n As Integer = input.Read(buffer, 0, buffer.Length)
            If n = 0 Then
                Environment.Exit(0)
            End If
            ' The longest command has six letters, so the last few are enough.
            received = Right(received & Text.Encoding.ASCII.GetString(buffer, 0, n), 12)
        Loop
    End Sub

End Module
