' Stand-in for the CAD system's drawing objects (namespace Autodesk.AutoCAD.DatabaseServices).
' Every object keeps its DXF group codes as read (or as made here) and is written back with them;
' the typed members that CADAutoSign uses read and write those codes. No CAD system is rebuilt.
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
    End Enum

    Public Enum FrameSetting
        ImageFrameOff = 0
        ImageFrameAbove = 1
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
    End Enum

    Public Enum TextVerticalMode
        TextVerticalMid = 2
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(ByVal value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue), IDisposable
        Friend ReadOnly Items As New List(Of TypedValue)

        Public Sub Add(ByVal value As TypedValue)
            Items.Add(value)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

        ''' <summary>
        ''' Nothing is released here because the items are a managed list; the real ResultBuffer
        ''' frees its unmanaged buffer on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' The mode and forceOpenOnLockedLayer arguments are ignored, and no transaction is needed.
        ''' Every object therefore comes back writable, even on a locked layer. The real GetObject
        ''' needs an open transaction and fails with eOnLockedLayer when an entity on a locked layer
        ''' is opened for write without forceOpenOnLockedLayer. Failures here are
        ''' InvalidOperationException with the error name as the message, not
        ''' Autodesk.AutoCAD.Runtime.Exception.
        ''' </summary>
        Public Function GetObject(ByVal mode As OpenMode, Optional ByVal openErased As Boolean = False, Optional ByVal forceOpenOnLockedLayer As Boolean = False) As DBObject
            If Target Is Nothing Then Throw New InvalidOperationException("eNullObjectId")
            If Target.IsErased And Not openErased Then Throw New InvalidOperationException("eWasErased")
            Return Target
        End Function

        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator

        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend DxfName As String
        Friend HandleValue As Long
        Friend IsErasedFlag As Boolean
        ''' <summary>The object's own group codes (handle and owner among them), in file order.</summary>
        Friend Pairs As New List(Of TypedValue)
        ''' <summary>Extended data: from the first 1001 code on.</summary>
        Friend XDataItems As New List(Of TypedValue)
        ''' <summary>ATTRIBs or VERTEXes and the SEQEND that follow an INSERT or POLYLINE.</summary>
        Friend Children As New List(Of DBObject)

        Private Shared ReadOnly ClassNames As New Dictionary(Of String, String) From {
            {"INSERT", "AcDbBlockReference"}, {"IMAGE", "AcDbRasterImage"}, {"TEXT", "AcDbText"},
            {"MTEXT", "AcDbMText"}, {"ATTRIB", "AcDbAttribute"}, {"DICTIONARY", "AcDbDictionary"},
            {"XRECORD", "AcDbXrecord"}, {"LAYOUT", "AcDbLayout"}, {"IMAGEDEF", "AcDbRasterImageDef"},
            {"RASTERVARIABLES", "AcDbRasterVariables"}}

        Friend Sub New(ByVal dxfName As String, ParamArray codes() As Object)
            Me.DxfName = dxfName
            For i As Integer = 0 To codes.Length - 1 Step 2
                Pairs.Add(New TypedValue(CInt(codes(i)), codes(i + 1)))
            Next
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return IsErasedFlag
            End Get
        End Property

        Public Function GetRXClass() As RXClass
            If ClassNames.ContainsKey(DxfName) Then Return New RXClass(ClassNames(DxfName))
            Dim marker = Pairs.LastOrDefault(Function(p) p.TypeCode = 100)
            Return New RXClass(If(marker.Value Is Nothing, "AcDb" & DxfName, CStr(marker.Value)))
        End Function

        ''' <summary>
        ''' This does nothing because objects here are never read-only, so there is no open mode to
        ''' raise; the real method switches an object opened for read to write.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>
        ''' The object is also dropped from every dictionary and block record, so it cannot come
        ''' back; the real API keeps an erased object in its owner and can unerase it with
        ''' Erase(False).
        ''' </summary>
        Public Sub [Erase]()
            IsErasedFlag = True
            If Db IsNot Nothing Then Db.Forget(Me)
        End Sub

        ''' <summary>
        ''' This does nothing; the real Dispose closes an object opened without a transaction and
        ''' deletes one that never joined a database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Property XData As ResultBuffer
            Get
                If XDataItems.Count = 0 Then Return Nothing
                Dim rb As New ResultBuffer
                rb.Items.AddRange(XDataItems)
                Return rb
            End Get
            Set(ByVal value As ResultBuffer)
                Dim groups = SplitXData(value.Items)
                Dim current = SplitXData(XDataItems)
                For Each app In groups.Keys
                    If groups(app).Count = 1 Then current.Remove(app) Else current(app) = groups(app)
                Next
                XDataItems = current.Values.SelectMany(Function(g) g).ToList()
            End Set
        End Property

        Public Function GetXDataForApplication(ByVal appName As String) As ResultBuffer
            Dim groups = SplitXData(XDataItems)
            If Not groups.ContainsKey(appName) Then Return Nothing
            Dim rb As New ResultBuffer
            rb.Items.AddRange(groups(appName))
            Return rb
        End Function

        ''' <summary>The application groups of extended data, each starting with its 1001 code, in order.</summary>
        Private Shared Function SplitXData(ByVal items As List(Of TypedValue)) As Dictionary(Of String, List(Of TypedValue))
            Dim groups As New Dictionary(Of String, List(Of TypedValue))(StringComparer.OrdinalIgnoreCase)
            Dim group As List(Of TypedValue) = Nothing
            For Each tv In items
                If tv.TypeCode = 1001 Then
                    group = New List(Of TypedValue)
                    groups(CStr(tv.Value)) = group
                End If
                If group IsNot Nothing Then group.Add(tv)
            Next
            Return groups
        End Function

        Friend Function GetCode(ByVal code As Integer, Optional ByVal def As Object = Nothing) As Object
            For Each p In Pairs
                If p.TypeCode = code Then Return p.Value
            Next
            Return def
        End Function

        Friend Sub SetCode(ByVal code As Integer, ByVal value As Object)
            Dim i As Integer = Pairs.FindIndex(Function(p) p.TypeCode = code)
            If i >= 0 Then Pairs(i) = New TypedValue(code, value) Else Pairs.Add(New TypedValue(code, value))
        End Sub

        Friend Function GetPoint(ByVal code As Integer) As Point3d
            Return New Point3d(CDbl(GetCode(code, 0.0)), CDbl(GetCode(code + 10, 0.0)), CDbl(GetCode(code + 20, 0.0)))
        End Function

        Friend Sub SetPoint(ByVal code As Integer, ByVal x As Double, ByVal y As Double, ByVal z As Double)
            SetCode(code, x) : SetCode(code + 10, y) : SetCode(code + 20, z)
        End Sub

        Friend Function GetFlag(ByVal code As Integer, ByVal bit As Integer) As Boolean
            Return (CInt(GetCode(code, 0)) And bit) <> 0
        End Function

        Friend Sub SetFlag(ByVal code As Integer, ByVal bit As Integer, ByVal value As Boolean)
            Dim flags As Integer = CInt(GetCode(code, 0)) And Not bit
            SetCode(code, CShort(If(value, flags Or bit, flags)))
        End Sub

        ''' <summary>The object that a handle code (340, 350, 360 ...) of this object points to.</summary>
        Friend Function Resolve(ByVal handleText As Object) As DBObject
            If handleText Is Nothing OrElse Db Is Nothing Then Return Nothing
            Return Db.FindObject(Convert.ToInt64(CStr(handleText), 16))
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class

    Public Class Entity
        Inherits DBObject

        Friend Sub New(ByVal dxfName As String, ParamArray codes() As Object)
            MyBase.New(dxfName, codes)
        End Sub

        Public Property Visible As Boolean
            Get
                Return CInt(GetCode(60, 0)) = 0
            End Get
            Set(ByVal value As Boolean)
                SetCode(60, CShort(If(value, 0, 1)))
            End Set
        End Property
    End Class

    Public Class BlockReference
        Inherits Entity

        Friend Sub New()
            MyBase.New("INSERT")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(GetCode(2, ""))
            End Get
        End Property

        Public ReadOnly Property Position As Point3d
            Get
                Return GetPoint(10)
            End Get
        End Property

        Public ReadOnly Property ScaleFactors As Scale3d
            Get
                Return New Scale3d(CDbl(GetCode(41, 1.0)), CDbl(GetCode(42, 1.0)), CDbl(GetCode(43, 1.0)))
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As IEnumerable(Of ObjectId)
            Get
                Return Children.Where(Function(c) c.DxfName = "ATTRIB" And Not c.IsErased).Select(Function(c) c.ObjectId).ToList()
            End Get
        End Property

        ''' <summary>The stand-in has no geometry engine to break a block into its parts.</summary>
        Public Sub Explode(ByVal entitySet As DBObjectCollection)
            ' Callers get this exception instead of the parts that the real Explode adds to
            ' entitySet.
            Throw New NotSupportedException("Explode is not available in the drawing stand-in")
        End Sub
    End Class

    Public Class DBText
        Inherits Entity

        Public Sub New()
            Me.New("TEXT")
            Pairs.AddRange({New TypedValue(100, "AcDbEntity"), New TypedValue(8, "0"), New TypedValue(100, "AcDbText"),
                            New TypedValue(10, 0.0), New TypedValue(20, 0.0), New TypedValue(30, 0.0), New TypedValue(40, 1.0),
                            New TypedValue(1, ""), New TypedValue(41, 1.0), New TypedValue(7, "Standard"), New TypedValue(72, CShort(0)),
                            New TypedValue(11, 0.0), New TypedValue(21, 0.0), New TypedValue(31, 0.0), New TypedValue(100, "AcDbText"),
                            New TypedValue(73, CShort(0))})
        End Sub

        Friend Sub New(ByVal dxfName As String)
            MyBase.New(dxfName)
        End Sub

        Public Property TextString As String
            Get
                Return CStr(GetCode(1, ""))
            End Get
            Set(ByVal value As String)
                SetCode(1, value)
            End Set
        End Property

        ''' <summary>
        ''' Position, AlignmentPoint, Height, WidthFactor, HorizontalMode, VerticalMode and
        ''' TextStyleId can only be set here; in the real DBText they can also be read.
        ''' </summary>
        Public WriteOnly Property Position As Point3d
            Set(ByVal value As Point3d)
                SetPoint(10, value.X, value.Y, value.Z)
            End Set
        End Property

        Public WriteOnly Property AlignmentPoint As Point3d
            Set(ByVal value As Point3d)
                SetPoint(11, value.X, value.Y, value.Z)
            End Set
        End Property

        Public WriteOnly Property Height As Double
            Set(ByVal value As Double)
                SetCode(40, value)
            End Set
        End Property

        Public WriteOnly Property WidthFactor As Double
            Set(ByVal value As Double)
                SetCode(41, value)
            End Set
        End Property

        Public WriteOnly Property HorizontalMode As TextHorizontalMode
            Set(ByVal value As TextHorizontalMode)
                SetCode(72, CShort(value))
            End Set
        End Property

        Public WriteOnly Property VerticalMode As TextVerticalMode
            Set(ByVal value As TextVerticalMode)
                SetCode(73, CShort(value))
            End Set
        End Property

        Public WriteOnly Property TextStyleId As ObjectId
            Set(ByVal value As ObjectId)
                SetCode(7, CType(value.Target, SymbolTableRecord).Name)
            End Set
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText

        Friend Sub New()
            MyBase.New("ATTRIB")
        End Sub

        Public ReadOnly Property Tag As String
            Get
                Return CStr(GetCode(2, ""))
            End Get
        End Property
    End Class

    Public Class MText
        Inherits Entity

        Friend Sub New()
            MyBase.New("MTEXT")
        End Sub

        ''' <summary>Code 1 holds the text's end; codes 3 before it hold the chunks of a long text.</summary>
        Public ReadOnly Property Contents As String
            Get
                Return String.Concat(Pairs.Where(Function(p) p.TypeCode = 3 Or p.TypeCode = 1).Select(Function(p) CStr(p.Value)))
            End Get
        End Property
    End Class

    Public Class RasterImage
        Inherits Entity

        Public Sub New()
            MyBase.New("IMAGE", 100, "AcDbEntity", 8, "0", 100, "AcDbRasterImage", 90, 0,
                       10, 0.0, 20, 0.0, 30, 0.0, 11, 1.0, 21, 0.0, 31, 0.0, 12, 0.0, 22, 1.0, 32, 0.0,
                       13, 1.0, 23, 1.0, 340, "0", 70, CShort(3), 280, CShort(0), 281, CShort(50), 282, CShort(50), 283, CShort(0))
        End Sub

        ''' <summary>Origin in 10/20/30, the image's X axis in 11/21/31 and its Y axis in 12/22/32.</summary>
        Public Property Orientation As CoordinateSystem3d
            Get
                Dim x = GetPoint(11), y = GetPoint(12)
                Return New CoordinateSystem3d(GetPoint(10), New Vector3d(x.X, x.Y, x.Z), New Vector3d(y.X, y.Y, y.Z))
            End Get
            Set(ByVal value As CoordinateSystem3d)
                SetPoint(10, value.Origin.X, value.Origin.Y, value.Origin.Z)
                SetPoint(11, value.Xaxis.X, value.Xaxis.Y, value.Xaxis.Z)
                SetPoint(12, value.Yaxis.X, value.Yaxis.Y, value.Yaxis.Z)
            End Set
        End Property

        Public Property ImageDefId As ObjectId
            Get
                Dim def = Resolve(GetCode(340))
                Return If(def Is Nothing, ObjectId.Null, def.ObjectId)
            End Get
            Set(ByVal value As ObjectId)
                SetCode(340, Hex(value.Target.HandleValue))
            End Set
        End Property

        Public WriteOnly Property ImageTransparency As Boolean
            Set(ByVal value As Boolean)
                SetFlag(70, 8, value)
            End Set
        End Property

        ''' <summary>The key of the image's definition in the drawing's image dictionary.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim dictId = RasterImageDef.GetImageDictionary(Db)
                If dictId.IsNull Then Return ""
                Dim defId = ImageDefId
                For Each entry As DBDictionaryEntry In CType(dictId.Target, DBDictionary)
                    If entry.Value = defId Then Return entry.Key
                Next
                Return ""
            End Get
        End Property
    End Class

    Public Class RasterImageDef
        Inherits DBObject

        Public Sub New()
            MyBase.New("IMAGEDEF", 100, "AcDbRasterImageDef", 90, 0, 1, "", 10, 1.0, 20, 1.0, 11, 1.0, 21, 1.0, 280, CShort(0), 281, CShort(0))
        End Sub

        Public Property SourceFileName As String
            Get
                Return CStr(GetCode(1, ""))
            End Get
            Set(ByVal value As String)
                SetCode(1, value)
            End Set
        End Property

        ''' <summary>Reads the picture's size in pixels and marks the definition loaded.</summary>
        Public Sub Load()
            Using picture = System.Drawing.Image.FromFile(SourceFileName)
                SetCode(10, CDbl(picture.Width)) : SetCode(20, CDbl(picture.Height))
            End Using
            SetCode(280, CShort(1))
        End Sub

        Public Shared Function GetImageDictionary(ByVal db As Database) As ObjectId
            Dim nod = db.NamedObjects
            Return If(nod.Contains("ACAD_IMAGE_DICT"), nod.GetAt("ACAD_IMAGE_DICT"), ObjectId.Null)
        End Function

        ''' <summary>
        ''' If the drawing already has ACAD_IMAGE_DICT, SetAt replaces it with a new empty
        ''' dictionary and erases the old one with its entries; the real method keeps an existing
        ''' image dictionary.
        ''' </summary>
        Public Shared Function CreateImageDictionary(ByVal db As Database) As ObjectId
            Return db.NamedObjects.SetAt("ACAD_IMAGE_DICT", New DBDictionary)
        End Function
    End Class

    Public Class RasterVariables
        Inherits DBObject

        Public Sub New()
            MyBase.New("RASTERVARIABLES", 100, "AcDbRasterVariables", 90, 0, 70, CShort(1), 71, CShort(1), 72, CShort(3))
        End Sub

        Public WriteOnly Property ImageFrame As FrameSetting
            Set(ByVal value As FrameSetting)
                SetCode(70, CShort(value))
            End Set
        End Property
    End Class

    Public Class Layout
        Inherits DBObject

        Friend Sub New()
            MyBase.New("LAYOUT")
        End Sub
    End Class

    Public Class Xrecord
        Inherits DBObject

        Public Sub New()
            MyBase.New("XRECORD", 100, "AcDbXrecord", 280, CShort(1))
        End Sub

        ''' <summary>The pairs after the subclass marker and its cloning flag.</summary>
        Private ReadOnly Property DataStart As Integer
            Get
                Dim i As Integer = Pairs.FindIndex(Function(p) p.TypeCode = 100 AndAlso CStr(p.Value) = "AcDbXrecord") + 1
                If i < Pairs.Count AndAlso Pairs(i).TypeCode = 280 Then i += 1
                Return i
            End Get
        End Property

        Public Property Data As ResultBuffer
            Get
                Dim rb As New ResultBuffer
                rb.Items.AddRange(Pairs.Skip(DataStart))
                Return rb
            End Get
            Set(ByVal value As ResultBuffer)
                Dim start As Integer = DataStart
                Pairs.RemoveRange(start, Pairs.Count - start)
                Pairs.AddRange(value.Items)
            End Set
        End Property
    End Class

    Public Class DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Friend Sub New(ByVal key As String, ByVal value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Class

    ''' <summary>Entries are code 3 (key) pairs each followed by a 350 or 360 handle.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)

        Public Sub New()
            MyBase.New("DICTIONARY", 100, "AcDbDictionary", 281, CShort(1))
        End Sub

        Private Function IndexOf(ByVal key As String) As Integer
            For i As Integer = 0 To Pairs.Count - 2
                If Pairs(i).TypeCode = 3 AndAlso String.Equals(CStr(Pairs(i).Value), key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Function Contains(ByVal key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        Public Function GetAt(ByVal key As String) As ObjectId
            Dim i As Integer = IndexOf(key)
            ' A missing key raises KeyNotFoundException here, while the real GetAt throws
            ' Autodesk.AutoCAD.Runtime.Exception with eKeyNotFound, so handlers written for that
            ' exception will not catch this one.
            If i < 0 Then Throw New KeyNotFoundException("eKeyNotFound: " & key)
            Return New ObjectId(Resolve(Pairs(i + 1).Value))
        End Function

        ''' <summary>Adds or replaces the entry; a replaced object is erased, a new one joins the drawing.</summary>
        Public Function SetAt(ByVal key As String, ByVal value As DBObject) As ObjectId
            If value.Db Is Nothing Then Db.AddObject(value, Me)
            Dim i As Integer = IndexOf(key)
            Dim entry As New TypedValue(350, Hex(value.HandleValue))
            If i < 0 Then
                Pairs.Add(New TypedValue(3, key)) : Pairs.Add(entry)
            Else
                Dim old = Resolve(Pairs(i + 1).Value)
                Pairs(i + 1) = entry
                If old IsNot Nothing AndAlso old IsNot value Then old.Erase()
            End If
            Return value.ObjectId
        End Function

        ''' <summary>Drops every entry that points to the object.</summary>
        Friend Sub RemoveValue(ByVal value As DBObject)
            Dim handleText As String = Hex(value.HandleValue)
            For i As Integer = Pairs.Count - 2 To 0 Step -1
                If Pairs(i).TypeCode = 3 AndAlso (Pairs(i + 1).TypeCode = 350 Or Pairs(i + 1).TypeCode = 360) AndAlso
                   String.Equals(CStr(Pairs(i + 1).Value), handleText, StringComparison.OrdinalIgnoreCase) Then Pairs.RemoveRange(i, 2)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Dim entries As New List(Of DBDictionaryEntry)
            For i As Integer = 0 To Pairs.Count - 2
                If Pairs(i).TypeCode = 3 AndAlso (Pairs(i + 1).TypeCode = 350 Or Pairs(i + 1).TypeCode = 360) Then
                    entries.Add(New DBDictionaryEntry(CStr(Pairs(i).Value), New ObjectId(Resolve(Pairs(i + 1).Value))))
                End If
            Next
            Return entries.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject

        Friend Sub New(ByVal dxfName As String, ParamArray codes() As Object)
            MyBase.New(dxfName, codes)
        End Sub

        Public Property Name As String
            Get
                Return CStr(GetCode(2, ""))
            End Get
            Set(ByVal value As String)
                SetCode(2, value)
            End Set
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Friend Sub New()
            MyBase.New("LAYER", 100, "AcDbSymbolTableRecord", 100, "AcDbLayerTableRecord", 2, "0", 70, CShort(0), 62, CShort(7), 6, "Continuous")
        End Sub

        Public Property IsLocked As Boolean
            Get
                Return GetFlag(70, 4)
            End Get
            Set(ByVal value As Boolean)
                SetFlag(70, 4, value)
            End Set
        End Property
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
            MyBase.New("STYLE", 100, "AcDbSymbolTableRecord", 100, "AcDbTextStyleTableRecord", 2, "", 70, CShort(0),
                       40, 0.0, 41, 1.0, 50, 0.0, 71, CShort(0), 42, 2.5, 3, "txt", 4, "")
        End Sub

        Public WriteOnly Property FileName As String
            Set(ByVal value As String)
                SetCode(3, value)
            End Set
        End Property

        Public WriteOnly Property BigFontFileName As String
            Set(ByVal value As String)
                SetCode(4, value)
            End Set
        End Property

        Public WriteOnly Property TextSize As Double
            Set(ByVal value As Double)
                SetCode(40, value)
            End Set
        End Property

        Public WriteOnly Property XScale As Double
            Set(ByVal value As Double)
                SetCode(41, value)
            End Set
        End Property

        Public WriteOnly Property ObliquingAngle As Double
            Set(ByVal value As Double)
                SetCode(50, value)
            End Set
        End Property

        Public WriteOnly Property IsShapeFile As Boolean
            Set(ByVal value As Boolean)
                SetFlag(70, 1, value)
            End Set
        End Property

        Public WriteOnly Property IsVertical As Boolean
            Set(ByVal value As Boolean)
                SetFlag(70, 4, value)
            End Set
        End Property
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
            MyBase.New("APPID", 100, "AcDbSymbolTableRecord", 100, "AcDbRegAppTableRecord", 2, "", 70, CShort(0))
        End Sub
    End Class

    ''' <summary>A block's entities; BLOCK and ENDBLK are the objects that open and close it in the BLOCKS section.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Entities As New List(Of DBObject)
        Friend BlockBegin, BlockEnd As DBObject

        Friend Sub New()
            MyBase.New("BLOCK_RECORD", 100, "AcDbSymbolTableRecord", 100, "AcDbBlockTableRecord", 2, "")
        End Sub

        ''' <summary>
        ''' Nothing checks whether the entity is already in a drawing, so appending it twice gives
        ''' it a second handle and a second 5 and 330 pair at the front of its codes; the real
        ''' AppendEntity throws eAlreadyInDb.
        ''' </summary>
        Public Function AppendEntity(ByVal entity As Entity) As ObjectId
            Db.AddObject(entity, Me)
            If entity.GetCode(8) Is Nothing Then entity.SetCode(8, Db.CurrentLayerName)
            Entities.Add(entity)
            Return entity.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A TABLE of the TABLES section and its records.</summary>
    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of DBObject)

        Friend Sub New()
            MyBase.New("TABLE")
        End Sub

        Friend Function Find(ByVal name As String) As SymbolTableRecord
            Return Records.OfType(Of SymbolTableRecord).FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(ByVal name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As ObjectId
            Get
                Dim record = Find(name)
                ' This is the same KeyNotFoundException as in DBDictionary.GetAt, where the real
                ' indexer throws Autodesk.AutoCAD.Runtime.Exception with eKeyNotFound.
                If record Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound: " & name)
                Return record.ObjectId
            End Get
        End Property

        ''' <summary>
        ''' Nothing checks for an existing name, so a second record with the same name is added and
        ''' Find keeps returning the earlier one; the real Add throws eDuplicateRecordName.
        ''' </summary>
        Public Function Add(ByVal record As SymbolTableRecord) As ObjectId
            Db.AddObject(record, Me)
            Records.Add(record)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(r) Not r.IsErased).Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, Optional ByVal openErased As Boolean = False, Optional ByVal forceOpenOnLockedLayer As Boolean = False) As DBObject
            ' Only openErased is passed on, so the real API's locked-layer rule never applies, and
            ' the object need not be opened through this transaction.
            Return id.GetObject(mode, openErased)
        End Function

        ''' <summary>Objects join the drawing when they are appended or set; nothing is left to do here.</summary>
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
        End Sub

        ''' <summary>Changes take effect at once; there is no rollback.</summary>
        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function

        ''' <summary>
        ''' This does nothing; the real method adds the object to the top transaction and fails when
        ''' none is open.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
        End Sub
    End Class

End Namespace
