''' <summary>
''' Collects shared helpers: a timestamped temporary picture name, lookup of a signing certificate
''' exported as Base64, reversible string encryption under one module secret, registry read, write
''' and delete, MD5 hashing, and binary, decimal and hex string conversions. GetSignCert reads the
''' smart card type from the current user's registry and passes it to GetCertInfo. GetCertInfo may
''' also read the RegGroup setting through READ_REG and splits the subject on that basis before
''' searching the "My" store. UserCode and UserDeCode reverse each other only because both set the
''' same sKey secret. Apart from the number conversions, every routine traps errors instead of
''' raising them.
''' </summary>
Module PubFunc

    ''' <summary>
    ''' Secret for both UserCode and UserDeCode. Text encrypted under one value decodes only under
    ''' that same value, so changing it leaves earlier stored ciphertexts unreadable.
    ''' </summary>
    Private Const sKey As String = "YOUR_ENCRYPTION_SECRET"

    ''' <summary>
    ''' Prefix placed before the timestamp in names built by GetTempPicFileStr.
    ''' </summary>
    Const BRAVETIXSignatureStr As String = "Sigpyccad"
    Function GetTempPicFileStr() As String
        On Error GoTo Err_Process

        Dim UniqueNumber As Single

        ' Seeds Rnd from the system timer, so successive runs do not repeat the same suffix
        ' sequence.
        Randomize()
        ' The name is the prefix, a dash, then date and time run together as yyyyMMddHHmmss, so
        ' names sort by creation time to the second.
        GetTempPicFileStr = BRAVETIXSignatureStr & "-" & Format(Now, "yyyyMMdd") & Format(Now, "HHmmss")
        ' Rnd is in [0,1), so 8889 * Rnd + 1111 truncated by Int gives a four-digit value from
        ' 1111 to 9999. This separates names made within the same second.
        UniqueNumber = Int((9999 - 1111 + 1) * Rnd() + 1111)

        GetTempPicFileStr = GetTempPicFileStr & UniqueNumber.ToString


' On any error, control lands here and the function returns whatever name had been built so far.
Err_Process:

    End Function

    ''' <summary>
    ''' Returns the selected certificate as Base64 text, or an empty string when none is found or
    ''' any step fails. FromUserStore picks the current user's store; otherwise the smart card store
    ''' is searched with a card-type code taken from the registry.
    ''' </summary>
    Public Function GetSignCert(ByVal CertTo As String, ByVal FromUserStore As Boolean, ByVal ReadFromRegGroup As Boolean) As String
        On Error GoTo Err_Process

        Dim objCert As CAPICOM.Certificate
        Dim SmartCardType As String

        If FromUserStore = True Then
            objCert = GetCertInfo(CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_CURRENT_USER_STORE, CertTo, "", ReadFromRegGroup)
        Else
            ' Two known card-type names map to fixed codes. An empty value falls back to the same
            ' code as the second name, and any other text is used trimmed and upper-cased.
            SmartCardType = READ_REG(My.Computer.Registry.CurrentUser, "Software\电子签名", "智能卡类型")
            If Trim(SmartCardType) = "飞天智能卡" Then
                SmartCardType = "FTSAFE"
            ElseIf Trim(SmartCardType) = "捷德智能卡" Then
                SmartCardType = "GEMPLUS"
            ElseIf Trim(SmartCardType) = "" Then
                SmartCardType = "GEMPLUS"
            Else
                SmartCardType = UCase(Trim(SmartCardType))
            End If
            objCert = GetCertInfo(CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_SMART_CARD_USER_STORE, CertTo, SmartCardType, ReadFromRegGroup)
        End If

        If Not objCert Is Nothing Then
            ' Exports only the certificate itself in Base64; the private key stays in its store.
            GetSignCert = objCert.Export(CAPICOM.CAPICOM_ENCODING_TYPE.CAPICOM_ENCODE_BASE64)
        Else
            GetSignCert = ""
        End If

Exit_Process:
        Exit Function

