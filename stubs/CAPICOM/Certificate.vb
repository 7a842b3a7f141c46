' Replacement of the CAPICOM COM library: a certificate, its key usage and its validity (the chain is built
' by System.Security.Cryptography without revocation checks and fails on what the check flags ask for).

Public Class Certificate
    Private ReadOnly X509 As X509Certificate2
    Private Status As CertificateStatus

    Public Sub New()
    End Sub

    Friend Sub New(ByVal Cert As X509Certificate2)
        X509 = Cert
    End Sub

    Public ReadOnly Property SubjectName As String
        Get
            Return X509.Subject
        End Get
    End Property

    ' Mono's X509Certificate2 drops a stored key whose private exponent or CRT values are shorter than full length
    ' (about one RSA key in 25); the key is still in Mono's key store, in the container that Mono names, as certmgr
    ' -importKey does, by the hex hash of the certificate's to-be-signed part under its signature's hash algorithm.
    Public ReadOnly Property HasPrivateKey As Boolean
        Get
            If X509.HasPrivateKey Then Return True
            Dim Raw As Byte() = X509.RawData, Length As Integer
            Dim Start As Integer = DerHeader(Raw, 0, Length)
            Dim Header As Integer = DerHeader(Raw, Start, Length)
            Dim Hash As Byte() = HashAlgorithm.Create(X509.SignatureAlgorithm.FriendlyName.Replace("RSA", "")).ComputeHash(Raw, Start, Header + Length)
            Try
                Using Key As New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = BitConverter.ToString(Hash).Replace("-", ""), .Flags = CspProviderFlags.UseExistingKey})
                    Return Not Key.PublicOnly
                End Using
            Catch ex As CryptographicException
                Return False
            End Try
        End Get
    End Property

    ' The size of the DER header at Start; Length gets the size of its content.
    Private Shared Function DerHeader(ByVal Raw As Byte(), ByVal Start As Integer, ByRef Length As Integer) As Integer
        Dim Bytes As Integer = If(Raw(Start + 1) < &H80, 0, Raw(Start + 1) And &H7F)
        Length = If(Bytes = 0, Raw(Start + 1), 0)
        For I As Integer = 1 To Bytes
            Length = Length * 256 + Raw(Start + 1 + I)
        Next
        Return 2 + Bytes
    End Function

    Public ReadOnly Property KeyUsage As KeyUsage
        Get
            Return New KeyUsage(X509)
        End Get
    End Property

    ' The same status each time, so that its CheckFlag stays set.
    Public ReadOnly Property IsValid As CertificateStatus
        Get
            If Status Is Nothing Then Status = New CertificateStatus(X509)
            Return Status
        End Get
    End Property

    ' The certificate's DER bytes in Base64, on one line.
    Public Function Export(ByVal EncodingType As CAPICOM_ENCODING_TYPE) As String
        Return Convert.ToBase64String(X509.RawData)
    End Function
End Class

Public Class KeyUsage
    Private ReadOnly X509 As X509Certificate2

    Friend Sub New(ByVal Cert As X509Certificate2)
        X509 = Cert
    End Sub

    ' False when the certificate has no key usage extension.
    Public ReadOnly Property IsDigitalSignatureEnabled As Boolean
        Get
            Dim Ext As X509Extension = X509.Extensions("2.5.29.15")
            If Ext Is Nothing Then Return False
            Return (New X509KeyUsageExtension(Ext, Ext.Critical).KeyUsages And X509KeyUsageFlags.DigitalSignature) <> 0
        End Get
    End Property
End Class

Public Class CertificateStatus
    Private ReadOnly X509 As X509Certificate2

    Public Property CheckFlag As CAPICOM_CHECK_FLAG = CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT Or CAPICOM_CHECK_FLAG.CAPICOM_CHECK_SIGNATURE_VALIDITY Or CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY

    Friend Sub New(ByVal Cert As X509Certificate2)
        X509 = Cert
    End Sub

    Public ReadOnly Property Result As Boolean
        Get
            Dim Chain As New X509Chain
            Chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            Chain.Build(X509)
            Dim Found As X509ChainStatusFlags = X509ChainStatusFlags.NoError
            For Each S As X509ChainStatus In Chain.ChainStatus
                Found = Found Or S.Status
            Next
            For Each E As X509ChainElement In Chain.ChainElements
                For Each S As X509ChainStatus In E.ChainElementStatus
                    Found = Found Or S.Status
                Next
            Next
            Return Not (Fails(Found, X509ChainStatusFlags.UntrustedRoot, CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT) OrElse
                        Fails(Found, X509ChainStatusFlags.PartialChain, CAPICOM_CHECK_FLAG.CAPICOM_CHECK_COMPLETE_CHAIN) OrElse
                        Fails(Found, X509ChainStatusFlags.NotSignatureValid, CAPICOM_CHECK_FLAG.CAPICOM_CHECK_SIGNATURE_VALIDITY) OrElse
                        Fails(Found, X509ChainStatusFlags.NotTimeValid, CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY))
        End Get
    End Property

    Private Function Fails(ByVal Found As X509ChainStatusFlags, ByVal Status As X509ChainStatusFlags, ByVal Check As CAPICOM_CHECK_FLAG) As Boolean
        Return (Found And Status) <> 0 AndAlso (CheckFlag And Check) <> 0
    End Function
End Class
