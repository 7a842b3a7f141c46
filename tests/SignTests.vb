' Signing through the start, on DXF drawings written by hand: sign, replace and refuse, delete all,
' mark changed drawings' signatures invalid, and report bad input.
Public Class SignTests
    Implements IDisposable

    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "SignTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Seal As String = IO.Path.Combine(Dir, "seal.gif")
    Private Output As String

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
        IO.File.WriteAllBytes(Seal, Drawings.Gif)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Dir, True)
    End Sub

    Private Function Sign(ByVal drawing As String, ByVal row As Integer, ParamArray options() As String) As Integer
        Return Drawings.Start(Output, {drawing, row & ",0,1," & Seal & ",2026.12.15,0", "/user:tester"}.Concat(options).ToArray())
    End Function

    <Xunit.Fact>
    Public Sub SignPutsPictureDateAndRecordInTheTitleBlock()
        Dim drawing = Drawings.NewDrawing(Dir, {"tk_zwgcsjtb_a1", 100, 50, 2})
        Xunit.Assert.Equal(0, Sign(drawing, 1, "/user:张三"))
        Xunit.Assert.Equal({"00", "签名成功"}, Output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Dim image = Drawings.Images(drawing).Single()
        Dim x = CDbl(Drawings.Code(image, 10)), y = CDbl(Drawings.Code(image, 20))
        Dim w = CDbl(Drawings.Code(image, 11)), h = CDbl(Drawings.Code(image, 22))
        Xunit.Assert.Equal({140.0, 132.0, 48.0, 16.0}, {x, y, w, h}.Select(Function(v) Math.Round(v, 9)))
        Xunit.Assert.Contains(Drawings.Objects(drawing), Function(o) o.Key = "TEXT" AndAlso Drawings.Code(o, 1) = "2026.12.15")
        Dim record = Drawings.Signs(drawing).Single()
        Xunit.Assert.Equal({"张三", "Sigpyccad1", "图框;1;1;0"}, {record(0), record(13), record(15)})
        Dim chunks = Drawings.Objects(drawing).SelectMany(Function(o) o.Value).Where(Function(p) p.Key = 1004)
        Xunit.Assert.Equal(BitConverter.ToString(Drawings.Gif).Replace("-", ""), String.Concat(chunks.Select(Function(p) p.Value)))
    End Sub

    <Xunit.Fact>
    Public Sub SignSignsEveryTitleBlock()
        Dim drawing = Drawings.NewDrawing(Dir, {"TK_ZWGCSJTB_A1", 100, 50, 2}, {"x_105_y", 500, 0, 1})
        Xunit.Assert.Equal(0, Sign(drawing, 3))
        Xunit.Assert.Contains("图块1：签名成功/图块2：签名成功", Output)
        Xunit.Assert.Equal(2, Drawings.Signs(drawing).Count)
    End Sub

    <Xunit.Fact>
    Public Sub DeleteFlagReplacesRefusesOrClears()
        Dim drawing = Drawings.NewDrawing(Dir, {"tk_zwgcsjtb_a1", 100, 50, 2})
        Sign(drawing, 1)
        Xunit.Assert.Equal(8, Sign(drawing, 1, "/delete:3"))
        Xunit.Assert.Contains("该位置已经存在签名", Output)
        Xunit.Assert.Equal(0, Sign(drawing, 1, "/delete:0"))
        Xunit.Assert.Single(Drawings.Images(drawing))
        Sign(drawing, 2)
        Xunit.Assert.Equal(0, Sign(drawing, 3, "/delete:1"))
        Xunit.Assert.InRange(CDbl(Drawings.Code(Drawings.Images(drawing).Single(), 20)), 100.0, 116.0)
    End Sub

    <Xunit.Fact>
    Public Sub DeleteAllRemovesEverySignature()
        Dim drawing = Drawings.NewDrawing(Dir, {"tk_zwgcsjtb_a1", 100, 50, 2})
        Sign(drawing, 1)
        Sign(drawing, 2)
        Xunit.Assert.Equal(0, Drawings.Start(Output, drawing, "100,100,100,100,100,100", "/user:tester"))
        Xunit.Assert.Contains("成功删除全部签名！", Output)
        Xunit.Assert.DoesNotContain(Drawings.Objects(drawing), Function(o) o.Key = "IMAGE" Or o.Key = "TEXT")
    End Sub

    <Xunit.Fact>
    Public Sub ChangedDrawingMarksEarlierSignaturesInvalid()
        Dim drawing = Drawings.NewDrawing(Dir, {"tk_zwgcsjtb_a1", 100, 50, 2})
        Sign(drawing, 1)
        Sign(drawing, 2)
        Xunit.Assert.Equal({"Sigpyccad1", ""}, {Drawings.SignAt(drawing, 1)(4), Drawings.SignAt(drawing, 1)(16)})
        Xunit.Assert.Equal(2, Drawings.Images(drawing).Count)
        Dim lines = IO.File.ReadAllLines(drawing)
        Dim line = Array.IndexOf(lines, "LINE")
        Dim x = Array.FindIndex(lines, line, Function(l) l.Trim() = "10")
        lines(x + 1) = "5"
        IO.File.WriteAllLines(drawing, lines)
        Sign(drawing, 3)
        Dim images = Drawings.Images(drawing)
        For Each row In {1, 2}
            Dim record = Drawings.SignAt(drawing, row)
            Xunit.Assert.Equal("Sigpyccad0", record(4))
            Dim overlay = images.Single(Function(i) Drawings.Code(i, 5) = record(16))
            Xunit.Assert.Equal(2, images.Where(Function(i) Drawings.Code(i, 10) = Drawings.Code(overlay, 10) And Drawings.Code(i, 20) = Drawings.Code(overlay, 20)).Count)
        Next
        Xunit.Assert.Equal({"Sigpyccad1", ""}, {Drawings.SignAt(drawing, 3)(4), Drawings.SignAt(drawing, 3)(16)})
    End Sub

    <Xunit.Fact>
    Public Sub BadInputIsReported()
        Xunit.Assert.Equal(10, Sign(IO.Path.Combine(Dir, "none.dxf"), 1))
        Dim drawing = Drawings.NewDrawing(Dir, {"tk_zwjgttb_a1", 0, 0, 1})
        Xunit.Assert.Equal(3, Drawings.Start(Output, drawing, "1,0,1," & Seal & ",2026.12.15", "/user:tester"))
        Xunit.Assert.Equal(0, Sign(drawing, 1))
        Xunit.Assert.StartsWith("00" & Environment.NewLine & "签名位置不正确", Output)
        IO.File.WriteAllText(Seal, "not a picture")
        Xunit.Assert.Equal(0, Sign(drawing, 0))
        Xunit.Assert.Contains("签名图片尺寸不正确", Output)
        Xunit.Assert.Equal(7, Sign(Drawings.NewDrawing(Dir, {"tk_zwgcsjtb_b9", 0, 0, 1}, {"x_110_y", 0, 0, 1}), 1))
    End Sub

End Class
