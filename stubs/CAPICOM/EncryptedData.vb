' Replacement of the CAPICOM COM library: data encrypted with a secret, by DES (the one algorithm the program asks for)
' under a key derived from the secret and a random salt. The message is Base64 of salt (8 bytes), IV (8 bytes) and cipher text.

Public Class EncryptedData
    Private Secret As String

    Public ReadOnly Property Algorithm As New Algorithm

    ' Kept as its UTF-16 bytes, as the COM library does with a string.
    Public Property Content As String

    Public Sub SetSecret(ByVal NewSecret As String)
        Secret = NewSecret
    End Sub

    Public Function Encrypt(ByVal EncodingType As CAPICOM_ENCODING_TYPE) As String
        Dim Salt(7) As Byte
        RandomNumberGenerator.Create().GetBytes(Salt)
        Using Cipher As DES = NewDES(Salt)
            Cipher.GenerateIV()
            Dim Plain As Byte() = Text.Encoding.Unicode.GetBytes(Content)
            Return Convert.ToBase64String(Salt.Concat(Cipher.IV).Concat(Cipher.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length)).ToArray())
        End Using
    End Function

    Public Sub Decrypt(ByVal EncryptedMessage As String)
        Dim Data As Byte() = Convert.FromBase64String(EncryptedMessage)
        Using Cipher As DES = NewDES(Data.Take(8).ToArray())
            Cipher.IV = Data.Skip(8).Take(8).ToArray()
            Content = Text.Encoding.Unicode.GetString(Cipher.CreateDecryptor().TransformFinalBlock(Data, 16, Data.Length - 16))
        End Using
    End Sub

    Private Function NewDES(ByVal Salt As Byte()) As DES
        NewDES = DES.Create()
        NewDES.Key = New Rfc2898DeriveBytes(Secret, Salt, 1000).GetBytes(8)
    End Function
End Class

Public Class Algorithm
    Public Property Name As CAPICOM_ENCRYPTION_ALGORITHM = CAPICOM_ENCRYPTION_ALGORITHM.CAPICOM_ENCRYPTION_ALGORITHM_DES
    Public Property KeyLength As CAPICOM_ENCRYPTION_KEY_LENGTH = CAPICOM_ENCRYPTION_KEY_LENGTH.CAPICOM_ENCRYPTION_KEY_LENGTH_MAXIMUM
End Class
