Imports Microsoft.VisualBasic.ControlChars
Imports System.IO
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Text

Partial Module CADBatchSignClass

    ''' <summary>
    ''' Opens a DWG file without a drawing editor, finds title-block references in model space, and
    ''' stamps signature pictures and date text into computed cells of each block, then saves the
    ''' file. AddBatchSign is the only caller of the rest. It resets shared state through Init,
    ''' reads the file into the module-level db that every helper opens its own short transaction
    ''' on, and uses GetTuKuangType to fill four parallel arrays indexed by block. It then deletes
    ''' or replaces signatures, adds new ones, recomputes a digest of the exported entities and
    ''' hides the images before saving. Each signature's bytes and metadata live in a named-object
    ''' dictionary, and image handles are listed in layout XData; helpers record failures in
    ''' AppErrMsg instead of throwing.
    ''' </summary>
    Private AppErrMsg As String
    ''' <summary>
    ''' The drawing opened by AddBatchSign; every helper reads and writes through it, so they may
    ''' only run between ReadDwgFile and the Dispose in AddBatchSign's cleanup.
    ''' </summary>
    Private db As Database
    ''' <summary>
    ''' Init sets this to 1 on every call, and GetSignPosition only computes coordinates for that
    ''' value, so AddBatchSign's "06" check never fails as written.
    ''' </summary>
    Private SignType As Integer
    ''' <summary>
    ''' Number of byte chunks stored per Xrecord by SetSignXData; with XDATA_PIC_RECORD bytes per
    ''' chunk, one Xrecord holds up to 130 × 255 = 33150 picture bytes.
    ''' </summary>
    Private Const XDATA_PIC_LINE As Integer = 130
    Private Const XDATA_PIC_RECORD As Integer = 255
    ''' <summary>
    ''' Slot count GetSignData returns when no indexes are requested; it equals the 18 items
    ''' SetSignXData writes into each header record.
    ''' </summary>
    Private Const XDATA_INF_RECORD As Integer = 18
    ''' <summary>
    ''' XData application name on the first layout whose string items are the hex handles of every
    ''' signature image; most helpers start from this list.
    ''' </summary>
    Private Const All_OBJECTS_SIGNPIC As String = "All_OBJECTS_SIGNPIC"
    Private Const All_OBJECTS_EXCEPT_SIGNPIC As String = "All_OBJECTS_EXCEPT_SIGNPIC"
    Private Const CAD_APP_VERSION As String = "CAD_APP_VERSION"

    '签名应用唯一标识
    Private Const BRAVETIXSignatureStr As String = "Sigpyccad"
    '签名应用版本
    Private Const BRAVETIXSignatureVer As String = "231"
    ''' <summary>
    ''' Stored as item 9 of each new header record; SignUser goes to item 0 and SignPassword to item
    ''' 1.
    ''' </summary>
    Public SignCert As String
    Public SignUser As String
    ''' <summary>
    ''' Converted through PubFunc.UserCode and stored, prefixed with the signature tag, as item 11
    ''' of each new header record.
    ''' </summary>
    Public CheckType As Integer
    Public SignPassword As String
    ''' <summary>
    ''' MD5Value and PreMD5Value hold the drawing digest after and before the new signatures are
    ''' added; SetSignXData stores the tag plus PreMD5Value in item 5, and UpdateMD5Value later
    ''' swaps it for the tag plus MD5Value.
    ''' </summary>
    Private MD5Value As String = ""
    Private PreMD5Value As String = ""
    ''' <summary>
    ''' BiLiX, BiLiY, TuKuangType and BasePoint are parallel arrays with one slot per recognised
    ''' title block; the same BlockIndex addresses all four, so they must always be grown together.
    ''' </summary>
    Private BiLiX() As Double = {}
    Private BiLiY() As Double = {}
    Private TuKuangType() As Integer = {}
    Private BasePoint() As Point3d = {}

    '是否删除当前图中所有签名标志
    Public SignDeleteFlag As Integer

    '添加签名传入的参数
    Public SignInput As String
    ''' <summary>
    ''' Set by Init and written as the first field of each signature's position item;
    ''' DeleteSignByPosition and ExistsSignByPosition only match records whose first field equals
    ''' it.
    ''' </summary>
    Private SignBlockName As String
    Public AuthServerTime As String
    Private Const sKey As String = "YOUR_KEY"
    Private Const UnValidPicStr1 As String = "47494638396102000900F70000000000800000008000808000000080800080008080808080C0C0C0FF000000FF00FFFF000000FFFF00FF00FFFFFFFFFF0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000330000660000990000CC0000FF0033000033330033660033990033CC0033FF0066000066330066660066990066CC0066FF0099000099330099660099990099CC0099FF00CC0000CC3300CC6600CC9900CCCC00CCFF00FF0000FF3300FF6600FF9900FFCC00FFFF3300003300333300663300993300CC3300FF3333003333333333663333993333CC3333FF3366003366333366663366993366CC3366FF3399003399333399663399993399CC3399FF33CC0033CC3333CC6633CC9933CCCC33CCFF33FF0033FF3333FF6633FF9933FFCC33FFFF6600006600336600666600996600CC6600FF6633006633336633666633996633CC6633FF6666006666336666666666996666CC6666FF6699006699336699666699996699CC6699FF66CC0066CC3366CC6666CC9966CCCC66CCFF66FF0066FF3"
    Private Const UnValidPicStr2 As String = "366FF6666FF9966FFCC66FFFF9900009900339900669900999900CC9900FF9933009933339933669933999933CC9933FF9966009966339966669966999966CC9966FF9999009999339999669999999999CC9999FF99CC0099CC3399CC6699CC9999CCCC99CCFF99FF0099FF3399FF6699FF9999FFCC99FFFFCC0000CC0033CC0066CC0099CC00CCCC00FFCC3300CC3333CC3366CC3399CC33CCCC33FFCC6600CC6633CC6666CC6699CC66CCCC66FFCC9900CC9933CC9966CC9999CC99CCCC99FFCCCC00CCCC33CCCC66CCCC99CCCCCCCCCCFFCCFF00CCFF33CCFF66CCFF99CCFFCCCCFFFFFF0000FF0033FF0066FF0099FF00CCFF00FFFF3300FF3333FF3366FF3399FF33CCFF33FFFF6600FF6633FF6666FF6699FF66CCFF66FFFF9900FF9933FF9966FF9999FF99CCFF99FFFFCC00FFCC33FFCC66FFCC99FFCCCCFFCCFFFFFF00FFFF33FFFF66FFFF99FFFFCCFFFFFF21F90401000010002C000000000200090000080D0021081CC88D9BC08203070604003B"
    ''' <summary>
    ''' 插入图块内签名
    ''' </summary>
    ''' <param name="DWGFileName">解密后的图纸文件</param>
    ''' <param name="Result">签名结果信息</param>
    ''' <returns>00：成功，01：失败，03：签名参数格式不正确，06：签名类型不正确，07：图框类型检查失败，08：该位置已经存在签名，10：图纸文件不存在</returns>
    ''' <remarks></remarks>
    Public Function AddBatchSign(ByVal DWGFileName As String, ByRef Result As String) As String

        ' Runs the whole batch: check the file, validate SignInput, open the drawing, optionally
        ' delete signatures, add one signature per entry per title block, refresh digests, hide
        ' images and save. Result collects one message per block and entry; the return code is set
        ' before each jump to Err_Hand, which always closes the database and runtime.
        If Not File.Exists(DWGFileName) Then AddBatchSign = "10" : GoTo Err_Hand
        Call Init()

        ' Default failure code, so any later jump to cleanup that does not set its own code
        ' reports "01".
        AddBatchSign = "01"
        On Error GoTo Err_Process
        ' Counts commas by replacing each one with two spaces; the length grows by one per comma.
        ' For "a,b,c" the length goes from 5 to 7, giving 2.
        Dim CommaCount As Integer = Len(Replace(SignInput, ",", Space(2), , , vbBinaryCompare)) - Len(SignInput)  '获取逗号个数
        Dim SemicolonCount As Integer = Len(Replace(SignInput, ";", Space(2), , , vbBinaryCompare)) - Len(SignInput)  '获取分号个数
        ' Each entry needs exactly six comma-separated fields and entries are joined by ";", so
        ' one entry needs 5 commas and three entries (2 semicolons) need 15; any other count
        ' returns "03" before the drawing is touched.
        If CommaCount <> 5 * (1 + SemicolonCount) Then
            AddBatchSign = "03" : GoTo Err_Hand
        End If
        Dim SignCount As Integer = SemicolonCount + 1

        Dim fm As New FormProgress
        fm.Show()
        fm.Refresh()

        If SignType <> 1 Then AddBatchSign = "06" : GoTo Err_Hand

        ' The runtime must be initialised with the DwgVbHost host before a Database can be
        ' created; Terminate in the cleanup block balances this call.
        Autodesk.AutoCAD.Runtime.RuntimeSystem.Initialize(New DwgVbHost, 1033)
        ' The database is created empty and without a document, then filled from the file; making
        ' it the working database lets API calls that default to the working database act on it.
        db = New Database(False, True)
        db.ReadDwgFile(DWGFileName, FileShare.ReadWrite, False, Nothing)
        HostApplicationServices.WorkingDatabase = db
        Autodesk.AutoCAD.Runtime.SystemObjects.DynamicLinker.LoadModule("acismobj18.dbx", False, False)
        ' Six "100" fields form a special command: remove every signature and save straight away,
        ' skipping the title-block check and the digest update. The string passes the comma check
        ' because it has five commas and no semicolons.
        If SignInput = "100,100,100,100,100,100" Then
            Call DeleteSignByFlag(1)
            Result = "成功删除全部签名！"
            GoTo SaveNow
        End If

        '检查图纸图框类型
        If Not GetTuKuangType() Then AddBatchSign = "07" : GoTo Err_Hand

        ' 1 removes every signature and 2 removes those whose position item is empty; 3 is handled
        ' per entry below, and any other value removes nothing up front.
        If SignDeleteFlag = 1 Or SignDeleteFlag = 2 Then DeleteSignByFlag(SignDeleteFlag)

        ' When a valid signature already exists, the current drawing's digest becomes PreMD5Value.
        ' New header records store it, and UpdateMD5Value later uses it to find which records to
        ' refresh.
        Dim ExistsValidSign As Boolean = ExistCheckValidSign()
        '使所有的有效签名变为无效的无效签名
        If ExistsValidSign Then
            ' MD5Value is still empty here from Init, so EnableAllSign only rebuilds overlays for
            ' records that already had one, and it shows all images so they are in the digest
            ' export.
            EnableAllSign()
            PreMD5Value = GetMD5Value()
            MD5Value = PreMD5Value
        End If
        Call UnlockActiveLayer()

        ' Split after the count check, so SignList has exactly SignCount items and each holds six
        ' fields.
        Dim SignList() As String = Split(SignInput, ";")
        Result = ""

        For i As Integer = 1 To SignCount   '第一个参数：签章位置s， 第二个参数：操作标志s，第三个参数：签名文件，第四个参数：签名时间字符串，第五个参数：合和签名位置s
            ' Fields per entry: 0 row number, 1 half (0 whole cell, 1 left, 2 right), 2 flag, 3
            ' picture file, 4 date text, 5 joint position.
            Dim SplitList() As String = Split(SignList(i - 1), ",")
            Dim SignNewPosition As String = ""

            Select Case SignType
                Case 1
                    ' The position key is "row;half", for example "3;1" for the left half of row
                    ' 3; it is stored in the record and used for all later position matching.
                    SignNewPosition = SplitList(0) & ";" & SplitList(1)
            End Select

            Dim SignFlag As String = SplitList(2)
            Dim SignPicture As String = SplitList(3)
            Dim SignDate As String = SplitList(4)
            Dim SignLianhePosition As String = SplitList(5)

            ' With flag 3 an occupied position aborts the whole call with "08"; the jump skips
            ' SaveAs, so signatures added for earlier entries in this call are not saved.
            If SignDeleteFlag = 3 Then
                If ExistsSignByPosition(SignNewPosition) Then AddBatchSign = "08" : Result = "该位置已经存在签名" : GoTo Err_Hand
                GoTo AddSigns
            End If
            ' In other modes any signature already at this row and overlapping half is removed
            ' first, so the new one replaces it rather than stacking.
            Call DeleteSignByPosition(SignNewPosition)
