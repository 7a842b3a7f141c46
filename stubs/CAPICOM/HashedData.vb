' Replacement of the CAPICOM COM library: the hash of strings (of their UTF-16 bytes, as the COM library hashes a string),
' by MD5 (the one algorithm the program asks for); Value is the digest in upper-case hex.

Public Class HashedData
    Private ReadOnly Data As New IO.MemoryStream

    Public Property Algorithm As CAPICOM_HASH_ALGORITHM = CAPICOM_HASH_ALGORITHM.CAPICOM_HASH_ALGORITHM_MD5

    Public Sub Hash(ByVal NewData As String)
        Dim Bytes As Byte() = Text.Encoding.Unicode.GetBytes(NewData)
        Data.Write(Bytes, 0, Bytes.Length)
    End Sub

    Public ReadOnly Property Value As String
        Get
            Return BitConverter.ToString(MD5.Create().ComputeHash(Data.ToArray())).Replace("-", "")
        End Get
    End Property
End Class
