''' <summary>
''' Reads the command line and takes one of two paths: it copies a picture file to or from a card
''' under a PIN, or it signs a drawing. For signing, options written as /name:value fill
''' CADBatchSignClass's shared settings and pick a certificate before AddBatchSign runs. Its code
''' and result are printed, and the code becomes the exit status.
''' </summary>
Module Program

    ''' <summary>
    ''' The start: CADAutoSign drawing SignInput [/user:U] [/password:P] [/check:N] [/delete:N] [/time:T] [/card],
    ''' CADAutoSign /writecard picture PIN, or CADAutoSign /readcard picture PIN.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' Card mode needs exactly three arguments; any other count falls through to the usage
        ' message.
        Dim card As Boolean = args.Length > 0 AndAlso (args(0) = "/writecard" Or args(0) = "/readcard")
        If card And args.Length = 3 Then
            Dim ok As Boolean
            If args(0) = "/writecard" Then
                ' AndAlso skips the write when InitCard fails.
                ok = RWHexFileInCard.InitCard() AndAlso RWHexFileInCard.WriteBinFileInCard(args(1), args(2))
            Else
                ok = RWHexFileInCard.ReadBinFileInCard(args(1), args(2))
            End If
            Console.WriteLine(ok)
            Return If(ok, 0, 1)
        End If
        If args.Length < 2 Or card Then
            Console.WriteLine("CADAutoSign <drawing> <SignInput> [/user:U] [/password:P] [/check:N] [/delete:N] [/time:T] [/card] | /writecard <picture> <PIN> | /readcard <picture> <PIN>")
            Return 1
        End If
        Dim opt As New Dictionary(Of String, String)
        For Each a As String In args.Skip(2)
            Dim i As Integer = a.IndexOf(":")
            ' Switches without a colon, other than /card, are ignored; a repeated name keeps its
            ' last value, so /check:1 /check:2 gives 2.
            If a = "/card" Then opt(a) = "" Else If i > 0 Then opt(a.Substring(0, i)) = a.Substring(i + 1)
        Next
        Dim Value = Function(name As String, def As String) If(opt.ContainsKey(name), opt(name), def)
        CADBatchSignClass.SignInput = args(1)
        CADBatchSignClass.SignUser = Value("/user", "")
        CADBatchSignClass.SignPassword = Value("/password", "")
        CADBatchSignClass.CheckType = CInt(Value("/check", "0"))
        CADBatchSignClass.SignDeleteFlag = CInt(Value("/delete", "0"))
        CADBatchSignClass.AuthServerTime = Value("/time", "")
        ' The user store is searched unless /card was given.
        CADBatchSignClass.SignCert = PubFunc.GetSignCert(CADBatchSignClass.SignUser, FromUserStore:=Not opt.ContainsKey("/card"), ReadFromRegGroup:=True)
        Dim Result As String = ""
        Dim Code As String = CADBatchSignClass.AddBatchSign(args(0), Result)
        Console.WriteLine(Code)
        Console.WriteLine(Result)
        Return CInt(Code)
    End Function

End Module
