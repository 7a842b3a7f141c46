''' <summary>
''' Copies one LINE entity from a DXF reader to a DXF writer. WriteLINE fills the shared A_Public
''' and the module-level A_LINE from group code and value pairs until code 0, ENDSEC or the end of
''' the stream. It then writes the general codes followed by the line's start point, end point,
''' thickness and extrusion, and returns the stopping pair for the caller to continue from.
''' </summary>
Module ReadDXF_LINE

    ''' <summary>
    ''' Codes 10/20/30 hold the start point and 11/21/31 the end point. Each field keeps the text as
    ''' read, so numbers are never reformatted.
    ''' </summary>
    Private Structure T_LINE
        Dim P10 As String       '-----> Diem Bat Dau X
        Dim P11 As String       '-----> Diem Ket Thuc X
        Dim P20 As String       '------> Diem Bat Dau Y
        Dim P21 As String       '-----> Diem Ket Thuc Y
        Dim P30 As String       '-----> Diem Bat Dau Z
        Dim P31 As String       '-----> Diem Ket Thuc Z
        Dim P39 As String       '-----> Thickness
        Dim P210 As String       '-----> Huong
        Dim P220 As String       '-----> Huong
        Dim P230 As String       '-----> Huong
    End Structure

    Private A_LINE As T_LINE

    ''' <summary>
    ''' A missing code comes out as 0, except the extrusion Z (230), which defaults to 1 so the
    ''' extrusion is 0,0,1. This must run before each record because A_LINE is module-level.
    ''' </summary>
    Private Sub InitLINE()
        A_LINE.P10 = "0"
        A_LINE.P11 = "0"
        A_LINE.P20 = "0"
        A_LINE.P21 = "0"
        A_LINE.P30 = "0"
        A_LINE.P31 = "0"
        A_LINE.P39 = "0"
        A_LINE.P210 = "0"
        A_LINE.P220 = "0"
        A_LINE.P230 = "1"
    End Sub

    Public Function WriteLINE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter) As Object
        WriteLINE = ""
        ' Any error, such as a group code that is not a number reaching CInt, jumps to ErrSub and
        ' leaves the empty string as the result.
        On Error GoTo ErrSub
        Dim TempValue(1) As String
        InitPublic()
        InitLINE()
        TempValue(0) = ReadDXFCodes(sHandle, 0)
        TempValue(1) = ReadDXFCodes(sHandle, 1)
        ' For example, 8/Walls, 10/1.5, 20/2, 11/4, 21/2, 0/LINE stores the layer and four
        ' coordinates, then stops on the 0 pair. Codes 30, 31 and 39 are then written as 0 and 230
        ' as 1.
        Do While (CInt(TempValue(0)) <> 0) And (TempValue(1) <> "ENDSEC") And (sHandle.EndOfStream <> True)
            Select Case TempValue(0)
                Case "6" : A_Public.P6 = TempValue(1)
                Case "8" : A_Public.P8 = TempValue(1)
                Case "48" : A_Public.P48 = TempValue(1)
                Case "60" : A_Public.P60 = TempValue(1)
                Case "62" : A_Public.P62 = TempValue(1)
                Case "67" : A_Public.P67 = TempValue(1)
                Case "370" : A_Public.P370 = TempValue(1)
                Case "420" : A_Public.P420 = TempValue(1)
                Case "430" : A_Public.P430 = TempValue(1)
                Case "440" : A_Public.P440 = TempValue(1)
                Case "10" : A_LINE.P10 = TempValue(1)
                Case "11" : A_LINE.P11 = TempValue(1)
                Case "20" : A_LINE.P20 = TempValue(1)
                Case "21" : A_LINE.P21 = TempValue(1)
                Case "30" : A_LINE.P30 = TempValue(1)
                Case "31" : A_LINE.P31 = TempValue(1)
                Case "39" : A_LINE.P39 = TempValue(1)
                Case "210" : A_LINE.P210 = TempValue(1)
                Case "220" : A_LINE.P220 = TempValue(1)
                Case "230" : A_LINE.P230 = TempValue(1)
            End Select
            TempValue(0) = ReadDXFCodes(sHandle, 0)
            TempValue(1) = ReadDXFCodes(sHandle, 1)
        Loop
        WriteDXFCodes(dHandle, "6", A_Public.P6)
        WriteDXFCodes(dHandle, "8", A_Public.P8)
        WriteDXFCodes(dHandle, "48", A_Public.P48)
        WriteDXFCodes(dHandle, "60", A_Public.P60)
        WriteDXFCodes(dHandle, "62", A_Public.P62)
        WriteDXFCodes(dHandle, "67", A_Public.P67)
        WriteDXFCodes(dHandle, "370", A_Public.P370)
        WriteDXFCodes(dHandle, "420", A_Public.P420)
        WriteDXFCodes(dHandle, "430", A_Public.P430)
        WriteDXFCodes(dHandle, "440", A_Public.P440)
        ' The start and end codes go out interleaved by axis as 10, 11, 20, 21, 30, 31, whatever
        ' order the source used.
        WriteDXFCodes(dHandle, "10", A_LINE.P10)
        WriteDXFCodes(dHandle, "11", A_LINE.P11)
        WriteDXFCodes(dHandle, "20", A_LINE.P20)
        WriteDXFCodes(dHandle, "21", A_LINE.P21)
        WriteDXFCodes(dHandle, "30", A_LINE.P30)
        WriteDXFCodes(dHandle, "31", A_LINE.P31)
        WriteDXFCodes(dHandle, "39", A_LINE.P39)
        WriteDXFCodes(dHandle, "210", A_LINE.P210)
        WriteDXFCodes(dHandle, "220", A_LINE.P220)
        WriteDXFCodes(dHandle, "230", A_LINE.P230)
        WriteLINE = TempValue
        Exit Function
ErrSub:
    End Function

End Module