AddSigns:
            ' One signature per recognised block. With two blocks and two entries, Result collects
            ' four messages joined by "/", each prefixed with the block number; with a single
            ' block no prefix is added.
            For BlockIndex As Integer = 0 To TuKuangType.Length - 1 '增加新的签名
                Dim ErrInfor As String
                If TuKuangType.Length > 1 Then
                    ErrInfor = "图块" & (BlockIndex + 1).ToString & "："
                Else
                    ErrInfor = ""
                End If
                If Result = "" Then
                    Result = ErrInfor & AddNewSign(BlockIndex, SignNewPosition, SignFlag, SignPicture, SignDate, SignLianhePosition)
                Else
                    Result = Result & "/" & ErrInfor & AddNewSign(BlockIndex, SignNewPosition, SignFlag, SignPicture, SignDate, SignLianhePosition)
                End If
            Next
        Next
        ' A new entry with flag "1" makes a valid signature exist even if none did before, so the
        ' digest step also runs after the first valid signing.
        If Not ExistsValidSign Then ExistsValidSign = ExistCheckValidSign()
        If ExistsValidSign Then
            ' MD5Value here still equals PreMD5Value (or is empty). New records store the tag plus
            ' PreMD5Value in item 5, so they match and get no overlay; older records with another
            ' digest get a fresh overlay before the new digest is taken.
            EnableAllSign()
            MD5Value = GetMD5Value()
            ' Digest order matters: images are shown and overlays placed first, the digest is
            ' taken, and only then are the stored digests rewritten.
            Call UpdateMD5Value()
        End If
        ' Image borders are turned off and every signature image and overlay is hidden before
        ' saving, so the saved file shows none of them until they are made visible again.
        Call SetImageFrame(0)
        Call DisableAllSign()

SaveNow:
        Dim thumbnail As System.Drawing.Bitmap = db.ThumbnailBitmap '增加这一行全部图片才能更新   20121026
        ' Files at or below the AC1014 format are upgraded to AC1015 on save; newer files keep
        ' their original format.
        If db.OriginalFileVersion <= DwgVersion.AC1014 Then
            db.SaveAs(DWGFileName, DwgVersion.AC1015)
        Else
            db.SaveAs(DWGFileName, db.OriginalFileVersion)
        End If
        ' AppErrMsg holds the last error any helper recorded, so a "00" result can still carry a
        ' helper's error text after the line break.
        Result &= vbCrLf & AppErrMsg

        AddBatchSign = "00" : GoTo Err_Hand
Err_Process:
        AddBatchSign = "01"
        ' Any runtime error after On Error lands here with "01", and the method name, error number
        ' and description are appended to Result.
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
        Result &= vbCrLf & AppErrMsg
Err_Hand:
        ' Cleanup runs on every path: dispose the drawing, shut down the runtime, delete temporary
        ' signature files and close the progress form. Resume Next keeps one failing step from
        ' skipping the rest.
        If db IsNot Nothing Then db.Dispose()

        On Error Resume Next
        Autodesk.AutoCAD.Runtime.RuntimeSystem.Terminate()
        Call DeleteAllTempFile()
        If fm.Visible Then fm.Hide() : fm.Dispose()
    End Function

    ''' <summary>
    ''' Resets all per-call state, because the module's fields survive between calls and the
    ''' parallel arrays would otherwise keep blocks from the previous drawing.
    ''' </summary>
    Private Sub Init()
        MD5Value = ""
        PreMD5Value = ""
        SignType = 1
        SignBlockName = "图框"
        BiLiX = {}
        BiLiY = {}
        TuKuangType = {}
        BasePoint = {}
        AppErrMsg = ""
    End Sub

    ''' <summary>
    ''' Returns the index of the first entry whose value appears in BlockName wrapped in
    ''' underscores, or -1. "x_zwgcsjtb_a1" gives 0 with the keyword list, and "frame_103_a" gives 3
    ''' with the number list.
    ''' </summary>
    Private Function BlockIntkList(ByRef BlockName As String, ByVal tkName() As String) As Integer
        '返回图框名称在图框类型数组中的序数 从0开始 
        For t = LBound(tkName) To UBound(tkName)
            If BlockName.Contains("_" & tkName(t) & "_") Then
                Return t
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Explodes a block reference; when the result is a single nested block reference it recurses
    ''' into that one. It returns Nothing when nothing or a single non-reference object comes out.
    ''' </summary>
    Private Function GetDBObjects(blk As BlockReference) As DBObjectCollection
        Dim dbObjects As New DBObjectCollection
        blk.Explode(dbObjects)
        If dbObjects.Count > 1 Then
            Return dbObjects
        ElseIf dbObjects.Count = 1 Then
            If dbObjects.Item(0).GetRXClass.Name = "AcDbBlockReference" Then
                Return GetDBObjects(dbObjects.Item(0))
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps an exact lower-case suffix starting at the keyword to a type code 1–6 and puts the
    ''' sheet-size digit in TFCode. For "_zwgcsjtb_a1" the 11-character prefix "_zwgcsjtb_a" puts
    ''' "1" at index 11; the shorter "_zwjgttb_a" prefix uses index 10. Any trailing text makes the
    ''' name unmatched, giving -1.
    ''' </summary>
    Private Function GetTuKuangNumber(ByVal str As String, ByRef TFCode As String) As Integer
        On Error GoTo Err_Hand
        Select Case str
            Case "_zwgcsjtb_a0", "_zwgcsjtb_a1"
                TFCode = str.Substring(11, 1)
                Return 1
            Case "_zwgcsjtb_a2", "_zwgcsjtb_a3", "_zwgcsjtb_a4", "_zwgcsjtb_a4_v"
                TFCode = str.Substring(11, 1)
                Return 2
            Case "_ywgcsjtb_a0", "_ywgcsjtb_a1"
                TFCode = str.Substring(11, 1)
                Return 3
            Case "_ywgcsjtb_a2", "_ywgcsjtb_a3", "_ywgcsjtb_a4", "_ywgcsjtb_a4_v"
                TFCode = str.Substring(11, 1)
                Return 4
            Case "_zwjgttb_a0", "_zwjgttb_a1"
                TFCode = str.Substring(10, 1)
                Return 5
            Case "_zwjgttb_a2", "_zwjgttb_a3", "_zwjgttb_a4", "_zwjgttb_a4_v"
                TFCode = str.Substring(10, 1)
                Return 6
            Case Else
                Return -1
        End Select
Err_Hand:
        GetTuKuangNumber = -1
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Function

    ''' <summary>
    ''' 查找模型空间中的图框，记录每个图框的类型、插入点和比例
    ''' </summary>
    ''' <returns>找到图框返回True</returns>
    Private Function GetTuKuangType() As Boolean
        ' Walks every model-space entity once and records each block reference whose name carries
        ' a known keyword or a number tag, together with its insertion point and X/Y scale. Later
        ' placement uses the scales as multipliers on title-block units.
        On Error GoTo Err_Process
        ' Keyword names take precedence; the three-digit numbers are only tried when no keyword
        ' matches, and a match such as "_103_" yields type 103 directly.
        Dim tkName() As String = {"zwgcsjtb", "ywgcsjtb", "zwjgttb"}
        Dim tkNumber() As String = {"100", "101", "102", "103", "104", "105", "106", "107", "108", "109"}
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim acBlkTbl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim acBlkTblRec As BlockTableRecord = tr.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)
        For Each entId As ObjectId In acBlkTblRec
            Dim ent As Entity = tr.GetObject(entId, OpenMode.ForRead)
            If ent.GetRXClass.Name = "AcDbBlockReference" Then
                Dim blkRef As BlockReference = ent
                Dim BlockName As String = LCase(blkRef.Name)
                Dim TFCode As String = ""
                Dim tkType As Integer = -1
                Dim t As Integer = BlockIntkList(BlockName, tkName)
                If t >= 0 Then      '从图框关键字开始取名称
                    ' Passes the name from the keyword onward, for example "a_zwgcsjtb_a2" becomes
                    ' "_zwgcsjtb_a2", which maps to type 2.
                    tkType = GetTuKuangNumber(BlockName.Substring(BlockName.IndexOf("_" & tkName(t) & "_")), TFCode)
                Else
                    t = BlockIntkList(BlockName, tkNumber)
                    If t >= 0 Then tkType = Integer.Parse(tkNumber(t))
                End If
                ' Only positive types are kept; all four arrays are grown by one slot together so
                ' they share the new index n.
                If tkType > 0 Then
                    Dim n As Integer = TuKuangType.Length
                    ReDim Preserve TuKuangType(n)
                    ReDim Preserve BasePoint(n)
                    ReDim Preserve BiLiX(n)
                    ReDim Preserve BiLiY(n)
                    TuKuangType(n) = tkType
                    BasePoint(n) = blkRef.Position
                    BiLiX(n) = blkRef.ScaleFactors.X
                    BiLiY(n) = blkRef.ScaleFactors.Y
                End If
            End If
        Next
        GetTuKuangType = TuKuangType.Length > 0
        GoTo Err_Hand
Err_Process:
        GetTuKuangType = False
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        ' The transaction is never committed because it only reads; disposing it discards nothing.
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Rewrites item 5 of every signature's header record from the tag plus PreMD5Value to the tag
    ''' plus MD5Value. When PreMD5Value is empty the expected value reduces to the bare tag, which
    ''' DataItemInUpdateList treats as "write unconditionally", so every record is updated.
    ''' </summary>
    Private Sub UpdateMD5Value()
        Dim ImgHandle() As String
        Dim SignImg As Autodesk.AutoCAD.DatabaseServices.RasterImage

        ImgHandle = CADBatchSignClass.GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub

        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = CADBatchSignClass.GetSignImage(ImgHandle(i))
            CADBatchSignClass.SetSignData(SignImg.Name, "5", BRAVETIXSignatureStr & PreMD5Value, BRAVETIXSignatureStr & MD5Value)
        Next
    End Sub

    ''' <summary>
    ''' The current layer is unlocked before signatures and text are added; the transaction is
    ''' committed only when the lock flag changed.
    ''' </summary>
    Private Sub UnlockActiveLayer()

        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim pCurLayer As LayerTableRecord = tr.GetObject(db.Clayer, OpenMode.ForRead)
        If pCurLayer.IsLocked Then
            pCurLayer.UpgradeOpen()
            pCurLayer.IsLocked = False
            tr.Commit()
        End If
