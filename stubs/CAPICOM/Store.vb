' Replacement of the CAPICOM COM library: a certificate store, over Mono's stores of the current user.
' The smart card's store is a device stand-in: Mono's current-user store named "SmartCard" holds the card's certificates.

Public Class Store
    Private Certs As New X509Certificate2Collection

    Public Sub Open(ByVal Location As CAPICOM_STORE_LOCATION, ByVal StoreName As String, ByVal OpenMode As CAPICOM_STORE_OPEN_MODE)
        If Location = CAPICOM_STORE_LOCATION.CAPICOM_SMART_CARD_USER_STORE Then StoreName = "SmartCard"
        Dim X509 As New X509Store(StoreName, StoreLocation.CurrentUser)
        X509.Open(OpenFlags.ReadOnly)
        Certs = New X509Certificate2Collection(X509.Certificates) ' a copy: Mono empties the store's own on Close
        X509.Close()
    End Sub

    Public ReadOnly Property Certificates As Certificates
        Get
            Return New Certificates(From C As X509Certificate2 In Certs Select New Certificate(C))
        End Get
    End Property
End Class
