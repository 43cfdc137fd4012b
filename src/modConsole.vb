''' <summary>
''' Drives the console dialogue: it prints the greeting and the mode menu, turns the typed choice
''' into a mode number, and parses a comma-separated list of port numbers against port_list, which
''' GetSerialPorts must fill first. Typing h shows help and q ends the process at either prompt. In
''' both of those cases, and for any input it cannot use, the prompt returns a value Main treats as
''' invalid, so Main simply asks again.
''' </summary>
Module modConsole

    Friend Sub ShowWelcome()
        Console.WriteLine(vbCrLf & "             Welcome to:   ")
        Console.WriteLine("CosmicWatch: The Desktop Muon Detector" & vbCrLf)
    End Sub

    Friend Sub ModeGreeting()
        Console.WriteLine("What would you like to do:")
        Console.WriteLine("[1] Record data on the computer")
        Console.WriteLine("[2] Copy data files from SD card to your computer")
        Console.WriteLine("[3] Remove files from SD card")
        Console.WriteLine("[4] Connect to server: www.cosmicwatch.lns.mit.edu")
        Console.WriteLine("[h] Help")
        Console.WriteLine("[q] To quit" & vbCrLf)
    End Sub


    ''' <summary>
    ''' Returns -1 unless the trimmed input is numeric, so h, empty input and text all make Main's
    ''' loop show the menu again; a numeric value outside 1 to 4 is returned here and rejected by
    ''' Main.
    ''' </summary>
    Friend Function GetMode() As Integer
        Dim mode As Integer = -1
        Dim input_str As String = ""
        Try
            input_str = Console.ReadLine.Trim()
        Catch ex As Exception
            ' At end of input ReadLine gives Nothing and Trim throws, so input_str stays empty and
            ' the result is -1.
            Console.WriteLine(ex.Message)
        End Try

        If input_str.ToLower = "h" Then
            print_help1()
        ElseIf input_str.ToLower = "q" Then
            Environment.Exit(0)
        ElseIf IsNumeric(input_str) Then
            mode = input_str
            Console.WriteLine(vbCrLf & "Selected operation: " & input_str & vbCrLf)
        End If

        Return mode
    End Function

    Friend Function SelectArduinoPorts() As Integer()
        Dim port_indices As New List(Of Integer)
        Console.WriteLine(vbCrLf)
        ' Reads the global mode set by Main, since only mode 1 accepts several detectors.
        If mode = 1 Then
            Console.WriteLine("Selected a ports where Arduino is connected.")
            Console.WriteLine("Separate values with comma. ")
        Else
            Console.WriteLine("Selected a port where Arduino is connected.")
        End If

        Console.WriteLine(vbCrLf)

        Dim input_str As String = Console.ReadLine()

        If input_str.Trim.ToLower = "h" Then
            print_help1()
        ElseIf input_str.Trim.ToLower = "q" Then
            Environment.Exit(0)
        Else

            ' An entry is kept only if it is numeric, lies within 1 to port_list.Count and was not
            ' already chosen; with three ports, "2, 5, 2, x" gives just {2}, and no valid entry
            ' gives an empty array that Main answers by asking again.
            Dim splt() As String = input_str.Split(","c, StringSplitOptions.TrimEntries)
            For Each s As String In splt
                If IsNumeric(s) Then
                    If CInt(s) >= 1 And CInt(s) <= port_list.Count Then
                        If port_indices.Contains(s) = False Then
                            port_indices.Add(s)
                        End If
                    End If
                End If
            Next
        End If

        Return port_indices.ToArray

    End Function

    Friend Sub print_help1()
        Console.WriteLine(vbCrLf & "===================== HELP =======================")
        Console.WriteLine("This code looks through the serial ports. ")
        Console.WriteLine("You can select multiple ports with by separating the port number with commas.")
        Console.WriteLine("You must select which port contains the Arduino." & vbCrLf)

        Console.WriteLine("If you have problems, check the following:")

        Console.WriteLine("1. Is your Arduino connected to the serial USB port?" & vbCrLf)

        Console.WriteLine("2. Check that you have the correct drivers installed:" & vbCrLf)
        Console.WriteLine(vbTab & "MacOS: CH340g driver (try: https://ch340-driver.example/mac-os-x-driver)")
        Console.WriteLine(vbTab & "Windows: no dirver needed")
        Console.WriteLine(vbTab & "Linux: no driver needed" & vbCrLf)


    End Sub


End Module
