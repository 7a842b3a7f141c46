' Helpers of the tests through the start: hand-written DXF drawings with title blocks and a LINE, a seal
' picture, the start run in the test's process, and what the saved drawing holds.
Friend Module Drawings

    ''' <summary>A 2 by 1 pixel GIF.</summary>
    Friend ReadOnly Gif As Byte() = Convert.FromBase64String("R0lGODlhAwABAIAAAP8AAAAAACwAAAAAAwABAAACAoQLADs=")

    ''' <summary>A drawing with only an ENTITIES section: each block is {name, x, y, scale}, then a LINE from (0,0) to (10,10).</summary>
    Friend Function NewDrawing(ByVal dir As String, ParamArray blocks()() As Object) As String
        Dim dxf As New Text.StringBuilder("0|SECTION|2|ENTITIES|")
        For Each b In blocks
            dxf.AppendFormat(Globalization.CultureInfo.InvariantCulture, "0|INSERT|8|0|2|{0}|10|{1}|20|{2}|30|0|41|{3}|42|{3}|43|1|", b)
        Next
        dxf.Append("0|LINE|8|0|10|0|20|0|30|0|11|10|21|10|31|0|0|ENDSEC|0|EOF")
        Dim file = IO.Path.Combine(dir, "drawing.dxf")
        IO.File.WriteAllText(file, dxf.ToString().Replace("|", vbLf))
        Return file
    End Function

    ''' <summary>Runs the start as a user would; gives its exit code, and what it printed in output.</summary>
    Friend Function Start(ByRef output As String, ParamArray args() As String) As Integer
        Dim out As New IO.StringWriter(), old = Console.Out
        Console.SetOut(out)
        Try
            Return Program.Main(args)
        Finally
            Console.SetOut(old)
            output = out.ToString()
        End Try
    End Function

    ''' <summary>The saved drawing's objects: type, then its (code, value) pairs.</summary>
    Friend Function Objects(ByVal file As String) As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of Integer, String))))
        Dim lines = IO.File.ReadAllLines(file)
        Dim all As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of Integer, String))))
        For i As Integer = 0 To lines.Length - 2 Step 2
            If CInt(lines(i)) = 0 Then
                all.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of Integer, String)))(lines(i + 1), New List(Of KeyValuePair(Of Integer, String))))
            Else
                all.Last().Value.Add(New KeyValuePair(Of Integer, String)(CInt(lines(i)), lines(i + 1)))
            End If
        Next
        Return all
    End Function

    Friend Function Code(ByVal obj As KeyValuePair(Of String, List(Of KeyValuePair(Of Integer, String))), ByVal c As Integer) As String
        Return obj.Value.First(Function(p) p.Key = c).Value
    End Function

    Friend Function Images(ByVal file As String) As List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of Integer, String))))
        Return Objects(file).Where(Function(o) o.Key = "IMAGE").ToList()
    End Function

    ''' <summary>The data items of each signature's record (its 1000 strings), in file order.</summary>
    Friend Function Signs(ByVal file As String) As List(Of String())
        Return Objects(file).Where(Function(o) o.Key = "XRECORD") _
            .Select(Function(o) o.Value.Where(Function(p) p.Key = 1000).Select(Function(p) p.Value).ToArray()) _
            .Where(Function(items) items.Length = 18).ToList()
    End Function

    ''' <summary>The signature whose item 15 places it at that row of the title block, whole.</summary>
    Friend Function SignAt(ByVal file As String, ByVal row As Integer) As String()
        Return Signs(file).Single(Function(items) items(15) = "图框;1;" & row & ";0")
    End Function

End Module
