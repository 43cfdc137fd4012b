' Copies every file from the detector's SD card into a local folder. After checking that the first
' line from the port is the SD card marker, ProcessMode_2 reads the device name, sends "read" and
' then follows markers in the stream. A line with "opening:" starts a new local file, "EOF" closes
' it, other lines go into the open file, and "Done" closes the port and ends the process.
Imports System.IO.Ports

Module modMode_2


    Friend Sub ProcessMode_2()

        Dim data_path As String = System.IO.Directory.GetCurrentDirectory()
        Dim sdDir As String = ""
        Dim device_name As String = ""
        Dim sdFileName As String = ""
        Dim sw As System.IO.StreamWriter = Nothing

        Try
            Console.WriteLine("Enter location to save SD data (default: " & data_path & "/SDFiles):")
            sdDir = Console.ReadLine()

            If sdDir = "" Then
                sdDir = data_path & "/SDFiles"
            End If


            ' The trailing separator lets a file name be appended straight to sdDir below.
            sdDir = CorrectPath(sdDir, True)

            If System.IO.Directory.Exists(sdDir) = False Then
                System.IO.Directory.CreateDirectory(sdDir)
            End If

            AddHandler Console.CancelKeyPress, New ConsoleCancelEventHandler(AddressOf signal_handler)


            ComPort = New SerialPort(SelectedPortNames(0)) 'stores the id name of the serial used
            ComPort.BaudRate = 9600
            ComPort.DataBits = 8
            ComPort.Parity = Parity.None
            ComPort.StopBits = StopBits.One
            ComPort.Open()

            Dim card_status As String = ComPort.ReadLine.Trim()

            If card_status = "CosmicWatchDetector" Then


                Threading.Thread.Sleep(1000)

                device_name = ComPort.ReadLine()

                Console.WriteLine(vbCrLf & "-- Detector Name --")
                Console.WriteLine(device_name)

                ComPort.Write("read")
                Dim i As Integer = 0'data as lines separate by a new line.
                Do

                    Dim cmd As String = ComPort.ReadLine()

                    ' A line containing Done ends the whole process with code 0 once the port is
                    ' closed.
                    If cmd.Contains("Done") Then
                        ComPort.Close()
                        Environment.Exit(0)
                    ElseIf cmd.Contains("opening:") Then
                        ' The last space-separated word, cut at ".txt", gives the name, so
                        ' "opening: run3.txt" saves to sdDir followed by "run3.txt".
                        sdFileName = sdDir + cmd.Split(" "c, StringSplitOptions.None).Last.Split(".txt", StringSplitOptions.None)(0) + ".txt"

                        Console.WriteLine("Saving to: " & sdFileName)
                        ' An existing file of the same name is overwritten, since append is False.
                        sw = New System.IO.StreamWriter(sdFileName, False)
                        i = 0

                    ElseIf cmd.Contains("EOF") Then
                        If IsNothing(sw) = False Then
                            sw.Close()
                            sw = Nothing
                        End If
                    Else
                        ' Lines that arrive outside a file, before its "opening:" marker or after
                        ' its "EOF", have no file and are dropped.
                        If IsNothing(sw) = False Then
                            sw.WriteLine(cmd)
                        End If
                        i += 1
                    End If

                Loop

            Else

                Console.WriteLine("--- Error ---")
                Console.WriteLine("You are trying to read from the SD card.")
                Console.WriteLine("Have you uploaded SDCard.ino to the Arduino?")
                Console.WriteLine("Is there a microSD card inserted into the detector?")
                Console.WriteLine("Exiting ...")

            End If


        Catch ex As Exception
            ' Closing the writer here keeps the lines received before the failure in the file.
            If IsNothing(sw) = False Then
                sw.Close()
            End If
            Console.WriteLine("modMode_2.ProcessMode_2() Error: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try


    End Sub

End Module
