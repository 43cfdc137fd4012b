' Erases all files on the detector's SD card after the user confirms. It opens the first selected
' port, checks that the first line is the SD card marker, sends "remove" and echoes every reply
' until "Done...". Every path through ProcessMode_3 ends the process with code 0.
Imports System.IO.Ports
Imports System.Threading

Module modMode_3

    Friend Sub ProcessMode_3()

        Console.WriteLine(vbLf & "Are you sure that you want to remove all files from SD card?")
        Dim result As String = Console.ReadLine

        ' Only these four exact spellings confirm; "Yes" or any other text exits without touching
        ' the card.
        If result = "y" Or result = "yes" Or result = "Y" Or result = "YES" Then
            AddHandler Console.CancelKeyPress, New ConsoleCancelEventHandler(AddressOf Console_CancelKeyPress)

            Dim ComPort As New SerialPort(SelectedPortNames(0)) 'stores the id name of the serial used
            ComPort.BaudRate = 9600
            ComPort.DataBits = 8
            ComPort.Parity = Parity.None
            ComPort.StopBits = StopBits.One
            ComPort.Open()

            Dim card_status As String = ComPort.ReadLine.Trim

            If card_status = "CosmicWatchDetector" Then
                Thread.Sleep(1000)

                ComPort.Write("remove")

                Dim msg As String

                Do
                    ' The "Done..." line is echoed too, because the check comes after printing.
                    msg = ComPort.ReadLine()

                    Console.WriteLine(msg)
                Loop Until msg.Trim() = "Done..."

                Console.WriteLine("Finished deleting files.")
                ComPort.Close()
                Environment.Exit(0)

            Else
                Console.WriteLine("--- Error ---")
                Console.WriteLine("You are trying to remove files from the microSD card.")
                Console.WriteLine("Is there an SD card inserted?")
                Console.WriteLine("Do you have the correct code on the Arduino? SDCard.ino")
                Console.WriteLine("Exiting ...")
                Environment.Exit(0)

            End If
        Else
            Console.WriteLine("Exiting ...")
            Environment.Exit(0)

        End If
    End Sub


End Module
