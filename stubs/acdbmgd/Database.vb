' Stand-in for the CAD system's drawing database (namespace Autodesk.AutoCAD.DatabaseServices):
' an in-memory drawing that reads and writes ASCII DXF, whatever the file's extension. No CAD
' system is rebuilt: there is no renderer (ThumbnailBitmap is Nothing) and no DWG format.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>The drawing's version, numbered as in $ACADVER (AC1800 is written AC1018).</summary>
    Public Enum DwgVersion
        AC1014 = 1014
        AC1015 = 1015
        AC1800 = 1018
    End Enum

    Public Enum FindFileHint
        [Default] = 0
        FontFile
        CompiledShapeFile
        TrueTypeFontFile
        EmbeddedImageFile
        XRefDrawing
        PatternFile
        ArxApplication
        FontMapFile
    End Enum

    Public MustInherit Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database

        Public MustOverride Function FindFile(ByVal fileName As String, ByVal database As Database, ByVal hint As FindFileHint) As String

        Public Overridable ReadOnly Property AlternateFontName As String
            Get
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property RegistryProductRootKey As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly Header As New List(Of TypedValue)
        Private ReadOnly OtherSections As New List(Of KeyValuePair(Of String, List(Of TypedValue)))
        Private ReadOnly Tables As New List(Of SymbolTable)
        Private ReadOnly Objects As New List(Of DBObject)
        Private ReadOnly ByHandle As New Dictionary(Of Long, DBObject)
        Private NextHandle As Long = 1

        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property OriginalFileVersion As DwgVersion = DwgVersion.AC1015

        ''' <summary>
        ''' noDocument is ignored, so no database here is tied to a document; in the real API that
        ''' argument decides whether the database belongs to the current document.
        ''' </summary>
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            If buildDefaultDrawing Then AddDefaults()
        End Sub

        Public ReadOnly Property ThumbnailBitmap As System.Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' There is nothing to free; the real Dispose releases the native drawing database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