Err_Process:
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the XData stored under AppName on the first layout the layout dictionary yields and
    ''' returns its string items in order. The leading application-name item has a different type
    ''' code, so it is skipped; Nothing means no XData for that name.
    ''' </summary>
    Private Function GetSignListHandle(ByVal AppName As String) As String()
        Dim SignListString() As String
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim lays As DBDictionary = tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead, False, True)
        Dim dbe As DBDictionaryEntry
        Dim lay As Layout
        For Each dbe In lays
            lay = tr.GetObject(dbe.Value, OpenMode.ForWrite)
            Exit For
        Next

        Dim KWCData As ResultBuffer = lay.GetXDataForApplication(AppName)
        If KWCData IsNot Nothing Then
            Dim tv As TypedValue
            Dim i As Integer
            For Each tv In KWCData
                If tv.TypeCode = CInt(DxfCode.ExtendedDataAsciiString) Then
                    ReDim Preserve SignListString(i)
                    SignListString(i) = tv.Value.ToString
                    i += 1
                End If
            Next
            GetSignListHandle = SignListString
        Else
            GetSignListHandle = Nothing
        End If
        KWCData.Dispose()
        GoTo Err_Hand
Err_Process:
        GetSignListHandle = Nothing
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Makes every signature image visible and, for valid records (item 13 equals the tag plus
    ''' "1"), rebuilds the overlay. With MD5Value empty, only records that already have an overlay
    ''' handle in item 16 get a new one. Otherwise any record whose item 5 differs from the tag plus
    ''' MD5Value gets a new overlay.
    ''' </summary>
    Private Sub EnableAllSign()
        On Error GoTo Err_Process
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub

        Dim SignImg As RasterImage
        Dim SignData() As String
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SetImageVisible(ImgHandle(i), True)
            ' Indexes 13, 16 and 5 come back in the order asked: SignData(0) is the flag,
            ' SignData(1) the overlay handle and SignData(2) the stored digest.
            SignData = GetSignData(SignImg.Name, 13, 16, 5)
            If SignData.Length > 0 Then
                If SignData(0) = "Sigpyccad1" Then '表示签名有效                
                    If MD5Value = "" Then
                        If SignData(1) <> "" Then  '存储有无效的暂存文件名称
                            ' The old overlay entity is erased before SetSignValid adds a new one,
                            ' so at most one overlay per signature stays in the drawing.
                            DeleteEntity(SignData(1))
                            SetSignValid(SignImg)
                        End If
                    Else
                        If SignData(2) <> BRAVETIXSignatureStr & MD5Value Then
                            If SignData(1) <> "" Then  '存储有无效的暂存文件名称
                                DeleteEntity(SignData(1))
                                SetSignValid(SignImg)
                            Else
                                SetSignValid(SignImg)
                            End If
                        End If
                    End If
                End If
            End If

        Next
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' Hides each signature image and, when item 16 names one, its overlay image, so the saved
    ''' drawing opens with them invisible.
    ''' </summary>
    Private Sub DisableAllSign()
        On Error GoTo Err_Process
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub

        Dim SignImg As RasterImage
        Dim SignData() As String
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SetImageVisible(ImgHandle(i), False)
            SignData = GetSignData(SignImg.Name, 16)
            If SignData.Length > 0 Then
                If SignData(0) <> "" Then  '存储有无效的暂存文件名称                   
                    SetImageVisible(SignData(0), False)
                End If
            End If
        Next
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' Writes the built-in GIF to a uniquely named temp file and inserts it with the same
    ''' orientation as the given signature image, so it covers the same rectangle. It then records
    ''' the new handle in item 16 and writes the tag plus "0" into item 4, both with empty expected
    ''' values so they always overwrite.
    ''' </summary>
    Private Sub SetSignValid(ByVal image As RasterImage)
        On Error GoTo Err_Process
        Dim GifImgName As String = PubFunc.GetTempPicFileStr()
        Dim GifImgFile As String = IO.Path.GetTempPath & GifImgName & ".gif"
        ' A leftover file with the same name is removed first, ignoring failures, so the new bytes
        ' are not mixed with an old file.
        On Error Resume Next '不记录未标志为无效的签名文件
        If File.Exists(GifImgFile) Then File.Delete(GifImgFile)
        On Error GoTo Err_Process
        GetBinUnValidPicFileFromHexStr(GifImgFile)
        Dim ImgHandleString As String = AddNewImage(GifImgName, GifImgFile, image.Orientation)

        SetSignData(image.Name, "16", "", ImgHandleString, "4", "", "Sigpyccad0")       '第四个值为临时存储有效GIF名称，第五个存储无效的GIF句柄，因为内存内的签名图片信息不能改变，故在每次的数据中记录前一个有效签名的临时文件名称
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' True as soon as any listed signature's flag item 13 equals the tag plus "1"; that value
    ''' comes from an input entry whose flag field was "1".
    ''' </summary>
    Private Function ExistCheckValidSign() As Boolean
        On Error GoTo Err_Process
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Return False

        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim SignImg As Autodesk.AutoCAD.DatabaseServices.RasterImage
        Dim SignData() As String
        Dim ExistsValidSign As Boolean = False
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SignData = GetSignData(SignImg.Name, 13)
            If SignData.Length > 0 Then
                If SignData(0) = "Sigpyccad1" Then '表示签名有效
                    ExistsValidSign = True
                    ExistCheckValidSign = True
                    Exit For
                End If
            End If
        Next
        If ExistsValidSign Then GoTo Err_Hand

        ExistCheckValidSign = False
Err_Process:
        ExistCheckValidSign = False
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Turns a hex handle string into an object; for example "2A3" is parsed base 16 into handle
    ''' 675. Erased objects are also opened, and any failure yields Nothing with the error recorded.
    ''' </summary>
    Private Function GetSignImage(ByVal imgHandle As String) As RasterImage
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim SignHandle As New Handle(Convert.ToInt64(imgHandle, 16))
        Dim acadObjIdSign As ObjectId = db.GetObjectId(False, SignHandle, 0)
        Dim acadObjDBObjSign As DBObject = tr.GetObject(acadObjIdSign, OpenMode.ForRead, False, True)
        If Not acadObjDBObjSign Is Nothing Then
            GetSignImage = acadObjDBObjSign
        Else
            GetSignImage = Nothing
        End If
        GoTo Err_Hand
Err_Process:
        GetSignImage = Nothing
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Returns items from the "0" header Xrecord in the dictionary named after the image. With
    ''' indexes the result has one slot per index in the order given, so GetSignData(n, 15, 16)
    ''' gives item 15 then item 16. Without indexes it returns the first 18 items; slots with no
    ''' matching item stay Nothing.
    ''' </summary>
    Private Function GetSignData(ByVal imgName As String, ParamArray itemIndex() As Integer) As String()
        '按座序获取数值
        On Error GoTo Err_Process
        Dim ItemString() As String
        If itemIndex.Length = 0 Then
            ReDim ItemString(XDATA_INF_RECORD - 1)
        Else
            ReDim ItemString(UBound(itemIndex))
        End If
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim baseDictionary As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
        If baseDictionary IsNot Nothing Then
            Dim flDictId As ObjectId = baseDictionary.GetAt(imgName)
            If Not flDictId.IsNull Then
                Dim flDict As DBDictionary = flDictId.GetObject(OpenMode.ForRead, False, True)
                Dim flRecId As ObjectId = flDict.GetAt("0")
                If Not flRecId.IsNull Then
                    Dim flRec As Xrecord = flRecId.GetObject(OpenMode.ForRead, False, True)
                    Dim SignDataRec As ResultBuffer = flRec.Data
                    If SignDataRec IsNot Nothing Then
                        Dim i As Integer = 0
                        For Each tv As TypedValue In SignDataRec
                            If itemIndex.Length = 0 Then
                                ItemString(i) = tv.Value.ToString
                            Else '指定取数的序数
                                ' i counts item positions in the record; j is where that position
                                ' was asked for, or -1 if it was not requested.
                                Dim j As Integer = DataIndexInRange(i, itemIndex)
                                If j >= 0 Then ItemString(j) = tv.Value.ToString
                            End If
                            i += 1
                        Next
                    End If
                End If
            End If
        End If
        GetSignData = ItemString
        If tr IsNot Nothing Then tr.Dispose()
        Exit Function
Err_Process:
        GetSignData = Nothing
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Updates the "0" header record from triples of (item index, expected old value, new value); a
    ''' count that is not a multiple of three changes nothing. For example ("16", "", "2B4") writes
    ''' "2B4" into item 16, and the old Data is read before the record is cleared.
    ''' </summary>
    Private Sub SetSignData(ByVal imgName As String, ParamArray DataItem() As String)
        On Error GoTo Err_Process
        If (UBound(DataItem) + 1) Mod 3 <> 0 Then GoTo Err_Hand
        Dim DataLength As Integer = (UBound(DataItem) + 1) \ 3

        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim baseDictionary As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
        If baseDictionary Is Nothing Then GoTo Err_Hand
        Dim flDictId As ObjectId = baseDictionary.GetAt(imgName)
        If Not flDictId.IsNull Then
            Dim flDict As DBDictionary = flDictId.GetObject(OpenMode.ForRead, False, True)
            Dim flRecId As ObjectId = flDict.GetAt("0")
            If Not flRecId.IsNull Then
                Dim flRec As Xrecord = flRecId.GetObject(OpenMode.ForRead, False, True)
                Dim SignDataRec As ResultBuffer = flRec.Data
                #Region " 清空原有数据，补0空格 "
                ' The existing record is first reduced to a single empty string and re-set under
                ' key "0"; the rebuilt record then replaces it in the same transaction.
                Dim emptyXdata As ResultBuffer = New ResultBuffer()
                emptyXdata.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), ""))
                flRec.UpgradeOpen()
                flRec.Data = emptyXdata
                emptyXdata.Dispose()
                flDict.UpgradeOpen()
                flDict.SetAt("0", flRec)
                #End Region
                '开始更新数据
                If DataItem.Length > 0 Then
                    Dim ss As ResultBuffer = New ResultBuffer
                    If SignDataRec IsNot Nothing Then
                        Dim i As Integer = 0
                        For Each tv As TypedValue In SignDataRec
                            ' Each old item keeps its type code; only the value changes when a
                            ' triple selects it, so the item count and order stay the same.
                            Dim ElementPosition As Integer = DataItemInUpdateList(i, tv.Value.ToString, DataItem)
                            If ElementPosition >= 0 Then
                                ss.Add(New TypedValue(tv.TypeCode, DataItem(ElementPosition)))
                            Else
                                ss.Add(New TypedValue(tv.TypeCode, tv.Value))
                            End If
                            i += 1
                        Next
                    End If
                    '替换到相应的座序中去
                    Dim xrec1 As Xrecord = New Xrecord()
                    xrec1.Data = ss
                    ss.Dispose()
                    ' The rebuilt record is a new Xrecord stored under key "0", so the dictionary
                    ' entry now points at it; the commit makes both steps permanent together.
                    flDict.SetAt("0", xrec1)
                    tr.AddNewlyCreatedDBObject(xrec1, True)
                    xrec1.Dispose()
                    tr.Commit()
                End If
            End If
        End If
        GoTo Err_Hand
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Drops the length of the signature tag from the left whenever the tag occurs in the string;
    ''' "Sigpyccad1" becomes "1" and the bare tag becomes "".
    ''' </summary>
    Private Function DeleteBRAVETIXSignatureStr(ByVal str As String) As String
        If InStr(str, BRAVETIXSignatureStr) Then
            DeleteBRAVETIXSignatureStr = Microsoft.VisualBasic.Right(str, Len(str) - Len(BRAVETIXSignatureStr))
        Else
            DeleteBRAVETIXSignatureStr = str
        End If
    End Function

    ''' <summary>
    ''' Returns the position in DataItem of the new value for item XCount, or -1. The first triple
    ''' for that item wins if its expected value is empty after the tag is stripped, or if it equals
    ''' the current value PreValue. When no triple qualifies, the loop ends and falls into the label
    ''' that returns -1.
    ''' </summary>
    Private Function DataItemInUpdateList(ByVal XCount As Integer, ByVal PreValue As String, ByVal DataItem() As String) As Integer
        On Error GoTo Err_Process
        Dim achItemNumber As Integer  '最多同时设置10个签名，第几个签名图标
        Dim SaveIndex As Integer
        achItemNumber = (UBound(DataItem) + 1) \ 3           '保证数组共有3个整数倍，否则就出错
        For SaveIndex = 1 To achItemNumber      ' 移动判断前一值的循环。
            If Integer.Parse(DataItem(((SaveIndex - 1) * 3))) = XCount Then
                If DeleteBRAVETIXSignatureStr(DataItem(((SaveIndex - 1) * 3 + 1))) = "" Then   '一般情况 空白才写入，都有数值的情况下数组的第二位设置成None
                    DataItemInUpdateList = ((SaveIndex - 1) * 3 + 2)
                    Exit Function
                End If
                If DataItem(((SaveIndex - 1) * 3 + 1)) = PreValue Then    '检查前一个有效的签名 数值是否一致
                    DataItemInUpdateList = ((SaveIndex - 1) * 3 + 2)
                    Exit Function
                End If
            End If
        Next
Err_Process:
        DataItemInUpdateList = -1
    End Function

    ''' <summary>
    ''' Returns where iCount appears in IndexValue, or -1 by falling through to the label after the
    ''' loop; any error also gives -1.
    ''' </summary>
    Private Function DataIndexInRange(ByVal iCount As Integer, ByVal IndexValue() As Integer) As Integer
        On Error GoTo Err_Process
        For i As Integer = 0 To UBound(IndexValue)
            If iCount = IndexValue(i) Then
                Return i
            End If
        Next
