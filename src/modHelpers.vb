''' <summary>
''' Rewrites path separators for the running platform, using backslashes on Windows NT and forward
''' slashes elsewhere, and can add one trailing separator so a file name can be appended directly;
''' for example, "out/SD" with AddTrailingSlash on Windows becomes "out\SD\".
''' </summary>
Module modHelpers


    Public Function CorrectPath(InputStr As String, AddTrailingSlash As Boolean) As String
        Dim ReturnStr As String = ""

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ReturnStr = InputStr.Replace("/", "\")
            If AddTrailingSlash Then
                If ReturnStr.EndsWith("\") = False Then
                    ReturnStr &= "\"
                End If
            End If
        Else
            ReturnStr = InputStr.Replace("\", "/")
            If AddTrailingSlash Then
                If ReturnStr.EndsWith("/") = False Then
                    ReturnStr &= "/"
                End If
            End If
        End If

        Return ReturnStr
    End Function
End Module
