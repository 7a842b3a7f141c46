' Tests of PubFunc: the signer's certificate from Mono's stores, and from the start with /card (certificates made at run time with openssl,
' keys imported with certmgr), UserCode/UserDeCode and MD5Str. Each test puts back the certificates and registry values it changed.
Public Class PubFuncTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor empties the "组织单位" value under this key, and the unit test sets it to "1",
    ''' after which GetSignCert wants the Unit\Name form.
    ''' </summary>
    Private Const RegKey As String = "Software\电子签名"
    Private ReadOnly Work As String = IO.Path.Combine(IO.Path.GetTempPath(), "PubFuncTests" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Name is "Signer" plus 12 hex digits, so stores left from other runs don't match;
    ''' Substring(2) searches by part of it, and "Cipher" &amp; Substring(6) is another name of the
    ''' same length.
    ''' </summary>
    Private ReadOnly Name As String = "Signer" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' Imported private keys are kept as files here; the constructor lists them so Dispose deletes
    ''' only the files added during the test.
    ''' </summary>
    Private ReadOnly KeyPairs As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "keypairs")
    Private ReadOnly KeyPairsBefore As String()
    Private ReadOnly Added As New List(Of Tuple(Of String, Security.Cryptography.X509Certificates.X509Certificate2))
    Private ReadOnly RegKeyExisted As Boolean
    Private ReadOnly OldUnit As Object

    Public Sub New()
        IO.Directory.CreateDirectory(Work)
        KeyPairsBefore = If(IO.Directory.Exists(KeyPairs), IO.Directory.GetFiles(KeyPairs), New String() {})
        ' Records whether the key existed and its old value, so Dispose can restore the key
        ' whether it was missing, present without the value, or present with it.
        Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegKey)
            RegKeyExisted = Key IsNot Nothing
            OldUnit = Key?.GetValue("组织单位")
        End Using
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegKey).Close()
        PubFunc.WRITE_REG(Microsoft.Win32.Registry.CurrentUser, RegKey, "组织单位", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Takes out every certificate added through AddToStore, including the CA put into Root.
        For Each A In Added
            ChangeStore(A.Item1, A.Item2, Add:=False)
        Next
        If IO.Directory.Exists(KeyPairs) Then
            For Each F In IO.Directory.GetFiles(KeyPairs).Except(KeyPairsBefore)
                IO.File.Delete(F)
            Next
        End If
        If Not RegKeyExisted Then
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegKey)
        ElseIf OldUnit Is Nothing Then
            PubFunc.DELETE_REG(Microsoft.Win32.Registry.CurrentUser, RegKey, "组织单位")
        Else
            PubFunc.WRITE_REG(Microsoft.Win32.Registry.CurrentUser, RegKey, "组织单位", OldUnit)
        End If
        IO.Directory.Delete(Work, True)
    End Sub

    Private Sub Run(ByVal Program As String, ByVal Args As String)
        Dim Info As New ProcessStartInfo(Program, Args) With {.WorkingDirectory = Work, .UseShellExecute = False, .RedirectStandardError = True}
        Using P = Process.Start(Info)
            ' Standard error is read to its end before WaitForExit, so a full pipe can't stall the
            ' child process.
            P.StandardError.ReadToEnd()
            P.WaitForExit()
            ' The message names the failing command and its arguments.
            Xunit.Assert.True(P.ExitCode = 0, Program & " " & Args)
        End Using
    End Sub

    ' Puts a certificate in the current user's store, or takes it out.
    Private Shared Sub ChangeStore(ByVal StoreName As String, ByVal Cert As Security.Cryptography.X509Certificates.X509Certificate2, ByVal Add As Boolean)
        Dim Store As New Security.Cryptography.X509Certificates.X509Store(StoreName, Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        Store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
        ' Remove is given the same X509Certificate2 object that was added.
        If Add Then Store.Add(Cert) Else Store.Remove(Cert)
        Store.Close()
    End Sub

    ' Puts a certificate file of the work folder in the current user's store; gives its Base64 form.
    Private Function AddToStore(ByVal StoreName As String, ByVal File As String) As String
        Dim Cert As New Security.Cryptography.X509Certificates.X509Certificate2(IO.Path.Combine(Work, File))
        ChangeStore(StoreName, Cert, Add:=True)
        Added.Add(Tuple.Create(StoreName, Cert))
        ' The Base64 form of the raw certificate bytes is what GetSignCert returns on a match, so
        ' tests compare against it.
        Return Convert.ToBase64String(Cert.RawData)
    End Function

    ' A certificate for OU=Unit, CN=Subject issued by the test CA (not yet trusted), its key in Mono's key store.
    Private Function AddCert(ByVal StoreName As String, ByVal Unit As String, ByVal Subject As String, Optional ByVal Usage As String = "digitalSignature") As String
        ' The CA is made once per test object and reused; it is not trusted until a test puts
        ' ca.crt into Root.
        If Not IO.File.Exists(IO.Path.Combine(Work, "ca.crt")) Then Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=" & Name & "CA -keyout ca.key -out ca.crt")
        ' -CA and -CAkey make the test CA the issuer; u.key and u.crt are overwritten by every
        ' call.
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /OU=" & Unit & "/CN=" & Subject & " -addext keyUsage=" & Usage & " -CA ca.crt -CAkey ca.key -keyout u.key -out u.crt")
        Run("openssl", "pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass:pw -inkey u.key -in u.crt -out u.pfx")
        ' The key is imported into Mono's key store; its files land under KeyPairs, which Dispose
        ' cleans.
        Run("certmgr", "-importKey -c -p pw My u.pfx")
        ' Only the certificate file goes into the named store.
        Return AddToStore(StoreName, "u.crt")
    End Function

    <Xunit.Fact>
    Public Sub GetSignCert_FindsTrustedSigningCertificateByPartOfSubject()
        Dim Cert As String = AddCert("My", "UnitA", Name)
        AddCert("My", "UnitA", "Cipher" & Name.Substring(6), "keyEncipherment")
        ' Before the CA is in Root, the matching certificate is not accepted, so the result is "".
        Xunit.Assert.Equal("", PubFunc.GetSignCert(Name.Substring(2), FromUserStore:=True, ReadFromRegGroup:=True))
        AddToStore("Root", "ca.crt")
        Xunit.Assert.Equal(Cert, PubFunc.GetSignCert(Name.Substring(2), FromUserStore:=True, ReadFromRegGroup:=True))
        Xunit.Assert.Equal("", PubFunc.GetSignCert("Cipher" & Name.Substring(6), FromUserStore:=True, ReadFromRegGroup:=True))
        ' A name longer than any subject matches nothing.
        Xunit.Assert.Equal("", PubFunc.GetSignCert(Name & "x", FromUserStore:=True, ReadFromRegGroup:=True))
    End Sub

    <Xunit.Fact>
    Public Sub Sign_StoresTheUsersCertificateFromTheSmartCardWithCard()
        Dim Cert As String = AddCert("SmartCard", "UnitA", Name)
        AddToStore("Root", "ca.crt")
        ' One title block is inserted at (100,50) at scale 2.
        Dim Drawing As String = Drawings.NewDrawing(Work, {"tk_zwgcsjtb_a1", 100, 50, 2}), Seal As String = IO.Path.Combine(Work, "seal.gif"), Output As String = ""
        IO.File.WriteAllBytes(Seal, Drawings.Gif)
        Xunit.Assert.Equal(0, Drawings.Start(Output, Drawing, "1,0,1," & Seal & ",2026.12.15,0", "/user:" & Name, "/card"))
        Xunit.Assert.Equal(0, Drawings.Start(Output, Drawing, "2,0,1," & Seal & ",2026.12.15,0", "/user:" & Name))
        ' Item 9 of the record holds the certificate's Base64 only for the run given /card; the
        ' run without it leaves that item empty.
        Xunit.Assert.Equal({Cert, ""}, {Drawings.SignAt(Drawing, 1)(9), Drawings.SignAt(Drawing, 2)(9)})
    End Sub

    <Xunit.Fact>
    Public Sub GetSignCert_WithUnitsTakesUnitAndNameAndRefusesOtherUnit()
        Dim Cert As String = AddCert("My", "UnitA", Name)
        AddToStore("Root", "ca.crt")
        ' With "1" in 组织单位, only Unit\Name finds the certificate; a wrong unit or a bare name
        ' gives "".
        PubFunc.WRITE_REG(Microsoft.Win32.Registry.CurrentUser, RegKey, "组织单位", "1")
        Xunit.Assert.Equal(Cert, PubFunc.GetSignCert("UnitA\" & Name, FromUserStore:=True, ReadFromRegGroup:=True))
        Xunit.Assert.Equal("", PubFunc.GetSignCert("UnitB\" & Name, FromUserStore:=True, ReadFromRegGroup:=True))
        Xunit.Assert.Equal("", PubFunc.GetSignCert(Name, FromUserStore:=True, ReadFromRegGroup:=True))
        Dim Deep As String = AddCert("My", "UnitA\\\\Sub", "Deep" & Name) ' Mono's argument split, then openssl, each read \\ as \
        ' A unit containing a backslash is matched as a nested path, Unit\Sub\Name.
        Xunit.Assert.Equal(Deep, PubFunc.GetSignCert("UnitA\Sub\Deep" & Name, FromUserStore:=True, ReadFromRegGroup:=True))
    End Sub

    <Xunit.Fact>
    Public Sub UserDeCode_UndoesUserCode()
        Dim Coded As String = PubFunc.UserCode("口令 Pass1")
        Xunit.Assert.NotEqual("口令 Pass1", Coded)
        Xunit.Assert.Equal("口令 Pass1", PubFunc.UserDeCode(Coded))
        ' Empty text codes to empty text.
        Xunit.Assert.Equal("", PubFunc.UserCode(""))
    End Sub

    <Xunit.Fact>
    Public Sub MD5Str_GivesUpperHexDigestOfTheTextsUtf16Bytes()
        ' The expected value is 32 upper-case hex digits: the digest of the six UTF-16 bytes of
        ' "abc", not of its three ASCII bytes.
        Xunit.Assert.Equal("CE1473CF80C6B3FDA8E3DFC006ADC315", PubFunc.MD5Str("abc"))
    End Sub

End Class