Err_Process:
        DataIndexInRange = -1
    End Function

    ''' <summary>
    ''' Erases each signature's overlay entity named in item 16 and clears that item back to empty.
    ''' </summary>
    Private Sub DeleteAllLine()
        On Error GoTo Err_Process
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub

        Dim SignImg As RasterImage
        Dim SignData() As String
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SignData = GetSignData(SignImg.Name, 16)
            If SignData.Length > 0 Then
                If SignData(0) <> "" Then  '存储有无效的暂存文件名称
                    DeleteEntity(SignData(0))
                    SetSignData(SignImg.Name, "16", "", "")
                End If
            End If
        Next
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' For each listed signature, InFlag 2 removes only records whose position item 15 is empty;
    ''' any other flag removes all. Removing erases the overlay, the image entity and its image
    ''' definition. Kept handles are written back as the new list, and ResetSignDate drops date text
    ''' whose image is gone.
    ''' </summary>
    Private Sub DeleteSignByFlag(ByVal InFlag As Integer)
        'InFlag 1 删除所有图框内和图框外所有的签名
        'InFlag 2 删除所有图框内的有效签名
        On Error GoTo Err_Process
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub
        Dim SignImg As RasterImage
        Dim SignData() As String
        Dim ObjectToDelete As Boolean
        Dim NewImgHandle() As String

        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SignData = GetSignData(SignImg.Name, 15, 16)
            If SignData.Length > 0 Then
                ObjectToDelete = False
                If InFlag = 2 Then
                    If SignData(0) = "" Then   '检查存储有效暂存文件名称
                        ObjectToDelete = True
                    Else
                        ObjectToDelete = False
                    End If
                Else
                    ObjectToDelete = True
                End If

                If ObjectToDelete Then
                    If SignData(1) <> "" Then  '存储有无效的暂存文件名称
                        DeleteEntity(SignData(1))
                    End If
                    DeleteEntity(ImgHandle(i))
                    DeleteImgRef(SignImg.Name)
                Else
                    ' NewImgHandle stays Nothing when every signature is removed;
                    ' SetSignListHandle then leaves only the application name in the XData.
                    If NewImgHandle Is Nothing Then
                        ReDim NewImgHandle(0)
                    Else
                        ReDim Preserve NewImgHandle(UBound(NewImgHandle) + 1)
                    End If
                    NewImgHandle(UBound(NewImgHandle)) = ImgHandle(i)
                End If
            End If
        Next
        SetSignListHandle(All_OBJECTS_SIGNPIC, NewImgHandle)
        Call ResetSignDate(NewImgHandle)
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' Removes signatures whose position item has four ";" fields, whose first field is
    ''' SignBlockName and whose row equals the requested row. Requested half 0 removes any half, 1
    ''' removes stored halves 0 and 1, and 2 removes stored halves 0 and 2. So an existing left half
    ''' (1) survives a new right half ("3;2"), and both halves can be signed separately.
    ''' </summary>
    Private Sub DeleteSignByPosition(ByVal InSignPosition As String)
        '清除指定位置的签章
        On Error GoTo Err_Process
        Dim SplitList() As String
        SplitList = Split(InSignPosition, ";")
        ' The key must be exactly "row;half"; anything else returns without touching the drawing.
        If SplitList.Length <> 2 Then Exit Sub              '唯一值只传两个参数
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Sub

        Dim SignImg As RasterImage
        Dim SignData() As String
        Dim ObjectToDelete As Boolean
        Dim SignXData() As String
        Dim MovePosition As String
        Dim NewImgHandle() As String
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SignData = GetSignData(SignImg.Name, 15, 16)
            If SignData.Length > 0 Then
                ObjectToDelete = False
                If SignData(0) <> "" Then   '检查存储有效暂存文件名称
                    SignXData = Split(SignData(0), ";")
                    If SignXData.Length = 4 Then
                        If SignBlockName = SignXData(0) And SplitList(0) = SignXData(2) Then  '图框内的不需检查同时只对变更的位置清零
                            MovePosition = SplitList(1)
                            If MovePosition = "0" Then
                                ObjectToDelete = True
                            ElseIf MovePosition = "1" Then
                                If SignXData(3) = "0" Or SignXData(3) = "1" Then ObjectToDelete = True Else ObjectToDelete = False
                            ElseIf MovePosition = "2" Then
                                If SignXData(3) = "0" Or SignXData(3) = "2" Then ObjectToDelete = True Else ObjectToDelete = False
                            Else
                                ObjectToDelete = False
                            End If
                        Else
                            ObjectToDelete = False
                        End If
                    Else
                        ObjectToDelete = False
                    End If
                Else '是无效的
                    ObjectToDelete = False
                End If

                If ObjectToDelete Then
                    If SignData(1) <> "" Then  '存储有无效的暂存文件名称
                        DeleteEntity(SignData(1))
                    End If
                    DeleteEntity(ImgHandle(i))
                    DeleteImgRef(SignImg.Name)
                Else
                    If NewImgHandle Is Nothing Then
                        ReDim NewImgHandle(0)
                    Else
                        ReDim Preserve NewImgHandle(UBound(NewImgHandle) + 1)
                    End If
                    NewImgHandle(UBound(NewImgHandle)) = ImgHandle(i)
                End If
            End If
        Next
        SetSignListHandle(All_OBJECTS_SIGNPIC, NewImgHandle)
        Call ResetSignDate(NewImgHandle)
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    ''' <summary>
    ''' Same matching rules as DeleteSignByPosition but only reports whether a matching signature
    ''' exists; a malformed key or an empty list returns False.
    ''' </summary>
    Private Function ExistsSignByPosition(ByVal InSignPosition As String) As Boolean
        '检查指定位置是否已有签章
        On Error GoTo Err_Process
        Dim SplitList() As String
        SplitList = Split(InSignPosition, ";")
        If SplitList.Length <> 2 Then Exit Function              '唯一值只传两个参数
        Dim ImgHandle() As String
        ImgHandle = GetSignListHandle(All_OBJECTS_SIGNPIC)
        If ImgHandle Is Nothing Then Exit Function

        Dim SignImg As RasterImage
        Dim SignData() As String
        Dim ObjectToDelete As Boolean
        Dim SignXData() As String
        Dim Position As String
        For i As Integer = LBound(ImgHandle) To UBound(ImgHandle)
            SignImg = GetSignImage(ImgHandle(i))
            SignData = GetSignData(SignImg.Name, 15, 16)
            If SignData.Length > 0 Then
                ObjectToDelete = False
                If SignData(0) <> "" Then   '检查存储有效暂存文件名称
                    SignXData = Split(SignData(0), ";")
                    If SignXData.Length = 4 Then
                        If SignBlockName = SignXData(0) And SplitList(0) = SignXData(2) Then  '图框内的不需检查同时只对变更的位置清零
                            Position = SplitList(1)
                            If Position = "0" Then
                                Return True
                            ElseIf Position = "1" Then
                                If SignXData(3) = "0" Or SignXData(3) = "1" Then Return True
                            ElseIf Position = "2" Then
                                If SignXData(3) = "0" Or SignXData(3) = "2" Then Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next
Err_Process:
        Return False
    End Function

    ''' <summary>
    ''' Each date-list entry has the form "imageHandle;textHandle" or "imageHandle;h1,h2,h3".
    ''' Entries whose image handle is still in imgHandleList are kept. The others have their text
    ''' entities erased, for example "2A0;2B1,2B2,2B3" erases three texts. The kept entries then
    ''' replace the list.
    ''' </summary>
    Private Sub ResetSignDate(ByVal imgHandleList() As String)
        Dim SignDateXdata() As String
        On Error GoTo Err_Process
        '重置签名日期对象
        Dim SignDateList() As String  '存储签名日期性息SignDateList ，第一个为图片句柄，第二个为日期句柄
        Dim NewSignDateXdata() As String
        SignDateList = GetSignListHandle("BRAVETIXSignDate")
        If SignDateList Is Nothing Then Exit Sub
        For i As Integer = 0 To SignDateList.Length - 1
            Dim ImgHandle As String = ""
            Dim DateHandle As String = ""
            ' An entry without ";" leaves both handles empty; it is not kept, and the erase of an
            ' empty handle fails quietly inside DeleteEntity.
            If Microsoft.VisualBasic.InStr(SignDateList(i), ";") > 0 Then
                ImgHandle = Microsoft.VisualBasic.Left(SignDateList(i), Microsoft.VisualBasic.InStr(SignDateList(i), ";") - 1)
                DateHandle = SignDateList(i).Substring(Microsoft.VisualBasic.InStr(SignDateList(i), ";"))
            End If
            If ItemInArray(ImgHandle, imgHandleList) Then  '图块消失 同时删除新增文字列
                If NewSignDateXdata Is Nothing Then
                    ReDim NewSignDateXdata(0)
                Else
                    ReDim Preserve NewSignDateXdata(UBound(NewSignDateXdata) + 1)
                End If
                NewSignDateXdata(UBound(NewSignDateXdata)) = SignDateList(i)
            ElseIf DateHandle.Contains(",") Then
                SignDateXdata = Split(DateHandle, ",")
                For t As Integer = 0 To SignDateXdata.Length - 1
                    If SignDateXdata(t) <> "" Then
                        DeleteEntity(SignDateXdata(t))
                    End If
                Next
            Else
                DeleteEntity(DateHandle)
            End If
        Next
        SetSignListHandle("BRAVETIXSignDate", NewSignDateXdata)
        Exit Sub
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Sub

    '测试是否属于数组中的数据
    Private Function ItemInArray(ByVal item As String, ByVal ItemList() As String) As Boolean
        ' Plain linear search with exact string comparison; Nothing or an empty list gives False.
        On Error GoTo Err_Process
        If ItemList Is Nothing Then Return False
        If ItemList.Length <= 0 Then Return False
        For i As Integer = 0 To ItemList.Length - 1
            If ItemList(i) = item Then Return True
        Next
        Return False
Err_Process:
        ItemInArray = False
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Function

    ''' <summary>
    ''' Erases the image definition stored under imgName in the image dictionary, which AddNewImage
    ''' filled under the same name; the commit happens only when that name exists.
    ''' </summary>
    Private Sub DeleteImgRef(ByVal imgName As String)
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim rasterDictId As ObjectId = RasterImageDef.GetImageDictionary(db)
        Dim rasterDict As DBDictionary = tr.GetObject(rasterDictId, OpenMode.ForRead)
        If rasterDict.Contains(imgName) Then
            Dim ImgDefId As ObjectId = rasterDict.GetAt(imgName)
            Dim ImgDef As RasterImageDef = tr.GetObject(ImgDefId, OpenMode.ForWrite)
            ImgDef.Erase()
            tr.Commit()
        End If
        GoTo Err_Hand
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Erases any object given as a hex handle, erased ones included; errors are swallowed without
    ''' touching AppErrMsg, so callers cannot tell whether anything was removed.
    ''' </summary>
    Private Sub DeleteEntity(ByVal entHandle As String)
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim SignHandle As New Handle(Convert.ToInt64(entHandle, 16))
        Dim acadObjIdSign As ObjectId = db.GetObjectId(False, SignHandle, 0)
        Dim acadObjDBObjSign As DBObject = tr.GetObject(acadObjIdSign, OpenMode.ForWrite, False, True)
        If Not acadObjDBObjSign Is Nothing Then
            acadObjDBObjSign.Erase()       '直接删除对象       
        End If
        tr.Commit()
Err_Process:
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Sets the visibility of the raster image with the given hex handle; a handle that is not a
    ''' raster image raises an error, which is recorded.
    ''' </summary>
    Private Sub SetImageVisible(ByVal entHandle As String, ByVal DisplayOrNot As Boolean)
        '控制是否显示
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim SignHandle As New Handle(Convert.ToInt64(entHandle, 16))
        Dim acadObjIdSign As ObjectId = db.GetObjectId(False, SignHandle, 0)
        Dim SignImg As RasterImage = tr.GetObject(acadObjIdSign, OpenMode.ForWrite, False, True)
        If Not SignImg Is Nothing Then
            SignImg.Visible = DisplayOrNot
        End If
        tr.Commit()
        GoTo Err_Hand
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Exports the drawing to a temp DXF, filters it with CopyDxfFile into a second file, hashes
    ''' that file with the MD5 class and deletes both temp files. Only the entities the filter
    ''' writes affect the result, and any failure returns "", which callers then store with only the
    ''' tag.
    ''' </summary>
    Private Function GetMD5Value() As String
        On Error GoTo Err_Process
        Dim picTempDXFName As String
        Dim picTempDXF As String
        Dim picTempDXFFormat As String
        Dim picMD5 As MD5.MD5Class
        picTempDXFName = IO.Path.GetTempPath & "CADSignatureTempDXF"
        picTempDXF = picTempDXFName & ".dxf"
        picTempDXFFormat = picTempDXFName & "Format.dxf"

        On Error Resume Next '不记录未标志为无效的签名文件
        If File.Exists(picTempDXF) Then File.Delete(picTempDXF)
        On Error GoTo Err_Process
        ' The DXF is written with 16 decimal places in the AC1800 format whatever version the
        ' drawing has, so the digest does not depend on the source file's format.
        db.DxfOut(picTempDXF, 16, DwgVersion.AC1800)

        CopyDxfFile(picTempDXF, picTempDXFFormat)
        On Error Resume Next '不记录未标志为无效的签名文件
        If File.Exists(picTempDXF) Then File.Delete(picTempDXF)
        On Error GoTo Err_Process
        picMD5 = New MD5.MD5ClassClass
        GetMD5Value = picMD5.MD5File("Open FileStr For Binary As iFileHandle", picTempDXFFormat)
        picMD5 = Nothing
        On Error Resume Next '不记录未标志为无效的签名文件
        If File.Exists(picTempDXFFormat) Then File.Delete(picTempDXFFormat)
        On Error GoTo Err_Process
        Exit Function
Err_Process:
        GetMD5Value = ""
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Function

    ''' <summary>
    ''' Inserts a raster image of imgFile into model space and returns its handle in hex, or "" on
    ''' failure. An existing definition with the same name is reused; otherwise a new one is loaded.
    ''' The orientation's origin and two axis vectors set the image's corner, width and height in
    ''' drawing units.
    ''' </summary>
    Private Function AddNewImage(ByVal imgName As String, ByVal imgFile As String, ByVal imgPosition As Autodesk.AutoCAD.Geometry.CoordinateSystem3d) As String
        On Error GoTo Err_Process
        Dim acBlkTbl As BlockTable ' blockTable
        Dim acBlkTblRec As BlockTableRecord
        Dim imgDef As RasterImageDef
        Dim imgid As ObjectId
        Dim tr As Transaction = Nothing
        tr = db.TransactionManager.StartTransaction()
        imgid = RasterImageDef.GetImageDictionary(db)
        ' The image dictionary may not exist in a drawing that has never held images, so it is
        ' created on demand.
        If imgid.IsNull Then imgid = RasterImageDef.CreateImageDictionary(db)
        Dim imgDefDict As DBDictionary = tr.GetObject(imgid, OpenMode.ForRead)

        If imgDefDict.Contains(imgName) Then '添加了相同名称的图像
            imgid = imgDefDict.GetAt(imgName)
        Else '添加一个新名称图像
            imgDef = New RasterImageDef
            imgDef.SourceFileName = imgFile
            imgDef.Load()
            imgDefDict.UpgradeOpen()
            imgid = imgDefDict.SetAt(imgName, imgDef)
            tr.AddNewlyCreatedDBObject(imgDef, True)
            imgDef.Dispose()
        End If

        Dim imgEnt As New RasterImage
        ' Set the ImageDefId property to associate the image 
        ' with an active image definition object in the 
        ' drawing database. 

        imgEnt.ImageDefId = imgid
        imgEnt.Orientation = imgPosition
        imgEnt.ImageTransparency = True
        imgEnt.Visible = True

        acBlkTbl = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        acBlkTblRec = tr.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        acBlkTblRec.AppendEntity(imgEnt)
        tr.AddNewlyCreatedDBObject(imgEnt, True)
        tr.Commit()
        ' The handle is read after the commit, when the new entity has its final handle;
        ' AddNewSign and SetSignXData store this hex string.
        AddNewImage = Hex(imgEnt.Handle.Value)
        imgEnt.Dispose()
        GoTo Err_Hand
Err_Process:
        If imgDef IsNot Nothing Then imgDef.Erase()
        AddNewImage = ""
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If acBlkTblRec IsNot Nothing Then acBlkTblRec.Dispose()
        If acBlkTbl IsNot Nothing Then acBlkTbl.Dispose()
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Opens or creates the ACAD_IMAGE_VARS raster variables and sets the image frame: 1 shows
    ''' frames above the images, any other value turns them off.
    ''' </summary>
    Private Sub SetImageFrame(ByVal Flag As Integer)
        'Flag=1 显示tif图片内容边框    Flag<>1 不显示边框
        On Error GoTo Err_Process
        Dim imgVarsName As String
        Dim rv As RasterVariables
        Dim DBDic As DBDictionary
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        DBDic = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
        imgVarsName = "ACAD_IMAGE_VARS"
        If DBDic.Contains(imgVarsName) Then '存在命名字典栏目
            Dim varsId As ObjectId = DBDic.GetAt(imgVarsName)
            rv = tr.GetObject(varsId, OpenMode.ForWrite)
        Else '不存在命名字典栏目
            rv = New RasterVariables
            DBDic.UpgradeOpen()
            DBDic.SetAt(imgVarsName, rv)
            tr.AddNewlyCreatedDBObject(rv, True)
        End If

        If Flag = 1 Then
            rv.ImageFrame = FrameSetting.ImageFrameAbove
        Else
            rv.ImageFrame = FrameSetting.ImageFrameOff
        End If
        rv.Dispose()
        tr.Commit()
        GoTo Err_Hand
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    '增加新的签名
    Private Function AddNewSign(ByVal BlockIndex As Integer, ByVal SignPositon As String, ByVal SignFlag As String, ByVal SignPicture As String, ByVal SignDate As String, ByVal SignLianhePosition As String) As String
        ' Places one signature for one block and returns a message: compute the cell, copy and
        ' measure the picture, fit it into the cell keeping its aspect ratio, insert it, write its
        ' record and add the date when needed. The first failing step returns its message and
        ' skips the rest.
        Dim SignX1 As Double
        Dim SignY1 As Double
        Dim SignX2 As Double
        Dim SignY2 As Double
        Dim SignX3 As Double
        Dim SignY3 As Double
        On Error GoTo Err_Process
        ' One generated name ties three things together: the temp GIF file, the image definition
        ' name and the named-object dictionary holding the signature record. GetSignData and
        ' SetSignData find the record through the image's name.
        Dim sg As String = PubFunc.GetTempPicFileStr()
        Dim TempKWC As String = IO.Path.GetTempPath & sg & ".gif"
        File.Copy(SignPicture, TempKWC, True)

        If Not GetSignPosition(BlockIndex, SignPositon, SignLianhePosition, SignX1, SignY1, SignX2, SignY2, SignX3, SignY3) Then
            Return "签名位置不正确"
        End If

        Dim imgWidth As Integer
        Dim ImgHeight As Integer
        If Not GetSignPictureSize(TempKWC, imgWidth, ImgHeight) Then    '获取印章图片的大小
            Return "签名图片尺寸不正确"
        End If

        Dim BiliABC As Double
        ' Picture aspect ratio (width/height); a zero height falls back to 1 to avoid dividing by
        ' zero.
        If ImgHeight > 0 Then
            BiliABC = imgWidth / ImgHeight
        Else
            BiliABC = 1
        End If

        Dim BiliXY As Double  '印章坐标系统的长宽比
        If Math.Abs(SignY2 - SignY1) > 0 Then
            BiliXY = Math.Abs(SignX2 - SignX1) / Math.Abs(SignY2 - SignY1)
        Else
            BiliXY = 1
        End If

        ' Fits the picture inside the cell and centres it. For a 24 × 8 cell (ratio 3) and a 200 ×
        ' 100 picture (ratio 2), the image becomes 16 wide with x1 moved right by 4. A 400 × 100
        ' picture (ratio 4) becomes 6 high with y1 moved up by 1.
        If BiliABC >= BiliXY Then
            SignY1 = SignY1 + Math.Abs(SignY2 - SignY1) / 2 - Math.Abs(SignX2 - SignX1) / (2 * BiliABC)
            SignY2 = SignY1 + Math.Abs(SignX2 - SignX1) / BiliABC
        Else
            SignX1 = SignX1 + Math.Abs(SignX2 - SignX1) / 2 - Math.Abs(SignY2 - SignY1) * BiliABC / 2
            SignX2 = SignX1 + Math.Abs(SignY2 - SignY1) * BiliABC
        End If

        ' The two axis vectors carry the final width and height, so the inserted image spans
        ' exactly the fitted rectangle, with its origin at the lower-left corner.
        Dim v1 As New Vector3d(SignX2 - SignX1, 0, 0)
        Dim v2 As New Vector3d(0, SignY2 - SignY1, 0)
        Dim p0 As New Point3d(SignX1, SignY1, 0)
        Dim position As New CoordinateSystem3d(p0, v1, v2)
        Dim ImgHandleString As String = AddNewImage(sg, TempKWC, position)
        If ImgHandleString = "" Then Return "签名图片无法插入"

        If Not SetSignXData(sg, TempKWC, ImgHandleString, SignFlag, SignPositon) Then Return "签名数据无法写入"

        ' Dates are only written for whole-cell (0) or right-half (2) signatures; a left-half
        ' signature never gets date text.
        If Microsoft.VisualBasic.Right(SignPositon, 1) = "0" Or Microsoft.VisualBasic.Right(SignPositon, 1) = "2" Then
            If Not SetSignDate(SignDate, SignX3, SignY3, ImgHandleString, BlockIndex) Then Return "签名日期无法写入"
        End If

        Return "签名成功"
Err_Process:
        AddNewSign = "未知错误"
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Function

    '增加签名日期
    Private Function SetSignDate(ByVal SignDate As String, ByVal x As Double, ByVal y As Double, ByVal SignHandle As String, ByVal BlockIndex As Integer) As Boolean
        ' Writes the date at (x, y) as text 2.5 × the block's X scale high and records the new
        ' text handles with the image handle in the date list that ResetSignDate reads. An empty
        ' date writes nothing and still succeeds; so does a block type with no case below.
        On Error GoTo Err_Process
        If Trim(SignDate) = "" Then Return True
        '图框大小差2.5倍关系 
        Dim TextSystem As Double = 2.5 * BiLiX(BlockIndex)

        Dim StyleId As ObjectId = GetOrAddHZStyle("SignText")
        Dim TextHandleString As String = ""

        ' Types 1–4, 100–103, 108 and 109 take the date as one string. The other types split a
        ' three-part dotted string "A.B.C" into three texts at scaled X offsets of 0, 12 and 20
        ' for types 5, 6, 104 and 105; 0, 9 and 14 for type 106; and 0, 5.8 and 11.4 for type 107,
        ' which keeps only the last two characters of A. Any other part count falls back to one
        ' string.
        Select Case TuKuangType(BlockIndex)
            Case 1, 2, 3, 4, 100, 101, 102, 103, 108, 109
                TextHandleString = AddOneTextObject(SignDate, StyleId, TextSystem, x, y)
            Case 5, 6, 104, 105
                Dim DateSplit() As String = Split(SignDate, ".")
                If DateSplit.Length <> 3 Then
                    TextHandleString = AddOneTextObject(SignDate, StyleId, TextSystem, x, y)
                Else
                    TextHandleString = AddOneTextObject(DateSplit(0), StyleId, TextSystem, x, y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(1), StyleId, TextSystem, x + 12 * BiLiX(BlockIndex), y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(2), StyleId, TextSystem, x + 20 * BiLiX(BlockIndex), y)
                End If
            Case 106
                Dim DateSplit() As String = Split(SignDate, ".")
                If DateSplit.Length <> 3 Then
                    TextHandleString = AddOneTextObject(SignDate, StyleId, TextSystem, x, y)
                Else
                    TextHandleString = AddOneTextObject(DateSplit(0), StyleId, TextSystem, x, y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(1), StyleId, TextSystem, x + 9 * BiLiX(BlockIndex), y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(2), StyleId, TextSystem, x + 14 * BiLiX(BlockIndex), y)
                End If
            Case 107
                Dim DateSplit() As String = Split(SignDate, ".")
                If DateSplit.Length <> 3 Then
                    TextHandleString = AddOneTextObject(SignDate, StyleId, TextSystem, x, y)
                Else
                    TextHandleString = AddOneTextObject(Microsoft.VisualBasic.Right(DateSplit(0), 2), StyleId, TextSystem, x, y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(1), StyleId, TextSystem, x + 5.8 * BiLiX(BlockIndex), y)
                    TextHandleString &= "," & AddOneTextObject(DateSplit(2), StyleId, TextSystem, x + 11.4 * BiLiX(BlockIndex), y)
                End If
        End Select
        If TextHandleString <> "" Then AddLayoutXdata("BRAVETIXSignDate", SignHandle & ";" & TextHandleString)
        Return True
Err_Process:
        SetSignDate = False
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
    End Function

    ''' <summary>
    ''' Adds one single-line text to model space, left-justified and centred vertically on (x, y),
    ''' and returns its hex handle, or "" on error. Because the justification is not the default,
    ''' AlignmentPoint must be set along with Position.
    ''' </summary>
    Private Function AddOneTextObject(ByVal TextValue As String, ByVal StyleID As ObjectId, ByVal TextHeight As Double, ByVal x As Double, ByVal y As Double) As String
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim TextObject As DBText = New DBText
        TextObject.TextString = TextValue
        TextObject.Position = New Point3d(x, y, 0)
        TextObject.Height = TextHeight
        TextObject.WidthFactor = 0.65  '设置长宽比
        TextObject.HorizontalMode = TextHorizontalMode.TextLeft '单行文字可以使用.HorizontalMode = TextHorizontalMode.TextLeft   
        TextObject.VerticalMode = TextVerticalMode.TextVerticalMid          '单行型文字可以用AlignmentPoint属性调整位置
        TextObject.AlignmentPoint = New Point3d(x, y, 0)

        ' A null style id leaves the database default style in place.
        If StyleID <> Nothing Then
            TextObject.TextStyleId = StyleID
        End If

        Dim acBlkTbl As BlockTable ' blockTable
        acBlkTbl = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim acBlkTblRec As BlockTableRecord
        acBlkTblRec = tr.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        acBlkTblRec.AppendEntity(TextObject)

        If acBlkTblRec IsNot Nothing Then acBlkTblRec.Dispose()
        If acBlkTbl IsNot Nothing Then acBlkTbl.Dispose()

        tr.AddNewlyCreatedDBObject(TextObject, True)
        AddOneTextObject = Hex(TextObject.Handle.Value)

        TextObject.Dispose()
        tr.Commit()
        GoTo Err_Hand
