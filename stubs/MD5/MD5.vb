' Replacement of the MD5 COM class: MD5File gives the MD5 of a file's bytes as hex text,
' computed with System.Security.Cryptography.
Namespace MD5

    Public Interface MD5Class
        Function MD5File(ByVal text As String, ByVal fileName As String) As String
    End Interface

    Public Class MD5ClassClass
        Implements MD5Class

        ' text is not used: callers pass a fixed string; only the file's bytes are hashed.
        Public Function MD5File(ByVal text As String, ByVal fileName As String) As String Implements MD5Class.MD5File
            Using md As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create(),
                  fs As New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Return BitConverter.ToString(md.ComputeHash(fs)).Replace("-", "")
            End Using
        End Function
    End Class

End Namespace