Err_Process:
        GetSignCert = ""
        GoTo Exit_Process

    End Function

    ''' <summary>
    ''' Returns one certificate or Nothing. No match gives Nothing, and several matches open a
    ''' selection dialog. A single match must pass chain, root, signature and time checks, allow
    ''' digital signatures, hold a private key and contain CertUnit in its subject.
    ''' </summary>
    Private Function GetCertInfo(ByVal StoreLocation As CAPICOM.CAPICOM_STORE_LOCATION, ByVal CertSubject As String, ByVal SmartCardType As String, ByVal ReadFromRegGroup As Boolean) As CAPICOM.Certificate
        Dim objCert As CAPICOM.Certificate
        Dim NameForSearch As String
        Dim objCertCol As CAPICOM.Certificates
        Dim objCertTmp As CAPICOM.Certificate
        Dim SubjectParts As Object
        Dim objStore As New CAPICOM.Store
        Dim i As Integer
        Dim CertUnit As String
        Dim StoreName As String
        Dim RegGroup As String

        On Error GoTo Err_Process

        If ReadFromRegGroup = True Then
            RegGroup = READ_REG(My.Computer.Registry.CurrentUser, "Software\电子签名", "组织单位")
        Else
            RegGroup = ""
        End If
        ' With RegGroup "1", the subject is split on backslashes: "A\B\C" gives CertUnit "A\B" and
        ' search name "C", and "A\B" gives unit "A" and name "B". Any other setting searches the
        ' whole subject and leaves CertUnit empty.
        If Trim(RegGroup) = "" Then
            NameForSearch = CertSubject
        ElseIf Trim(RegGroup) = "1" Then
            SubjectParts = Split(CertSubject, "\")
            ' A subject without a backslash exits before the result is assigned, so Nothing is
            ' returned.
            If UBound(SubjectParts) < 1 Then GoTo Exit_Process

            If UBound(SubjectParts) > 1 Then
                CertUnit = ""
                For i = 0 To UBound(SubjectParts) - 1
                    CertUnit = CertUnit & IIf(i = 0, "", "\") & SubjectParts(i)
                Next
                NameForSearch = SubjectParts(UBound(SubjectParts))
            Else
                CertUnit = SubjectParts(0)
                NameForSearch = SubjectParts(1)
            End If
        Else
            NameForSearch = CertSubject
        End If

        objCert = New CAPICOM.Certificate
        objCertTmp = New CAPICOM.Certificate

        StoreName = "My"

        ' Opens the personal store read-only at the requested location; nothing here can change
        ' the store.
        objStore.Open(StoreLocation, StoreName, CAPICOM.CAPICOM_STORE_OPEN_MODE.CAPICOM_STORE_OPEN_READ_ONLY)
        objCertCol = objStore.Certificates

        ' An empty subject skips the filter, so every certificate in the store is a candidate.
        If CertSubject <> "" Then
            ' Matches certificates whose subject contains NameForSearch. False keeps expired or
            ' otherwise invalid ones in the collection, leaving validity to the checks below.
            objCertCol = objCertCol.Find(CAPICOM.CAPICOM_CERTIFICATE_FIND_TYPE.CAPICOM_CERTIFICATE_FIND_SUBJECT_NAME, NameForSearch, False)
        End If

        ' No candidates means no certificate; the caller then returns an empty string.
        If objCertCol.Count = 0 Then
            objStore = Nothing
            objCertCol = Nothing
            objCertTmp = Nothing
            objCert = Nothing
            GetCertInfo = Nothing
            GoTo Exit_Process
        End If

        If objCertCol.Count = 1 Then
            objCertTmp = objCertCol.Item(1)
            ' With the card type mapped in GetSignCert's first branch, a smart card certificate
            ' that cannot sign makes the search move to the current user's store for a usable
            ' signing certificate with the same name.
            If SmartCardType = "FTSAFE" And StoreLocation = CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_SMART_CARD_USER_STORE And Not objCertTmp.KeyUsage.IsDigitalSignatureEnabled Then
                objStore.Open(CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_CURRENT_USER_STORE, StoreName, CAPICOM.CAPICOM_STORE_OPEN_MODE.CAPICOM_STORE_OPEN_READ_ONLY)
                objCertCol = objStore.Certificates
                If CertSubject <> "" Then
                    objCertCol = objCertCol.Find(CAPICOM.CAPICOM_CERTIFICATE_FIND_TYPE.CAPICOM_CERTIFICATE_FIND_SUBJECT_NAME, NameForSearch, False)
                End If
                ' Exit For leaves objCertTmp on the first qualifying certificate. Otherwise it
                ' holds the last one examined, or the original card certificate if none matched,
                ' and either fails the check that follows.
                For i = 1 To objCertCol.Count
                    objCertTmp = objCertCol.Item(i)
                    objCertTmp.IsValid.CheckFlag = CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_COMPLETE_CHAIN Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_SIGNATURE_VALIDITY Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY
                    If objCertTmp.IsValid.Result And objCertTmp.KeyUsage.IsDigitalSignatureEnabled And objCertTmp.HasPrivateKey Then
                        Exit For
                    End If
                Next

            End If

            ' Same criteria as the loop above: trusted root, complete chain, valid signature and
            ' current validity period, plus digital-signature key usage and a private key.
            objCertTmp.IsValid.CheckFlag = CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_COMPLETE_CHAIN Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_SIGNATURE_VALIDITY Or CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY
            If objCertTmp.IsValid.Result And objCertTmp.KeyUsage.IsDigitalSignatureEnabled And objCertTmp.HasPrivateKey Then
                ' The match is case-insensitive and by substring. With an empty CertUnit, InStr
                ' returns 1, so this check always passes.
                If InStr(LCase(objCertTmp.SubjectName), LCase(CertUnit)) > 0 Then
                    objCert = objCertTmp
                Else
                    objCert = Nothing
                End If
                objStore = Nothing
                objCertCol = Nothing
                objCertTmp = Nothing
                GetCertInfo = objCert
                GoTo Exit_Process
            Else
                objStore = Nothing
                objCertCol = Nothing
                objCertTmp = Nothing
                GetCertInfo = Nothing
                GoTo Exit_Process
            End If
        End If

        ' Several matches open the certificate selection dialog with its title and prompt text. A
        ' cancelled dialog returns an empty collection, which yields Nothing.
        If objCertCol.Count > 1 Then
            objCertCol = objCertCol.Select("选择证书", "请选择用于电子签名的数字证书", False)
            If objCertCol.Count > 0 Then
                objCert = objCertCol.Item(1)
            Else
                objCert = Nothing
            End If
            objStore = Nothing
            objCertCol = Nothing
            objCertTmp = Nothing
            GetCertInfo = objCert
            GoTo Exit_Process
        End If

Exit_Process:
        Exit Function

' Any failure, including a store that cannot be opened, yields Nothing.
Err_Process:
        GetCertInfo = Nothing
        GoTo Exit_Process

    End Function

    ''' <summary>
    ''' Encrypts Password with AES at the maximum key length under sKey and returns Base64 text;
    ''' empty input returns an empty string. Under On Error Resume Next a failing step is skipped,
    ''' so a failure surfaces as an empty result rather than an exception.
    ''' </summary>
    Function UserCode(ByVal Password As String) As String
        On Error Resume Next

        Dim objEnc As CAPICOM.EncryptedData

        If Password = "" Then
            UserCode = ""
            Exit Function
        End If

        objEnc = New CAPICOM.EncryptedData
        objEnc.Algorithm.Name = CAPICOM.CAPICOM_ENCRYPTION_ALGORITHM.CAPICOM_ENCRYPTION_ALGORITHM_AES
        objEnc.Algorithm.KeyLength = CAPICOM.CAPICOM_ENCRYPTION_KEY_LENGTH.CAPICOM_ENCRYPTION_KEY_LENGTH_MAXIMUM
        'Set the encryption password
        objEnc.SetSecret(sKey)
        objEnc.Content = Password
        UserCode = objEnc.Encrypt(CAPICOM.CAPICOM_ENCODING_TYPE.CAPICOM_ENCODE_BASE64)
        objEnc = Nothing

    End Function

    ''' <summary>
    ''' Reverses UserCode: Decrypt reads the algorithm from the Base64 message, so only the secret
    ''' has to be set. A wrong secret or malformed input leaves the result empty because errors are
    ''' skipped.
    ''' </summary>
    Function UserDeCode(ByVal Password As String) As String
        On Error Resume Next

        Dim objEnc As CAPICOM.EncryptedData

        If Password = "" Then
            UserDeCode = ""
            Exit Function
        End If

        objEnc = New CAPICOM.EncryptedData
        'Set the decryption password
        objEnc.SetSecret(sKey)
        objEnc.Decrypt(Password)
        UserDeCode = objEnc.Content()
        objEnc = Nothing

    End Function

    ''' <summary>
    ''' Opens the subkey for writing and removes one value. False means a missing value is ignored,
    ''' and a missing subkey ends in the silent error handler.
    ''' </summary>
    Public Sub DELETE_REG(ByVal RootKey As Microsoft.Win32.RegistryKey, ByVal SubKeyName As String, ByVal strValueName As String)
        On Error GoTo ErrDelete

        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = RootKey.OpenSubKey(SubKeyName, True)
        If Not RegKey Is Nothing Then
            RegKey.DeleteValue(strValueName, False)
        End If
        RegKey.Close()
ErrDelete:
    End Sub

    ''' <summary>
    ''' Stores strValue as a registry string whatever its runtime type. OpenSubKey does not create
    ''' keys, so nothing is written when the subkey is missing.
    ''' </summary>
    Public Sub WRITE_REG(ByVal RootKey As Microsoft.Win32.RegistryKey, ByVal SubKeyName As String, ByVal strValueName As String, ByVal strValue As Object)
        On Error GoTo Err_WRITE_REG

        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = RootKey.OpenSubKey(SubKeyName, True)
        If Not RegKey Is Nothing Then
            RegKey.SetValue(strValueName, strValue, Microsoft.Win32.RegistryValueKind.String)
        End If
        RegKey.Close()

        Exit Sub

Err_WRITE_REG:

    End Sub

    ''' <summary>
    ''' Returns the value as text, or "" when the value is absent. A missing subkey or any other
    ''' error also gives "", so callers cannot tell an empty value from an absent one.
    ''' </summary>
    Public Function READ_REG(ByVal RootKey As Microsoft.Win32.RegistryKey, ByVal SubKeyName As String, ByVal strValueName As String) As String
        On Error GoTo Err_READ_REG

        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = RootKey.OpenSubKey(SubKeyName, False)

        If Not RegKey Is Nothing Then
            READ_REG = RegKey.GetValue(strValueName, "")
        Else
            READ_REG = ""
        End If

        RegKey.Close()
        Exit Function

Err_READ_REG:
        READ_REG = ""
    End Function

    ''' <summary>
    ''' Hashes the text with MD5 and returns Value, the hash as hex text. Empty input returns "",
    ''' and an error jumps past the assignment so nothing is returned.
    ''' </summary>
    Public Function MD5Str(ByVal str As String) As String
        On Error GoTo Exit_Process

        Dim theHashedData As CAPICOM.HashedData

        If str = "" Then
            MD5Str = ""
            Exit Function
        End If

        theHashedData = New CAPICOM.HashedData
        theHashedData.Algorithm = CAPICOM.CAPICOM_HASH_ALGORITHM.CAPICOM_HASH_ALGORITHM_MD5

        theHashedData.Hash(str)

        MD5Str = theHashedData.Value
        theHashedData = Nothing

Exit_Process:
        Exit Function
    End Function


    ''' <summary>
    ''' Builds the binary string by prepending remainders: 6 gives "0", then "10", then "110". The
    ''' loop runs at least once, so 0 gives "0".
    ''' </summary>
    Public Function D_To_B(ByVal Dec As Long) As String
        Do
            D_To_B = Dec Mod 2 & D_To_B
            Dec = Dec \ 2
        Loop Until Dec = 0
    End Function


    ''' <summary>
    ''' Accumulates left to right, doubling each time: "1011" goes 1, 2, 5, 11. Val turns any
    ''' non-digit character into 0.
    ''' </summary>
    Function B_To_D(ByVal Bin As String) As Integer
        Dim i As Long
        For i = 1 To Len(Bin)
            B_To_D = B_To_D * 2 + Val(Mid(Bin, i, 1))
        Next
    End Function


    ''' <summary>
    ''' Upper-cases first so lower-case digits match. Each hex digit becomes four bits and other
    ''' characters are skipped. Leading zeros are then stripped, keeping one: "1f" gives "00011111"
    ''' and then "11111", while "0" stays "0".
    ''' </summary>
    Function H_To_B(ByVal Hex As String) As String
        Dim i As Long, Temp As String
        Hex = UCase(Hex)
        For i = 1 To Len(Hex)
            Select Case Mid(Hex, i, 1)
                Case "0"
                    Temp = Temp & "0000"
                Case "1"
                    Temp = Temp & "0001"
                Case "2"
                    Temp = Temp & "0010"
                Case "3"
                    Temp = Temp & "0011"
                Case "4"
                    Temp = Temp & "0100"
                Case "5"
                    Temp = Temp & "0101"
                Case "6"
                    Temp = Temp & "0110"
                Case "7"
                    Temp = Temp & "0111"
                Case "8"
                    Temp = Temp & "1000"
                Case "9"
                    Temp = Temp & "1001"
                Case "A"
                    Temp = Temp & "1010"
                Case "B"
                    Temp = Temp & "1011"
                Case "C"
                    Temp = Temp & "1100"
                Case "D"
                    Temp = Temp & "1101"
                Case "E"
                    Temp = Temp & "1110"
                Case "F"
                    Temp = Temp & "1111"
            End Select
        Next
        Do While Len(Temp) > 1 And Left(Temp, 1) = "0"
            Temp = Right(Temp, Len(Temp) - 1)
        Loop
        H_To_B = Temp
    End Function


    ''' <summary>
    ''' Left-pads to a multiple of four so groups line up from the right: "11111" becomes "00011111"
    ''' and gives "1F". Leading zero groups are kept, and groups with characters other than 0 and 1
    ''' are skipped.
    ''' </summary>
    Function B_To_H(ByVal Bin As String) As String
        Dim i As Long, Temp As String
        If Len(Bin) Mod 4 <> 0 Then
            Bin = StrDup(4 - Len(Bin) Mod 4, "0") & Bin
        End If
        For i = 1 To Len(Bin) Step 4
            Select Case Mid(Bin, i, 4)
                Case "0000"
                    Temp = Temp & "0"
                Case "0001"
                    Temp = Temp & "1"
                Case "0010"
                    Temp = Temp & "2"
                Case "0011"
                    Temp = Temp & "3"
                Case "0100"
                    Temp = Temp & "4"
                Case "0101"
                    Temp = Temp & "5"
                Case "0110"
                    Temp = Temp & "6"
                Case "0111"
                    Temp = Temp & "7"
                Case "1000"
                    Temp = Temp & "8"
                Case "1001"
                    Temp = Temp & "9"
                Case "1010"
                    Temp = Temp & "A"
                Case "1011"
                    Temp = Temp & "B"
                Case "1100"
                    Temp = Temp & "C"
                Case "1101"
                    Temp = Temp & "D"
                Case "1110"
                    Temp = Temp & "E"
                Case "1111"
                    Temp = Temp & "F"
            End Select
        Next
        B_To_H = Temp
    End Function

End Module