Err_Process:
        AddOneTextObject = ""
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Returns the text style whose name matches StyleName ignoring case. Otherwise it creates one
    ''' with the romans.shx main font and hztxta.shx big font, 0.65 width factor and height 0, so
    ''' each text sets its own height. DwgVbHost.FindFile looks these font files up in the Fonts
    ''' folder beside the assembly.
    ''' </summary>
    Private Function GetOrAddHZStyle(ByVal StyleName As String) As ObjectId
        On Error GoTo Err_Process
        Dim tstr As TextStyleTableRecord

        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim tst As TextStyleTable = tr.GetObject(db.TextStyleTableId, OpenMode.ForRead, False)
        If tst IsNot Nothing Then
            For Each tstid As ObjectId In tst
                tstr = tr.GetObject(tstid, OpenMode.ForRead)
                If tstr IsNot Nothing Then
                    If LCase(tstr.Name) = LCase(StyleName) Then
                        GetOrAddHZStyle = tstr.ObjectId
                        GoTo Err_Hand
                    End If
                End If
            Next
        End If
        tst.UpgradeOpen()
        tstr = New TextStyleTableRecord
        tstr.Name = StyleName
        tst.Add(tstr)
        tstr.FileName = "romans.shx"
        tstr.BigFontFileName = "hztxta.shx"
        tstr.ObliquingAngle = 0
        tstr.XScale = 0.65
        tstr.TextSize = 0.0
        tstr.IsVertical = False
        tstr.IsShapeFile = False
        tr.AddNewlyCreatedDBObject(tstr, True)
        tr.Commit()
        GetOrAddHZStyle = tstr.ObjectId
        GoTo Err_Hand