#Region "Objects"
        Friend Function FindObject(ByVal handle As Long) As DBObject
            Dim obj As DBObject = Nothing
            ByHandle.TryGetValue(handle, obj)
            Return obj
        End Function

        ''' <summary>
        ''' createIfNotFound and identifier are ignored, so an unknown handle gives a null id; the
        ''' real method, when createIfNotFound is True, makes a new id for that handle.
        ''' </summary>
        Public Function GetObjectId(ByVal createIfNotFound As Boolean, ByVal objHandle As Handle, ByVal identifier As Integer) As ObjectId
            Return New ObjectId(FindObject(objHandle.Value))
        End Function

        ''' <summary>Gives a new object the next free handle and its owner; OBJECTS-section objects join that list.</summary>
        Friend Sub AddObject(ByVal obj As DBObject, ByVal owner As DBObject)
            obj.Db = Me
            obj.HandleValue = NextHandle
            NextHandle += 1
            ByHandle(obj.HandleValue) = obj
            obj.Pairs.InsertRange(0, {New TypedValue(5, Hex(obj.HandleValue)), New TypedValue(330, If(owner Is Nothing, "0", Hex(owner.HandleValue)))})
            If Not TypeOf obj Is Entity AndAlso Not TypeOf obj Is SymbolTableRecord AndAlso Not TypeOf obj Is SymbolTable Then Objects.Add(obj)
        End Sub

        ''' <summary>An erased object leaves the dictionaries and block records.</summary>
        Friend Sub Forget(ByVal obj As DBObject)
            For Each holder In ByHandle.Values
                If TypeOf holder Is DBDictionary Then CType(holder, DBDictionary).RemoveValue(obj)
                If TypeOf holder Is BlockTableRecord Then CType(holder, BlockTableRecord).Entities.Remove(obj)
            Next
        End Sub

        Private Function Table(ByVal name As String) As SymbolTable
            Return Tables.First(Function(t) String.Equals(CStr(t.GetCode(2)), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend ReadOnly Property NamedObjects As DBDictionary
            Get
                Return CType(Objects.First(Function(o) TypeOf o Is DBDictionary), DBDictionary)
            End Get
        End Property

        Friend ReadOnly Property CurrentLayerName As String
            Get
                Dim i As Integer = Header.FindIndex(Function(p) p.TypeCode = 9 AndAlso CStr(p.Value) = "$CLAYER")
                Return If(i < 0, "0", CStr(Header(i + 1).Value))
            End Get
        End Property

        ''' <summary>
        ''' This is read-only here and follows $CLAYER; the real Clayer can also be set to change
        ''' the current layer.
        ''' </summary>
        Public ReadOnly Property Clayer As ObjectId
            Get
                Return Table("LAYER").Find(CurrentLayerName).ObjectId
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Table("BLOCK_RECORD").ObjectId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return Table("STYLE").ObjectId
            End Get
        End Property

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return Table("APPID").ObjectId
            End Get
        End Property

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return NamedObjects.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return NamedObjects.GetAt("ACAD_LAYOUT")
            End Get
        End Property
#End Region

#Region "Reading DXF"
        ''' <summary>
        ''' mode, allowCPConversion and password are ignored, and the file must be ASCII DXF read as
        ''' UTF-8. An encrypted drawing therefore cannot be opened, whereas the real method reads
        ''' DWG, uses the password and honours the share mode.
        ''' </summary>
        Public Sub ReadDwgFile(ByVal fileName As String, ByVal mode As FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            Dim lines() As String = File.ReadAllLines(fileName, Encoding.UTF8)
            Dim pairs As New List(Of TypedValue)
            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim code As Integer = CInt(lines(i).Trim())
                pairs.Add(New TypedValue(code, ParseValue(code, lines(i + 1))))
            Next
            NextHandle = 1 + pairs.Where(Function(x) x.TypeCode = 5 Or x.TypeCode = 105).Select(Function(x) Convert.ToInt64(CStr(x.Value).Trim(), 16)).DefaultIfEmpty(0).Max()
            Dim p As Integer = 0
            While p < pairs.Count AndAlso Not IsZero(pairs(p), "EOF")
                Dim section As String = CStr(pairs(p + 1).Value).Trim()
                p += 2
                Select Case section
                    Case "HEADER"
                        While Not IsZero(pairs(p), "ENDSEC") : Header.Add(pairs(p)) : p += 1 : End While
                    Case "TABLES"
                        While Not IsZero(pairs(p), "ENDSEC")
                            Dim tbl = CType(ReadObject(pairs, p), SymbolTable)
                            Tables.Add(tbl)
                            While Not IsZero(pairs(p), "ENDTAB") : tbl.Records.Add(ReadObject(pairs, p)) : End While
                            ReadObject(pairs, p)
                        End While
                    Case "BLOCKS"
                        While Not IsZero(pairs(p), "ENDSEC")
                            Dim begin = ReadObject(pairs, p)
                            Dim record = BlockRecord(CStr(begin.GetCode(2)))
                            record.BlockBegin = begin
                            record.Entities.AddRange(ReadEntities(pairs, p, "ENDBLK"))
                            record.BlockEnd = ReadObject(pairs, p)
                        End While
                    Case "ENTITIES"
                        BlockRecord(BlockTableRecord.ModelSpace).Entities.AddRange(ReadEntities(pairs, p, "ENDSEC"))
                    Case "OBJECTS"
                        While Not IsZero(pairs(p), "ENDSEC") : Objects.Add(ReadObject(pairs, p)) : End While
                    Case Else
                        Dim raw As New List(Of TypedValue)
                        While Not IsZero(pairs(p), "ENDSEC") : raw.Add(pairs(p)) : p += 1 : End While
                        OtherSections.Add(New KeyValuePair(Of String, List(Of TypedValue))(section, raw))
                End Select
                p += 1
            End While
            Dim version = Header.FindIndex(Function(x) x.TypeCode = 9 AndAlso CStr(x.Value) = "$ACADVER")
            If version >= 0 Then _OriginalFileVersion = CType(CInt(CStr(Header(version + 1).Value).Trim().Substring(2)), DwgVersion)
            AddDefaults()
        End Sub

        Private Shared Function IsZero(ByVal pair As TypedValue, ByVal name As String) As Boolean
            Return pair.TypeCode = 0 AndAlso CStr(pair.Value).Trim() = name
        End Function

        ''' <summary>Reads one object (0 and its name, then its codes up to the next 0) and registers its handle.</summary>
        Private Function ReadObject(ByVal pairs As List(Of TypedValue), ByRef p As Integer) As DBObject
            Dim name As String = CStr(pairs(p).Value).Trim()
            p += 1
            Dim own As New List(Of TypedValue)
            While p < pairs.Count AndAlso pairs(p).TypeCode <> 0 : own.Add(pairs(p)) : p += 1 : End While
            Dim obj As DBObject
            Select Case name
                Case "INSERT" : obj = New BlockReference
                Case "ATTRIB" : obj = New AttributeReference
                Case "TEXT" : obj = New DBText("TEXT")
                Case "MTEXT" : obj = New MText
                Case "IMAGE" : obj = New RasterImage
                Case "IMAGEDEF" : obj = New RasterImageDef
                Case "RASTERVARIABLES" : obj = New RasterVariables
                Case "DICTIONARY" : obj = New DBDictionary
                Case "XRECORD" : obj = New Xrecord
                Case "LAYOUT" : obj = New Layout
                Case "LAYER" : obj = New LayerTableRecord
                Case "STYLE" : obj = New TextStyleTableRecord
                Case "APPID" : obj = New RegAppTableRecord
                Case "BLOCK_RECORD" : obj = New BlockTableRecord
                Case "TABLE"
                    Select Case CStr(own.FirstOrDefault(Function(x) x.TypeCode = 2).Value).Trim()
                        Case "BLOCK_RECORD" : obj = New BlockTable
                        Case "STYLE" : obj = New TextStyleTable
                        Case "APPID" : obj = New RegAppTable
                        Case Else : obj = New SymbolTable
                    End Select
                Case Else : obj = New Entity(name)
            End Select
            obj.DxfName = name
            Dim xdata As Integer = own.FindIndex(Function(x) x.TypeCode = 1001)
            If xdata < 0 Then xdata = own.Count
            obj.Pairs = own.GetRange(0, xdata)
            obj.XDataItems = own.GetRange(xdata, own.Count - xdata)
            obj.Db = Me
            Dim handleText = obj.GetCode(If(name = "DIMSTYLE", 105, 5))
            If handleText IsNot Nothing Then
                obj.HandleValue = Convert.ToInt64(CStr(handleText), 16)
                ByHandle(obj.HandleValue) = obj
            End If
            Return obj
        End Function

        ''' <summary>Entities up to the end marker; the ATTRIBs, VERTEXes and SEQEND after an INSERT or POLYLINE stay with it.</summary>
        Private Function ReadEntities(ByVal pairs As List(Of TypedValue), ByRef p As Integer, ByVal endName As String) As List(Of DBObject)
            Dim entities As New List(Of DBObject)
            While Not IsZero(pairs(p), endName)
                Dim ent = ReadObject(pairs, p)
                Dim parent = entities.LastOrDefault()
                If (ent.DxfName = "ATTRIB" Or ent.DxfName = "VERTEX" Or ent.DxfName = "SEQEND") AndAlso parent IsNot Nothing AndAlso
                   (parent.DxfName = "INSERT" Or parent.DxfName = "POLYLINE") AndAlso Not parent.Children.Any(Function(c) c.DxfName = "SEQEND") Then
                    parent.Children.Add(ent)
                Else
                    entities.Add(ent)
                End If
            End While
            Return entities
        End Function

        Private Shared Function ParseValue(ByVal code As Integer, ByVal text As String) As Object
            Dim t As String = text.Trim()
            Dim d As Double, i As Integer
            Select Case code
                Case 10 To 59, 110 To 149, 210 To 239, 460 To 469, 1010 To 1059
                    If Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                Case 60 To 79, 170 To 179, 270 To 289, 370 To 389, 400 To 409, 1070
                    If Integer.TryParse(t, i) Then Return CShort(i)
                Case 90 To 99, 420 To 429, 440 To 459, 1071
                    If Integer.TryParse(t, i) Then Return i
                Case 310 To 319, 1004
                    Return Enumerable.Range(0, t.Length \ 2).Select(Function(k) Convert.ToByte(t.Substring(2 * k, 2), 16)).ToArray()
            End Select
            Return text
        End Function

        ''' <summary>The record of that name in the BLOCK_RECORD table, made when the file lacks it.</summary>
        Private Function BlockRecord(ByVal name As String) As BlockTableRecord
            If Not Tables.Any(Function(t) TypeOf t Is BlockTable) Then AddTable(New BlockTable, "BLOCK_RECORD")
            Dim record = CType(Table("BLOCK_RECORD").Find(name), BlockTableRecord)
            If record Is Nothing Then
                record = New BlockTableRecord With {.Name = name}
                Table("BLOCK_RECORD").Add(record)
            End If
            Return record
        End Function

        Private Sub AddTable(ByVal tbl As SymbolTable, ByVal name As String)
            tbl.Pairs.AddRange({New TypedValue(2, name), New TypedValue(100, "AcDbSymbolTable"), New TypedValue(70, CShort(0))})
            AddObject(tbl, Nothing)
            Tables.Add(tbl)
        End Sub

        ''' <summary>What every drawing has: layer 0, text style Standard, regapp ACAD, model and paper space, a Model layout.</summary>
        Private Sub AddDefaults()
            If Not Tables.Any(Function(t) CStr(t.GetCode(2)) = "LAYER") Then AddTable(New SymbolTable, "LAYER")
            If Not Tables.Any(Function(t) TypeOf t Is TextStyleTable) Then AddTable(New TextStyleTable, "STYLE")
            If Not Tables.Any(Function(t) TypeOf t Is RegAppTable) Then AddTable(New RegAppTable, "APPID")
            If Not Table("LAYER").Has("0") Then Table("LAYER").Add(New LayerTableRecord)
            If Not Table("STYLE").Has("Standard") Then Table("STYLE").Add(New TextStyleTableRecord With {.Name = "Standard"})
            If Not Table("APPID").Has("ACAD") Then Table("APPID").Add(New RegAppTableRecord With {.Name = "ACAD"})
            BlockRecord(BlockTableRecord.ModelSpace)
            BlockRecord("*Paper_Space")
            For Each record In Table("BLOCK_RECORD").Records.OfType(Of BlockTableRecord)()
                If record.BlockBegin Is Nothing Then
                    record.BlockBegin = New Entity("BLOCK", 100, "AcDbEntity", 8, "0", 100, "AcDbBlockBegin", 2, record.Name, 70, CShort(0), 10, 0.0, 20, 0.0, 30, 0.0, 3, record.Name, 1, "")
                    record.BlockEnd = New Entity("ENDBLK", 100, "AcDbEntity", 8, "0", 100, "AcDbBlockEnd")
                    AddObject(record.BlockBegin, record) : AddObject(record.BlockEnd, record)
                End If
            Next
            If Not Objects.Any(Function(o) TypeOf o Is DBDictionary) Then AddObject(New DBDictionary, Nothing)
            If Not NamedObjects.Contains("ACAD_LAYOUT") Then
                Dim layouts As New DBDictionary
                NamedObjects.SetAt("ACAD_LAYOUT", layouts)
                layouts.SetAt("Model", New Layout)
            End If
        End Sub
#End Region

#Region "Writing DXF"
        ''' <summary>
        ''' version only sets $ACADVER, and the codes are written as they were read, not converted;
        ''' the real SaveAs writes the drawing in that version's format.
        ''' </summary>
        Public Sub SaveAs(ByVal fileName As String, ByVal version As DwgVersion)
            Using w As New StreamWriter(fileName, False, New UTF8Encoding(False))
                SetHeader("$ACADVER", 1, "AC" & CInt(version))
                SetHeader("$HANDSEED", 5, Hex(NextHandle))
                SetHeader("$CLAYER", 8, CurrentLayerName)
                WriteSection(w, "HEADER", Sub() Header.ForEach(Sub(p) WritePair(w, p)))
                For Each raw In OtherSections.Where(Function(s) s.Key = "CLASSES")
                    WriteSection(w, raw.Key, Sub() raw.Value.ForEach(Sub(p) WritePair(w, p)))
                Next
                WriteSection(w, "TABLES", Sub()
                                              For Each tbl In Tables
                                                  WriteObject(w, tbl)
                                                  tbl.Records.ForEach(Sub(r) WriteObject(w, r))
                                                  WritePair(w, New TypedValue(0, "ENDTAB"))
                                              Next
                                          End Sub)
                WriteSection(w, "BLOCKS", Sub()
                                              For Each record In Table("BLOCK_RECORD").Records.OfType(Of BlockTableRecord).Where(Function(r) Not r.IsErased)
                                                  WriteObject(w, record.BlockBegin)
                                                  If record.Name <> BlockTableRecord.ModelSpace Then record.Entities.ForEach(Sub(e) WriteObject(w, e))
                                                  WriteObject(w, record.BlockEnd)
                                              Next
                                          End Sub)
                WriteSection(w, "ENTITIES", Sub() CType(Table("BLOCK_RECORD").Find(BlockTableRecord.ModelSpace), BlockTableRecord).Entities.ForEach(Sub(e) WriteObject(w, e)))
                WriteSection(w, "OBJECTS", Sub() Objects.ForEach(Sub(o) WriteObject(w, o)))
                For Each raw In OtherSections.Where(Function(s) s.Key <> "CLASSES")
                    WriteSection(w, raw.Key, Sub() raw.Value.ForEach(Sub(p) WritePair(w, p)))
                Next
                WritePair(w, New TypedValue(0, "EOF"))
            End Using
        End Sub

        ''' <summary>
        ''' precision is ignored, so reals keep full round-trip digits, while the real DxfOut writes
        ''' them with that many decimal places.
        ''' </summary>
        Public Sub DxfOut(ByVal fileName As String, ByVal precision As Integer, ByVal version As DwgVersion)
            SaveAs(fileName, version)
        End Sub

        Private Sub SetHeader(ByVal name As String, ByVal code As Integer, ByVal value As String)
            Dim i As Integer = Header.FindIndex(Function(p) p.TypeCode = 9 AndAlso CStr(p.Value) = name)
            If i < 0 Then
                Header.InsertRange(If(name = "$ACADVER", 0, Header.Count), {New TypedValue(9, name), New TypedValue(code, value)})
            Else
                Header(i + 1) = New TypedValue(code, value)
            End If
        End Sub

        Private Shared Sub WriteSection(ByVal w As StreamWriter, ByVal name As String, ByVal body As Action)
            WritePair(w, New TypedValue(0, "SECTION"))
            WritePair(w, New TypedValue(2, name))
            body()
            WritePair(w, New TypedValue(0, "ENDSEC"))
        End Sub

        Private Shared Sub WriteObject(ByVal w As StreamWriter, ByVal obj As DBObject)
            If obj.IsErased Then Return
            WritePair(w, New TypedValue(0, obj.DxfName))
            obj.Pairs.ForEach(Sub(p) WritePair(w, p))
            obj.XDataItems.ForEach(Sub(p) WritePair(w, p))
            obj.Children.ForEach(Sub(c) WriteObject(w, c))
        End Sub

        ''' <summary>Reals in round-trip form, binary chunks as hex.</summary>
        Private Shared Sub WritePair(ByVal w As StreamWriter, ByVal pair As TypedValue)
            w.WriteLine(pair.TypeCode.ToString().PadLeft(3))
            If TypeOf pair.Value Is Double Then
                w.WriteLine(CDbl(pair.Value).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf pair.Value Is Byte() Then
                w.WriteLine(BitConverter.ToString(CType(pair.Value, Byte())).Replace("-", ""))
            Else
                w.WriteLine(Convert.ToString(pair.Value, CultureInfo.InvariantCulture))
            End If
        End Sub
#End Region

    End Class

End Namespace
