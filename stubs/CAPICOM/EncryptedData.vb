' Replacement of the CAPICOM COM library: data encrypted with a secret, by DES or AES as the algorithm's name says,
' under a key derived from the secret and a random salt. The message is Base64 of the algorithm (1 byte), salt
' (8 bytes), IV (one block) and cipher text, so that Decrypt reads a message of either algorithm.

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
        Using Cipher As SymmetricAlgorithm = NewCipher(Algorithm.Name, Salt)
            Cipher.GenerateIV()
            Dim Plain As Byte() = Text.Encoding.Unicode.GetBytes(Content)
            Return Convert.ToBase64String({CByte(Algorithm.Name)}.Concat(Salt).Concat(Cipher.IV).Concat(Cipher.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length)).ToArray())
        End Using
    End Function

    Public Sub Decrypt(ByVal EncryptedMessage As String)
        Dim Data As Byte() = Convert.FromBase64String(EncryptedMessage)
        Using Cipher As SymmetricAlgorithm = NewCipher(CType(Data(0), CAPICOM_ENCRYPTION_ALGORITHM), Data.Skip(1).Take(8).ToArray())
            Dim Start As Integer = 9 + Cipher.BlockSize \ 8
            Cipher.IV = Data.Skip(9).Take(Start - 9).ToArray()
            Content = Text.Encoding.Unicode.GetString(Cipher.CreateDecryptor().TransformFinalBlock(Data, Start, Data.Length - Start))
        End Using
    End Sub

    ' AES takes its longest key, as CAPICOM_ENCRYPTION_KEY_LENGTH_MAXIMUM asks.
    Private Function NewCipher(ByVal Name As CAPICOM_ENCRYPTION_ALGORITHM, ByVal Salt As Byte()) As SymmetricAlgorithm
        NewCipher = If(Name = CAPICOM_ENCRYPTION_ALGORITHM.CAPICOM_ENCRYPTION_ALGORITHM_AES, CType(Aes.Create(), SymmetricAlgorithm), DES.Create())
        NewCipher.Key = New Rfc2898DeriveBytes(Secret, Salt, 1000).GetBytes(NewCipher.KeySize \ 8)
    End Function
End Class

Public Class Algorithm
    Public Property Name As CAPICOM_ENCRYPTION_ALGORITHM = CAPICOM_ENCRYPTION_ALGORITHM.CAPICOM_ENCRYPTION_ALGORITHM_DES
    Public Property KeyLength As CAPICOM_ENCRYPTION_KEY_LENGTH = CAPICOM_ENCRYPTION_KEY_LENGTH.CAPICOM_ENCRYPTION_KEY_LENGTH_MAXIMUM
End Class