Err_Process:
        GetOrAddHZStyle = Nothing
Err_Hand:
        If tst IsNot Nothing Then tst.Dispose()
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Reads the picture's pixel width and height by loading it into a PictureBox; any load failure
    ''' returns False, so AddNewSign reports a size error.
    ''' </summary>
    Private Function GetSignPictureSize(ByVal imgFileName As String, ByRef imgWidth As Integer, ByRef imgHeight As Integer) As Boolean
        On Error GoTo ErrHand
        Dim pic As System.Windows.Forms.PictureBox
        pic = New System.Windows.Forms.PictureBox
        pic.SizeMode = PictureBoxSizeMode.AutoSize
        pic.Load(imgFileName)
        imgWidth = pic.Image.Width
        imgHeight = pic.Image.Height
        pic.Dispose()
        Return True
ErrHand:
        Return False
    End Function

    ''' <summary>
    ''' Computes the signature cell (x1, y1)–(x2, y2) and the date anchor (x3, y3) from the block's
    ''' insertion point plus fixed offsets times its scale. Rows count down from the top: for type 1
    ''' with base (0,0), scale 1 and row 2, x spans 20–44, y1 = (6 − 2) × 8 + 1 = 33, y2 = 41 and
    ''' the date sits at (45, 37). A position key without exactly two fields returns False.
    ''' </summary>
    Private Function GetSignPosition(ByVal BlockIndex As Integer, ByVal SignPosition As String, ByVal SignLianhePosition As String, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double) As Boolean
        On Error GoTo Err_Process
        Dim PositionSplit() As String
        PositionSplit = Split(SignPosition, ";")
        If PositionSplit.Length <> 2 Then Return False

        Select Case SignType
            '0为年月日 其余位分
            '0 1 2 3为分 BiLiX(BlockIndex)    小写为
            Case 1
                ' Types 1–6 measure from an insertion point to the left of the cells; types
                ' 100–109 use negative X offsets, so their cells lie left of the insertion point.
                Select Case TuKuangType(BlockIndex)
                    Case 1    'GCS 图框
                        '签名时间返回到X3 y3位置
                        x1 = BasePoint(BlockIndex).X + 20 * BiLiX(BlockIndex)       '图框1底边距离
                        x2 = x1 + 24 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (6 - Integer.Parse(PositionSplit(0))) * 8 * BiLiY(BlockIndex) + BiLiY(BlockIndex)
                        y2 = y1 + 8 * BiLiY(BlockIndex)
                        y3 = y1 + 4 * BiLiY(BlockIndex)
                    Case 2   'AT 图框
                        ' Type 2 has two columns: rows 0–3 start 15 units right of the base and
                        ' rows 4 and up start 60 units right, each row 7 units high. Row 5 gives
                        ' y1 = (7 − 5) × 7 = 14.
                        If Integer.Parse(PositionSplit(0)) < 4 Then
                            x1 = BasePoint(BlockIndex).X + 15 * BiLiX(BlockIndex)
                            x2 = x1 + 15 * BiLiX(BlockIndex)
                            y1 = BasePoint(BlockIndex).Y + (3 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                            y2 = y1 + 7 * BiLiY(BlockIndex)
                        Else
                            x1 = BasePoint(BlockIndex).X + 60 * BiLiX(BlockIndex)
                            x2 = x1 + 15 * BiLiX(BlockIndex)
                            y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                            y2 = y1 + 7 * BiLiY(BlockIndex)
                        End If
                        x3 = x2 + BiLiX(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 3    'MCS 图框    224*77
                        x1 = BasePoint(BlockIndex).X + 16 * BiLiX(BlockIndex)
                        x2 = x1 + 18 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 8 * BiLiY(BlockIndex) + BiLiY(BlockIndex)
                        y2 = y1 + 8 * BiLiY(BlockIndex)
                        y3 = y1 + 4 * BiLiY(BlockIndex)
                    Case 4   'MT 图框    224*61
                        x1 = BasePoint(BlockIndex).X + 16 * BiLiX(BlockIndex)        'X1 小图框从图框底边算
                        x2 = x1 + 18 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 6 * BiLiY(BlockIndex)
                        y2 = y1 + 6 * BiLiY(BlockIndex)
                        y3 = y1 + 3 * BiLiY(BlockIndex)
                    Case 5   '预灌桩图框
                        x1 = BasePoint(BlockIndex).X + 25 * BiLiX(BlockIndex)
                        x2 = x1 + 35 * BiLiX(BlockIndex)
                        x3 = x1 + 6 * BiLiX(BlockIndex)
                        ' Pile frame types accept only rows 0, 3, 4 and 5 at fixed heights, and
                        ' rows 1 and 2 fail. Any other row leaves y1 at the value passed in. The
                        ' date anchor x3 = x1 + 6 here sits inside the cell, 3.5 units below it.
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 51 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 39 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 27 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y + 15 * BiLiY(BlockIndex)
                        End Select
                        y2 = y1 + 6 * BiLiY(BlockIndex)
                        y3 = y1 - 3.5 * BiLiY(BlockIndex)
                    Case 6   '超灌桩图框
                        x1 = BasePoint(BlockIndex).X + 20 * BiLiX(BlockIndex)
                        x2 = x1 + 35 * BiLiX(BlockIndex)
                        x3 = x2 + 7 * BiLiX(BlockIndex)
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 21 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 14 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 7 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y
                        End Select
                        y2 = y1 + 7 * BiLiY(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 100    '简化新图框 测试图框1 
                        '签名时间返回到X3 y3位置
                        x1 = BasePoint(BlockIndex).X - 120 * BiLiX(BlockIndex)       '图框1底边距离
                        x2 = x1 + 24 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (6 - Integer.Parse(PositionSplit(0))) * 8 * BiLiY(BlockIndex) + BiLiY(BlockIndex)
                        y2 = y1 + 8 * BiLiY(BlockIndex)
                        y3 = y1 + 4 * BiLiY(BlockIndex)
                    Case 101   '简化新图框  测试图框2
                        If Integer.Parse(PositionSplit(0)) < 4 Then
                            x1 = BasePoint(BlockIndex).X - 165 * BiLiX(BlockIndex)
                        Else
                            x1 = BasePoint(BlockIndex).X - 120 * BiLiX(BlockIndex)
                        End If
                        x2 = x1 + 15 * BiLiX(BlockIndex)
                        If Integer.Parse(PositionSplit(0)) < 4 Then
                            y1 = BasePoint(BlockIndex).Y + (3 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                        Else
                            y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                        End If
                        y2 = y1 + 7 * BiLiY(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 102   '简化新图框  测试图框1
                        ' The joint position must be "0" or "1"; "1" shifts the cell right by one
                        ' cell width, for example from base − 120 to base − 100 at scale 1.
                        If SignLianhePosition <> "0" And SignLianhePosition <> "1" Then Return False
                        x1 = BasePoint(BlockIndex).X - 120 * BiLiX(BlockIndex) + 20 * BiLiX(BlockIndex) * Integer.Parse(SignLianhePosition)
                        x2 = x1 + 20 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (6 - Integer.Parse(PositionSplit(0))) * 8 * BiLiY(BlockIndex) + BiLiY(BlockIndex)
                        y2 = y1 + 8 * BiLiY(BlockIndex)
                        y3 = y1 + 4 * BiLiY(BlockIndex)
                    Case 103   '简化新图框  测试图框2
                        If SignLianhePosition <> "0" And SignLianhePosition <> "1" Then Return False
                        If Integer.Parse(PositionSplit(0)) < 4 Then
                            x1 = BasePoint(BlockIndex).X - 167 * BiLiX(BlockIndex)
                        Else
                            x1 = BasePoint(BlockIndex).X - 122 * BiLiX(BlockIndex)
                        End If
                        x1 = x1 + 16 * BiLiX(BlockIndex) * Integer.Parse(SignLianhePosition)
                        x2 = x1 + 16 * BiLiX(BlockIndex)
                        If Integer.Parse(PositionSplit(0)) < 4 Then
                            y1 = BasePoint(BlockIndex).Y + (3 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                        Else
                            y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 7 * BiLiY(BlockIndex)
                        End If
                        y2 = y1 + 7 * BiLiY(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 104    '新预灌桩图框 测试图框1 
                        x1 = BasePoint(BlockIndex).X - 115 * BiLiX(BlockIndex)
                        x2 = x1 + 35 * BiLiX(BlockIndex)
                        x3 = x1 + 6 * BiLiX(BlockIndex)
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 51 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 39 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 27 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y + 15 * BiLiY(BlockIndex)
                        End Select
                        y2 = y1 + 6 * BiLiY(BlockIndex)
                        y3 = y1 - 3.5 * BiLiY(BlockIndex)
                    Case 105    '新超灌桩图框  测试图框1 
                        x1 = BasePoint(BlockIndex).X - 160 * BiLiX(BlockIndex)
                        x2 = x1 + 35 * BiLiX(BlockIndex)
                        x3 = x2 + 7 * BiLiX(BlockIndex)
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 21 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 14 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 7 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y
                        End Select
                        y2 = y1 + 7 * BiLiY(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 106    '简化新预灌桩图框  测试图框1
                        If SignLianhePosition <> "0" And SignLianhePosition <> "1" Then Return False
                        x1 = BasePoint(BlockIndex).X - 122 * BiLiX(BlockIndex) + 21 * BiLiX(BlockIndex) * Integer.Parse(SignLianhePosition)
                        x2 = x1 + 21 * BiLiX(BlockIndex)
                        x3 = x1 + BiLiX(BlockIndex)
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 51 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 39 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 27 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y + 15 * BiLiY(BlockIndex)
                        End Select
                        y2 = y1 + 6 * BiLiY(BlockIndex)
                        y3 = y1 - 3.5 * BiLiY(BlockIndex)
                    Case 107    '简化新超灌桩图框  测试图框2
                        If SignLianhePosition <> "0" And SignLianhePosition <> "1" Then Return False
                        ' For type 107 the joint shift is 37 units while the cell is only 19 wide,
                        ' so the two joint cells do not touch.
                        x1 = BasePoint(BlockIndex).X - 164 * BiLiX(BlockIndex) + 37 * BiLiX(BlockIndex) * Integer.Parse(SignLianhePosition)
                        x2 = x1 + 19 * BiLiX(BlockIndex)
                        x3 = x2 + 0.1 * BiLiX(BlockIndex)
                        Select Case PositionSplit(0)
                            Case "0"
                                y1 = BasePoint(BlockIndex).Y + 21 * BiLiY(BlockIndex)
                            Case "1", "2"
                                Return False
                            Case "3"
                                y1 = BasePoint(BlockIndex).Y + 14 * BiLiY(BlockIndex)
                            Case "4"
                                y1 = BasePoint(BlockIndex).Y + 7 * BiLiY(BlockIndex)
                            Case "5"
                                y1 = BasePoint(BlockIndex).Y
                        End Select
                        y2 = y1 + 7 * BiLiY(BlockIndex)
                        y3 = y1 + 3.5 * BiLiY(BlockIndex)
                    Case 108  '简化新图框 测试图框1
                        x1 = BasePoint(BlockIndex).X - 164 * BiLiX(BlockIndex)       '图框1底边距离
                        x2 = x1 + 18 * BiLiX(BlockIndex)
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 8 * BiLiY(BlockIndex) + BiLiY(BlockIndex)
                        y2 = y1 + 8 * BiLiY(BlockIndex)
                        y3 = y1 + 4 * BiLiY(BlockIndex)
                    Case 109  '简化新图框 测试图框1
                        x1 = BasePoint(BlockIndex).X - 164 * BiLiX(BlockIndex)
                        x2 = x1 + 18 * BiLiX(BlockIndex)
                        'X1 小图框从图框底边算
                        x3 = x2 + BiLiX(BlockIndex)
                        y1 = BasePoint(BlockIndex).Y + (7 - Integer.Parse(PositionSplit(0))) * 6 * BiLiY(BlockIndex)
                        y2 = y1 + 6 * BiLiY(BlockIndex)
                        y3 = y1 + 3 * BiLiY(BlockIndex)
                End Select
        End Select
        ' Half 1 keeps the left half of the cell and half 2 the right; for a cell spanning 20–44,
        ' half 1 gives 20–32 and half 2 gives 32–44. Half 0 keeps the full width.
        If Integer.Parse(PositionSplit(1)) = 1 Then  '1为左部
            x2 = (x1 + x2) / 2
        ElseIf Integer.Parse(PositionSplit(1)) = 2 Then  '2为右部
            x1 = (x1 + x2) / 2
        End If
        Return True
Err_Process:
        Return False
    End Function

    ''' <summary>
    ''' Stores one signature as a dictionary named DictName under the named-object dictionary. Key
    ''' "0" holds the 18-item header record, and keys "1" to "k" hold the picture bytes split into
    ''' 255-byte chunks, 130 chunks per record. It then appends the image handle to the layout's
    ''' signature list, and everything is committed together.
    ''' </summary>
    Private Function SetSignXData(ByVal DictName As String, ByVal imgFilename As String, ByVal imgHandle As String, ByVal SignFlag As String, ByVal SignPosition As String) As Boolean
        On Error GoTo Err_Process
        Dim JBYTEArry() As Byte   '位图的字节数组
        Dim fs As FileStream = System.IO.File.OpenRead(imgFilename) '开始读入图片文件 
        ReDim JBYTEArry(fs.Length() - 1)
        fs.Read(JBYTEArry, 0, JBYTEArry.Length) '读入图片到字节数组 
        fs.Close() '关闭文件 

        Dim i, j As Integer
        Dim k As Integer     '记录多少记录行
        Dim m As Integer     '每行记录的字节个数
        ' k is the record count, rounded up: a 40000-byte file needs 40000 / 33150 → 2 records.
        If JBYTEArry.Length \ (XDATA_PIC_LINE * XDATA_PIC_RECORD) = JBYTEArry.Length / (XDATA_PIC_LINE * XDATA_PIC_RECORD) Then
            k = JBYTEArry.Length \ (XDATA_PIC_LINE * XDATA_PIC_RECORD)
        Else
            k = JBYTEArry.Length \ (XDATA_PIC_LINE * XDATA_PIC_RECORD) + 1
        End If

        Dim BaseObjId As ObjectId = CreateBaseDictionaryEntry(DictName)
        Dim XdataLines As Xrecord
        Dim ss As ResultBuffer

        XdataLines = New Xrecord()
        ss = New ResultBuffer
        ' Zero-based item indexes used elsewhere: 5 is the tag plus the digest, 13 the tag plus
        ' the flag (valid when "1"), 15 the position "block;1;row;half", and 16 the overlay
        ' handle, which starts empty.
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), SignUser))
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), SignPassword))     '签名密码
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), "1"))
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), "1"))         '记录签名时间，并验证密码
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr & "1"))
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr & PreMD5Value))
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), FileLen(imgFilename).ToString))    '第十一行，存放文件长度
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), k.ToString))              '第十二行，以行计数总行数                
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), AuthServerTime))          '第十三行 添加一个日期
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), SignCert))                '第十四行，证书序列号
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr))         '第十五行，开始读取的双字图片头的KWC文字
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr & PubFunc.UserCode(CheckType.ToString)))  '第十六行签名应用系统标识
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr & BRAVETIXSignatureVer))  '第十七行签名应用版本标识
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), BRAVETIXSignatureStr & SignFlag))               '第十八行数据签名标志
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), "1"))                 '第十九行 存储数据的版本计数值1
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), SignBlockName & ";" & "1" & ";" & SignPosition))  '第二二行存储图名称、数据同步方式（类型）、临合方式（整体或标本兼）、位置(可能包含有分隔符如“分隔符”)
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), ""))                   '第二十行是否存在临合标志，“1”传送临合方式
        ss.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), ""))                   '第二十一行,存放临合后的位置，如果无临合则为空
        XdataLines.Data = ss
        ss.Dispose()
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim XrecordDict As DBDictionary = tr.GetObject(BaseObjId, OpenMode.ForRead, False)
        ' The header is only added when key "0" is absent; a fresh generated name normally means a
        ' new, empty dictionary.
        If Not XrecordDict.Contains("0") Then
            XrecordDict.UpgradeOpen()
            XrecordDict.SetAt("0", XdataLines)
            db.TransactionManager.AddNewlyCreatedDBObject(XdataLines, True)
            XdataLines.Dispose()
        End If
        For i = 1 To k
            Dim Xrecords As Xrecord = New Xrecord()
            Dim ss1 As ResultBuffer = New ResultBuffer()
            ' The last record holds only the remainder, in chunks rounded up. For 40000 bytes the
            ' remainder is 6850, giving 27 chunks: 26 full ones and a final one of 6850 − 26 × 255
            ' = 220 bytes.
            If i = k Then
                If JBYTEArry.Length \ (XDATA_PIC_LINE * XDATA_PIC_RECORD) = JBYTEArry.Length / (XDATA_PIC_LINE * XDATA_PIC_RECORD) Then
                    m = XDATA_PIC_LINE
                ElseIf (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) \ XDATA_PIC_RECORD = (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) / XDATA_PIC_RECORD Then
                    m = (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) \ XDATA_PIC_RECORD
                Else
                    m = (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) \ XDATA_PIC_RECORD + 1
                End If
            Else
                m = XDATA_PIC_LINE
            End If
            For j = 0 To m - 1
                Dim AllLineNum As Integer
                If i = k Then  '为最后一行
                    If j = m - 1 Then  '第一行的不一定满导
                        ' The final chunk is full when the remainder divides evenly by 255;
                        ' otherwise it holds remainder mod 255 bytes.
                        If (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) \ XDATA_PIC_RECORD = (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD)) / XDATA_PIC_RECORD Then
                            AllLineNum = XDATA_PIC_RECORD
                        Else
                            AllLineNum = (JBYTEArry.Length Mod (XDATA_PIC_LINE * XDATA_PIC_RECORD) Mod XDATA_PIC_RECORD)
                        End If
                    Else    '最后一行不是最后一个值
                        AllLineNum = XDATA_PIC_RECORD
                    End If
                Else    '不是最后一行
                    AllLineNum = XDATA_PIC_RECORD
                End If
                Dim intArr() As Byte = New Byte(AllLineNum - 1) {}
                Dim H As Integer
                For H = 0 To AllLineNum - 1
                    ' Byte offset = full records before this one × 33150 + chunk index × 255 +
                    ' position within the chunk.
                    intArr(H) = JBYTEArry(XDATA_PIC_LINE * XDATA_PIC_RECORD * (i - 1) + XDATA_PIC_RECORD * j + H)
                Next
                ss1.Add(New TypedValue(1004, intArr))
            Next
            Xrecords.Data = ss1
            ss1.Dispose()
            If Not XrecordDict.Contains(i.ToString) Then
                XrecordDict.SetAt(i.ToString, Xrecords)         'i 为键
                db.TransactionManager.AddNewlyCreatedDBObject(Xrecords, True)
                Xrecords.Dispose()
            End If
        Next
        ' AddLayoutXdata runs its own transaction nested in this one; its commit only becomes
        ' permanent with the outer commit on the next line.
        AddLayoutXdata(All_OBJECTS_SIGNPIC, imgHandle)
        tr.Commit()
        SetSignXData = True
        GoTo Err_Hand
