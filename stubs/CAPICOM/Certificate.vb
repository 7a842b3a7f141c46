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

    Public ReadOnly Property HasPrivateKey As Boolean
        Get
            Return X509.HasPrivateKey
        End Get
    End Property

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
