' A seal picture kept on the smart card (the stand-in stubs/RWESeal, a file) and read back, through the start.
Public Class CardTests
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets its own folder under the temp path with a fresh GUID in its name, so
    ''' card files and pictures from other tests or runs never share a path.
    ''' </summary>
    Private ReadOnly Dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CardTests" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        System.IO.Directory.CreateDirectory(Dir)
        ' Only the variable is set; no file is made at that path, so each test starts with nothing
        ' at the card location.
        Environment.SetEnvironmentVariable("RWESEAL_CARD", System.IO.Path.Combine(Dir, "card"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The variable is process-wide, so it is cleared before the folder holding the card file
        ' is deleted.
        Environment.SetEnvironmentVariable("RWESEAL_CARD", Nothing)
        System.IO.Directory.Delete(Dir, True)
    End Sub

    ' Runs the start and gives its exit code and what it printed, as "0 True".
    Private Function Card(command As String, picture As String, pin As String) As String
        Dim output As String = Nothing
        ' Start sets output in its Finally block through ByRef, and Trim drops the printed line
        ' ending, so exit code 0 with "True" printed gives "0 True".
        Return Drawings.Start(output, command, picture, pin) & " " & output.Trim()
    End Function

    Private Function Picture(name As String, size As Integer) As String
        Dim file = System.IO.Path.Combine(Dir, name)
        ' The bytes count up and wrap, 0,1,…,255,0,1,…; a size of 3 gives {0,1,2}, which the PIN
        ' test checks afterwards.
        System.IO.File.WriteAllBytes(file, Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 256)).ToArray())
        Return file
    End Function

    <Xunit.Fact>
    Public Sub WriteCard_ThenReadCard_GivesTheSameBytes()
        Dim pic = Picture("seal.gif", 600)
        Dim back = System.IO.Path.Combine(Dir, "back.gif")
        Xunit.Assert.Equal("0 True", Card("/writecard", pic, "1234"))
        Xunit.Assert.Equal("0 True", Card("/readcard", back, "1234"))
        Xunit.Assert.Equal(System.IO.File.ReadAllBytes(pic), System.IO.File.ReadAllBytes(back))
    End Sub

    <Xunit.Fact>
    Public Sub WriteCard_MissingPicture_FailsAndKeepsWhatTheCardHolds()
        Dim pic = Picture("seal.gif", 600)
        Dim back = System.IO.Path.Combine(Dir, "back.gif")
        Xunit.Assert.Equal("0 True", Card("/writecard", pic, "1234"))
        ' A second write from a file that doesn't exist must fail, yet the read that follows still
        ' returns the first picture.
        Xunit.Assert.Equal("1 False", Card("/writecard", System.IO.Path.Combine(Dir, "none.gif"), "1234"))
        Xunit.Assert.Equal("0 True", Card("/readcard", back, "1234"))
        Xunit.Assert.Equal(System.IO.File.ReadAllBytes(pic), System.IO.File.ReadAllBytes(back))
    End Sub

    <Xunit.Fact>
    Public Sub ReadCard_PinOfSpaces_FailsAndLeavesTheFile()
        Xunit.Assert.Equal("0 True", Card("/writecard", Picture("seal.gif", 600), "1234"))
        ' The target already holds three known bytes, so finding them unchanged shows a failed
        ' read wrote nothing.
        Dim target = Picture("target.gif", 3)
        Xunit.Assert.Equal("1 False", Card("/readcard", target, "   "))
        Xunit.Assert.Equal(New Byte() {0, 1, 2}, System.IO.File.ReadAllBytes(target))
    End Sub

    <Xunit.Fact>
    Public Sub WriteCard_PictureTooBigForTheCard_FailsAndLeavesTheCardEmpty()
        Xunit.Assert.Equal("1 False", Card("/writecard", Picture("big.gif", 16000), "1234"))
        ' With the oversized write refused, a read fails and creates no back.gif, showing the card
        ' holds nothing.
        Xunit.Assert.Equal("1 False", Card("/readcard", System.IO.Path.Combine(Dir, "back.gif"), "1234"))
        Xunit.Assert.False(System.IO.File.Exists(System.IO.Path.Combine(Dir, "back.gif")))
    End Sub

End Class