Err_Process:
        SetSignXData = False
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function

    ''' <summary>
    ''' Appends one string item to the first layout's XData under AppName. When that application has
    ''' no XData yet, it first registers the application name, which XData requires, and starts a
    ''' new buffer with the name item.
    ''' </summary>
    Private Sub AddLayoutXdata(ByVal AppName As String, ByVal Value As String)
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim lays As DBDictionary = tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead, False, True)

        Dim dbe As DBDictionaryEntry
        Dim lay As Layout
        For Each dbe In lays
            lay = tr.GetObject(dbe.Value, OpenMode.ForWrite)
            Exit For
        Next

        Dim KWCData As ResultBuffer = lay.GetXDataForApplication(AppName)

        If KWCData Is Nothing Then
            Dim rat As RegAppTable = tr.GetObject(db.RegAppTableId, OpenMode.ForWrite)

            If (Not rat.Has(AppName)) Then
                Dim kwcartr As RegAppTableRecord = New RegAppTableRecord()
                kwcartr.Name = AppName
                rat.Add(kwcartr)
                tr.AddNewlyCreatedDBObject(kwcartr, True)
                kwcartr.Dispose()
            End If
            KWCData = New ResultBuffer()
            KWCData.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), AppName))
        End If
        KWCData.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), Value))
        lay.XData = KWCData
        KWCData.Dispose()
        tr.Commit()
Err_Process:
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the whole XData list for AppName on the first layout. Nothing leaves only the name
    ''' item. Callers only reach this after GetSignListHandle found data, so the application name is
    ''' already registered.
    ''' </summary>
    Private Sub SetSignListHandle(ByVal AppName As String, ByVal HandleList() As String)
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim lays As DBDictionary = tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead, False, True)
        Dim dbe As DBDictionaryEntry
        Dim lay As Layout
        For Each dbe In lays
            lay = tr.GetObject(dbe.Value, OpenMode.ForWrite)
            Exit For
        Next

        Dim ImgXdata As ResultBuffer = New ResultBuffer()
        ImgXdata.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), AppName))
        If HandleList IsNot Nothing Then
            For i As Integer = LBound(HandleList) To UBound(HandleList)
                ImgXdata.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), HandleList(i)))
            Next
        End If
        lay.XData = ImgXdata
        ImgXdata.Dispose()
        tr.Commit()
        GoTo Err_Hand
Err_Process:
        AppErrMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & Err.Number.ToString & Err.Description
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Sub

    ''' <summary>
    ''' Collects every normal file in the temp folder matching the signature-tag prefix, then
    ''' deletes them in a second pass so the Dir enumeration is not disturbed; all errors are
    ''' ignored.
    ''' </summary>
    Private Sub DeleteAllTempFile()
        On Error Resume Next
        Dim Temp0 As String = "Sigpyccad*.*"
        Dim myAryCount As Integer
        Dim fileName As String = Dir(Path.GetTempPath & Temp0, FileAttribute.Normal)
        myAryCount = 0
        Dim aryFiles
        If fileName <> "" Then
            ReDim aryFiles(myAryCount)
            aryFiles(myAryCount) = Path.GetTempPath & fileName
            myAryCount = 1
            fileName = Dir()
            Do While fileName <> ""
                ReDim Preserve aryFiles(myAryCount)
                aryFiles(myAryCount) = Path.GetTempPath & fileName
                myAryCount = myAryCount + 1
                fileName = Dir()            '获取下一个文件名称。
            Loop
        End If

        If IsArray(aryFiles) Then
            For myAryCount = 0 To UBound(aryFiles)
                If File.Exists(aryFiles(myAryCount)) Then
                    File.Delete(aryFiles(myAryCount))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the id of the named-object dictionary entry dictName. A missing key makes GetAt
    ''' throw, which is caught to create and add an empty sub-dictionary instead.
    ''' </summary>
    Private Function CreateBaseDictionaryEntry(ByVal dictName As String) As ObjectId
        Dim dictId As ObjectId
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Try
            Dim subDict As DBDictionary
            Dim nod As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, False)
            Try
                subDict = tr.GetObject(nod.GetAt(dictName), OpenMode.ForRead)
                dictId = subDict.ObjectId
            Catch ex As System.Exception
                subDict = New DBDictionary
                nod.UpgradeOpen()
                nod.SetAt(dictName, subDict)
                db.TransactionManager.AddNewlyCreatedDBObject(subDict, True)
                dictId = subDict.ObjectId
                subDict.Dispose()
            End Try
            tr.Commit()
        Finally
            tr.Dispose()
        End Try
        Return dictId
    End Function

    ''' <summary>
    ''' Searches model space for the first block reference whose name passes BlockNameIsRight and
    ''' has a REVISION attribute, and returns its text through TransVer. An empty attribute gives
    ''' "0"; no match or an error gives "".
    ''' </summary>
    Private Function GetDWGRevision() As String
        On Error GoTo Err_Process
        Dim acBlkTbl As BlockTable
        Dim blkRef As BlockReference
        Dim acBlkTblRec As BlockTableRecord
        Dim entId As ObjectId
        Dim FoundRevision As Boolean
        Dim Revision As String = ""
        Dim msId As ObjectId
        Dim tr As Transaction = Nothing
        tr = db.TransactionManager.StartTransaction()
        acBlkTbl = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        msId = acBlkTbl(BlockTableRecord.ModelSpace)
        acBlkTblRec = tr.GetObject(msId, OpenMode.ForRead)
        For Each entId In acBlkTblRec
            Dim ent As Entity = tr.GetObject(entId, OpenMode.ForRead)
            If ent IsNot Nothing AndAlso ent.GetRXClass.Name = "AcDbBlockReference" Then
                blkRef = ent
                If blkRef IsNot Nothing AndAlso BlockNameIsRight(blkRef.Name) Then
                    For Each attId As ObjectId In blkRef.AttributeCollection
                        Dim attRef As AttributeReference = tr.GetObject(attId, OpenMode.ForRead)
                        If attRef IsNot Nothing AndAlso UCase(attRef.Tag) = "REVISION" Then
                            If Len(Trim(UCase(attRef.TextString))) > 0 Then
                                Revision = TransVer(Trim(UCase(attRef.TextString)))
                            Else
                                Revision = "0"
                            End If
                            FoundRevision = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If FoundRevision Then Exit For
        Next
        GoTo Err_Hand
