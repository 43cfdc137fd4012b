Public Class clsWebSocket

End Class

Friend Class WSHandler

End Class
