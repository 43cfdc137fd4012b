' Lists the serial port names the system reports and prints each with a number starting at 1.
' SelectArduinoPorts accepts that number, and Main subtracts one from it to get back the list
' index.
Imports System.IO.Ports

Module modSerialPorts

    Friend Function GetSerialPorts() As List(Of String)
        Dim ports As New List(Of String)

        Try
            Dim portNames As String() = SerialPort.GetPortNames()
            For Each portName As String In portNames
                Try
                    Using serialPort As New SerialPort(portName)
                        serialPort.Close()
                    End Using

                    If ports.Count = 0 Then
                        Console.WriteLine("Available serial ports:")
                    End If
                    ports.Add(portName)
                    Console.WriteLine("[" & ports.Count.ToString & "] " & portName)
                Catch ex As Exception
                    ' A port whose probe throws is left out, and the count only grows on success,
                    ' so the numbers shown stay consecutive.
                    Console.WriteLine(ex.Message)
                End Try

            Next
            Console.WriteLine("[q] To quit" & vbCrLf)


        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        ' An empty list is returned as it is, so no typed port number can pass the range check.
        If ports.Count = 0 Then
            Console.WriteLine("Found no serial ports. Sorry." & vbCrLf)
        End If


        Return ports
    End Function

End Module