Err_Process:
        Revision = ""
Err_Hand:
        If blkRef IsNot Nothing Then blkRef.Dispose()
        If acBlkTblRec IsNot Nothing Then acBlkTblRec.Dispose()
        If acBlkTbl IsNot Nothing Then acBlkTbl.Dispose()
        If tr IsNot Nothing Then tr.Dispose()
        Return Revision
    End Function

    ''' <summary>
    ''' Accepts names whose first three characters, ignoring case, are A0 to A4 followed by S or E.
    ''' </summary>
    Private Function BlockNameIsRight(ByVal DWGBlockName As String) As Boolean
        On Error GoTo Err_Process
        If UCase(Left(DWGBlockName, 3)) = "A0S" Or UCase(Left(DWGBlockName, 3)) = "A1S" Or UCase(Left(DWGBlockName, 3)) = "A2S" Or UCase(Left(DWGBlockName, 3)) = "A3S" Or UCase(Left(DWGBlockName, 3)) = "A4S" Or UCase(Left(DWGBlockName, 3)) = "A0E" Or UCase(Left(DWGBlockName, 3)) = "A1E" Or UCase(Left(DWGBlockName, 3)) = "A2E" Or UCase(Left(DWGBlockName, 3)) = "A3E" Or UCase(Left(DWGBlockName, 3)) = "A4E" Then
            Return True
        End If
        Return False
Err_Process:
        Return False
    End Function

    ''' <summary>
    ''' Turns a numeric revision into a letter by adding 64 to its value: "1" becomes "A", "9"
    ''' becomes "I", "10" becomes "J" and "26" becomes "Z". Single "0", non-numeric text and longer
    ''' strings are returned as they are, and an empty string becomes "0".
    ''' </summary>
    Private Function TransVer(ByVal Ver As String) As String
        Select Case Len(Ver)
            Case 0
                TransVer = "0"
            Case 1
                If Ver >= "1" And Ver <= "9" Then
                    TransVer = Chr(CInt(Ver) + 64)
                Else
                    TransVer = Ver
                End If
            Case 2
                If Left(Ver, 1) >= "0" And Left(Ver, 1) <= "9" And Right(Ver, 1) >= "0" And Right(Ver, 1) <= "9" Then
                    TransVer = Chr(CInt(Ver) + 64)
                Else
                    TransVer = Ver
                End If
            Case Else
                TransVer = Ver
        End Select
    End Function

    ''' <summary>
    ''' Copies only the ENTITIES section of a DXF into DesDxfFile by reading group-code/value pairs
    ''' and handing each recognised entity to its type's writer. This routine writes nothing itself,
    ''' so unknown entity types and all other sections are left out. When a writer returns an array,
    ''' that array is the next pair already read, so no pair is skipped.
    ''' </summary>
    Private Sub CopyDxfFile(ByVal SouDxfFile As String, ByVal DesDxfFile As String)
        Dim DxfCodes() As String
        Dim sw As StreamWriter
        Dim sr As New StreamReader(SouDxfFile, Encoding.Default)
        sw = New StreamWriter(DesDxfFile, False, Encoding.Default)
        ReDim DxfCodes(1)
        On Error GoTo Err_Process
        DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
        DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
        Do While Not DxfCodes(1) = "EOF" And Not sr.EndOfStream
            If Trim(DxfCodes(0)) = "2" And DxfCodes(1) = "ENTITIES" Then
                DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
                DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
                Do While Not DxfCodes(1) = "ENDSEC" And Not sr.EndOfStream
                    ' A non-numeric group code makes CInt raise an error, which jumps to the close
                    ' block and leaves the output as far as it got.
                    If CInt(DxfCodes(0)) = 0 Then
                        Dim ReturnCodes As Object
                        Select Case DxfCodes(1)
                            Case "3DFACE"
                                ReturnCodes = ReadDXF_3DFACE.Write3DFACE(sr, sw)
                            Case "ARC"
                                ReturnCodes = ReadDXF_ARC.WriteARC(sr, sw)
                            Case "ATTDEF"
                                ReturnCodes = ReadDXF_ATTDEF.WriteATTDEF(sr, sw)
                            Case "ATTRIB"
                                ReturnCodes = ReadDXF_ATTRIB.WriteATTRIB(sr, sw)
                            Case "CIRCLE"
                                ReturnCodes = ReadDXF_CIRCLE.WriteCIRCLE(sr, sw)
                            Case "DIMENSION"
                                ReturnCodes = ReadDXF_DIMENSION.WriteDIMENSION(sr, sw)
                            Case "ELLIPSE"
                                ReturnCodes = ReadDXF_ELLIPSE.WriteELLIPSE(sr, sw)
                            Case "HATCH"
                                ReturnCodes = ReadDXF_HATCH.WriteHATCH(sr, sw)
                            Case "IMAGE"
                                ReturnCodes = ReadDXF_IMAGE.WriteIMAGE(sr, sw)
                            Case "INSERT"
                                ReturnCodes = ReadDXF_INSERT.WriteINSERT(sr, sw)
                            Case "LEADER"
                                ReturnCodes = ReadDXF_LEADER.WriteLEADER(sr, sw)
                            Case "LINE"
                                ReturnCodes = ReadDXF_LINE.WriteLINE(sr, sw)
                            Case "LWPOLYLINE"
                                ReturnCodes = ReadDXF_LWPOLYLINE.WriteLWPOLYLINE(sr, sw)
                            Case "MLINE"
                                ReturnCodes = ReadDXF_MLINE.WriteMLINE(sr, sw)
                            Case "MTEXT"
                                ReturnCodes = ReadDXF_MTEXT.WriteMTEXT(sr, sw)
                            Case "POINT"
                                ReturnCodes = ReadDXF_POINT.WritePOINT(sr, sw)
                            Case "POLYLINE"
                                ReturnCodes = ReadDXF_POLYLINE.WritePOLYLINE(sr, sw)
                            Case "RAY"
                                ReturnCodes = ReadDXF_RAY.WriteRAY(sr, sw)
                            Case "SHAPE"
                                ReturnCodes = ReadDXF_SHAPE.WriteSHAPE(sr, sw)
                            Case "SOLID"
                                ReturnCodes = ReadDXF_SOLID.WriteSOLID(sr, sw)
                            Case "SPLINE"
                                ReturnCodes = ReadDXF_SPLINE.WriteSPLINE(sr, sw)
                            Case "TEXT"
                                ReturnCodes = ReadDXF_TEXT.WriteTEXT(sr, sw)
                            Case "TOLERANCE"
                                ReturnCodes = ReadDXF_TOLERANCE.WriteTOLERANCE(sr, sw)
                            Case "TRACE"
                                ReturnCodes = ReadDXF_TRACE.WriteTRACE(sr, sw)
                            Case "VERTEX"
                                ReturnCodes = ReadDXF_VERTEX.WriteVERTEX(sr, sw)
                            Case "XLINE"
                                ReturnCodes = ReadDXF_XLINE.WriteXLINE(sr, sw)
                            Case "OLE2FRAME"
                                ReturnCodes = ReadDXF_OLE2FRAME.WriteOLE2FRAME(sr, sw)
                            Case "REGION", "3DSOLID", "BODY", "OLEFRAME", "SEQEND", "VIEWPORT"
                                ReturnCodes = ReadDXF_Public.WritePublic(sr, sw)
                            Case Else
                                ReturnCodes = ""
                        End Select
                        If IsArray(ReturnCodes) Then
                            DxfCodes(0) = ReturnCodes(0)
                            DxfCodes(1) = ReturnCodes(1)
                        Else
                            DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
                            DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
                        End If
                    Else
                        DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
                        DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
                    End If
                Loop
                DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
                DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
                Exit Do
            End If
            DxfCodes(0) = ReadDXF_Public.ReadDXFCodes(sr, 0)
            DxfCodes(1) = ReadDXF_Public.ReadDXFCodes(sr, 1)
        Loop
Err_Process:
        On Error Resume Next
        sr.Close()
        sr.Dispose()
        sw.Close()
        sw.Dispose()
    End Sub

    ''' <summary>
    ''' Host services for the standalone runtime: it resolves support files only from a Fonts folder
    ''' next to the executing assembly and supplies a fallback font name.
    ''' </summary>
    Public Class DwgVbHost
        Inherits HostApplicationServices

        Public Overrides Function FindFile(ByVal fileName As String, _
                                           ByVal database As Database, _
                                           ByVal hint As FindFileHint) As String
            ' A name without an extension gets one chosen by the hint, for example ".shx" for
            ' compiled shapes; font-file and embedded-image hints add nothing. Files outside the
            ' Fonts folder are reported as not found by returning Nothing.
            If (Not fileName.Contains(".")) Then
                Dim ext As String
                Select Case (hint)
                    Case FindFileHint.CompiledShapeFile
                        ext = ".shx"
                    Case FindFileHint.TrueTypeFontFile
                        ext = ".ttf"
                    Case FindFileHint.PatternFile
                        ext = ".pat"
                    Case FindFileHint.ArxApplication
                        ext = ".dbx"
                    Case FindFileHint.FontMapFile
                        ext = ".fmp"
                    Case FindFileHint.XRefDrawing
                        ext = ".dwg"
                    Case FindFileHint.FontFile
                    Case FindFileHint.EmbeddedImageFile
                    Case Else
                        ext = ""
                End Select
                fileName &= ext
            End If

            Dim str1 As String, str2 As String
            str1 = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)  '注意.net2.0这里还可以使用  Application.StartupPath
            If System.IO.File.Exists(str1 & "\Fonts\" & fileName) Then
                str2 = str1 & "\Fonts\" & fileName
            Else
                str2 = Nothing
            End If
            Return str2
        End Function

        Public Overrides ReadOnly Property AlternateFontName() As String
            Get
                Return "txt"
            End Get
        End Property

        Public Overrides ReadOnly Property RegistryProductRootKey() As String
            Get
                Return "Software\RealDWG_BRAVETIX\V1.0"
            End Get
        End Property
    End Class

#Region "    从二进制代码获取图片    "
    ''' <summary>
    ''' Rebuilds a binary file from the two hex constants by turning each pair of hex digits into
    ''' one byte through PubFunc's converters, then writes all bytes at once. It returns True only
    ''' when at least one byte was produced.
    ''' </summary>
    Private Function GetBinUnValidPicFileFromHexStr(ByVal BinFileName As String) As Boolean
        On Error GoTo Err_Process
        Dim bit() As Byte
        Dim ReadLen As Long
        ReadLen = 0
        Dim TempUnValidPicStr As String = UnValidPicStr1 & UnValidPicStr2
        Dim sg As String
        While Len(TempUnValidPicStr) > 0
            ReDim Preserve bit(ReadLen)
            sg = Microsoft.VisualBasic.Left(TempUnValidPicStr, 2)
            TempUnValidPicStr = Microsoft.VisualBasic.Right(TempUnValidPicStr, Len(TempUnValidPicStr) - 2)
            bit(ReadLen) = CByte(PubFunc.B_To_D(PubFunc.H_To_B(sg)))
            ReadLen = ReadLen + 1
        End While
        If ReadLen > 0 Then
            My.Computer.FileSystem.WriteAllBytes(BinFileName, bit, False)
            Return True
        End If
        Exit Function
Err_Process:
        Return False
    End Function
#End Region

#Region "    获取指定句柄的对象文字内容   "
    ''' <summary>
    ''' Returns the contents of the MText with the given hex handle; a missing object, a non-MText
    ''' object or a bad handle gives "".
    ''' </summary>
    Public Function GetMText(ByVal acadHandle As String) As String
        On Error GoTo Err_Process
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim MTextHandle As New Handle(Convert.ToInt64(acadHandle, 16))
        Dim MTextObjId As ObjectId = db.GetObjectId(False, MTextHandle, 0)
        Dim mtextObj As MText = tr.GetObject(MTextObjId, OpenMode.ForRead, False, True)
        If Not mtextObj Is Nothing Then
            GetMText = mtextObj.Contents
        Else
            GetMText = ""
        End If
        GoTo Err_Hand
Err_Process:
        GetMText = ""
Err_Hand:
        If tr IsNot Nothing Then tr.Dispose()
    End Function
#End Region


End Module
