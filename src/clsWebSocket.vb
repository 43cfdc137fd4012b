''' <summary>
''' One connected page. checkQueue reads sending and calls WriteMessage late-bound.
''' </summary>
Public Class clsWebSocket

    'True once the handshake is done, false once a send fails because the page went away
    Public sending As Boolean = False

    Private socket As System.Net.WebSockets.WebSocket

    Public Sub New(socket As System.Net.WebSockets.WebSocket)
        Me.socket = socket
        sending = True
    End Sub

    ''' <summary>
    ''' Sends the message's text as one text frame.
    ''' </summary>
    Public Sub WriteMessage(message As Object)
        Try
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(message.ToString)
            socket.SendAsync(New ArraySegment(Of Byte)(bytes), System.Net.WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait()
        Catch ex As Exception
            sending = False
        End Try
    End Sub

End Class

Friend Class WSHandler

End Class
