''' <summary>
''' Copies one LEADER entity from a DXF reader to a DXF writer. WriteLEADER collects group code and
''' value pairs into the shared A_Public and the module-level A_LEADER until it meets code 0, ENDSEC
''' or the end of the stream. It then writes the fields in a fixed order and returns the pair that
''' stopped it. The vertex codes 10, 20 and 30 may repeat, unlike the single-valued codes, so they
''' are gathered into lists and written through WriteDXFList.
''' </summary>
Module ReadDXF_LEADER

    ''' <summary>
    ''' All fields hold text. The 10, 20 and 30 fields hold every vertex, each after a line feed.
    ''' </summary>
    Private Structure T_LEADER
        Dim P10 As String       '-----> Goc X
        Dim P20 As String       '-----> Goc Y
        Dim P30 As String       '-----> Goc Z
        Dim P40 As String
        Dim P41 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
        Dim P74 As String
        Dim P75 As String
        Dim P76 As String
        Dim P77 As String
        Dim P210 As String
        Dim P211 As String
        Dim P212 As String
        Dim P213 As String
        Dim P220 As String
        Dim P221 As String
        Dim P222 As String
        Dim P223 As String
        Dim P230 As String
        Dim P231 As String
        Dim P232 As String
        Dim P233 As String
    End Structure

    Private A_LEADER As T_LEADER

    ''' <summary>
    ''' The vertices start empty; the extrusion (210/220/230) defaults to 0,0,1, the horizontal
    ''' direction (211/221/231) to 1,0,0 and the rest to zero. This runs before each record because
    ''' the structure is module-level.
    ''' </summary>
    Private Sub InitLEADER()
        A_LEADER.P10 = ""
        A_LEADER.P20 = ""
        A_LEADER.P30 = ""
        A_LEADER.P40 = "0"
        A_LEADER.P41 = "0"
        A_LEADER.P71 = "0"
        A_LEADER.P72 = "0"
        A_LEADER.P73 = "0"
        A_LEADER.P74 = "0"
        A_LEADER.P75 = "0"
        A_LEADER.P76 = "0"
        A_LEADER.P77 = "0"
        A_LEADER.P210 = "0"
        A_LEADER.P211 = "1"
        A_LEADER.P212 = "0"
        A_LEADER.P213 = "0"
        A_LEADER.P220 = "0"
        A_LEADER.P221 = "0"
        A_LEADER.P222 = "0"
        A_LEADER.P223 = "0"
        A_LEADER.P230 = "1"
        A_LEADER.P231 = "0"
        A_LEADER.P232 = "0"
        A_LEADER.P233 = "0"
    End Sub

    ''' <summary>
    ''' Reading stops at the first code 0, so sHandle must already be past the code 0 pair that
    ''' named this LEADER.
    ''' </summary>
    Public Function WriteLEADER(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter) As Object
        WriteLEADER = ""
        ' Any error, including a group code that is not a number reaching CInt, jumps to ErrSub
        ' and leaves the empty string set above as the result.
        On Error GoTo ErrSub
        Dim TempValue(1) As String
        InitPublic()
        InitLEADER()
        TempValue(0) = ReadDXFCodes(sHandle, 0)
        TempValue(1) = ReadDXFCodes(sHandle, 1)
        ' A pair read just as the stream reaches its end stops the loop without being stored. The
        ' pair that stops the loop is returned to the caller rather than written.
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
                ' Each vertex is kept in the order read, so vertices (1,2,0) and (3,5,0) are written
                ' as 10=1, 10=3, 20=2, 20=5, 30=0, 30=0.
                Case "10" : A_LEADER.P10 = A_LEADER.P10 & vbLf & TempValue(1)
                Case "20" : A_LEADER.P20 = A_LEADER.P20 & vbLf & TempValue(1)
                Case "30" : A_LEADER.P30 = A_LEADER.P30 & vbLf & TempValue(1)
                ' Apart from the vertex codes, a repeated code keeps its last value. Codes not
                ' listed here, such as 3 or 340, are read but never written.
                Case "40" : A_LEADER.P40 = TempValue(1)
                Case "41" : A_LEADER.P41 = TempValue(1)
                ' Code 76 is copied as read and is not recounted from the vertices gathered above,
                ' so it stays 0 when the source omits it, however many vertices were read.
                Case "71" : A_LEADER.P71 = TempValue(1)
                Case "72" : A_LEADER.P72 = TempValue(1)
                Case "73" : A_LEADER.P73 = TempValue(1)
                Case "74" : A_LEADER.P74 = TempValue(1)
                Case "75" : A_LEADER.P75 = TempValue(1)
                Case "76" : A_LEADER.P76 = TempValue(1)
                Case "77" : A_LEADER.P77 = TempValue(1)
                ' Each vector is split over three codes sharing a last digit: 210/220/230 is the
                ' extrusion, 211/221/231 the horizontal direction, and 212/222/232 and 213/223/233
                ' the two offset vectors. Adding or changing one axis therefore means touching all
                ' three codes, in the reading, the defaults and the writing.
                Case "210" : A_LEADER.P210 = TempValue(1)
                Case "211" : A_LEADER.P211 = TempValue(1)
                Case "212" : A_LEADER.P212 = TempValue(1)
                Case "213" : A_LEADER.P213 = TempValue(1)
                Case "220" : A_LEADER.P220 = TempValue(1)
                Case "221" : A_LEADER.P221 = TempValue(1)
                Case "222" : A_LEADER.P222 = TempValue(1)
                Case "223" : A_LEADER.P223 = TempValue(1)
                Case "230" : A_LEADER.P230 = TempValue(1)
                Case "231" : A_LEADER.P231 = TempValue(1)
                Case "232" : A_LEADER.P232 = TempValue(1)
                Case "233" : A_LEADER.P233 = TempValue(1)
            End Select
            TempValue(0) = ReadDXFCodes(sHandle, 0)
            TempValue(1) = ReadDXFCodes(sHandle, 1)
        Loop
        ' All fields are written in this fixed order, with the default for any code the source did
        ' not have.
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
        ' Each list keeps the text of every vertex read. Two vertices with 10=1 and 10=3 leave P10
        ' as a line feed, 1, a line feed, 3, and no vertex leaves it empty. WriteDXFList receives
        ' that string unchanged.
        WriteDXFList(dHandle, "10", A_LEADER.P10)
        WriteDXFList(dHandle, "20", A_LEADER.P20)
        WriteDXFList(dHandle, "30", A_LEADER.P30)
        WriteDXFCodes(dHandle, "40", A_LEADER.P40)
        WriteDXFCodes(dHandle, "41", A_LEADER.P41)
        WriteDXFCodes(dHandle, "71", A_LEADER.P71)
        WriteDXFCodes(dHandle, "72", A_LEADER.P72)
        WriteDXFCodes(dHandle, "73", A_LEADER.P73)
        WriteDXFCodes(dHandle, "74", A_LEADER.P74)
        WriteDXFCodes(dHandle, "75", A_LEADER.P75)
        WriteDXFCodes(dHandle, "76", A_LEADER.P76)
        WriteDXFCodes(dHandle, "77", A_LEADER.P77)
        WriteDXFCodes(dHandle, "210", A_LEADER.P210)
        WriteDXFCodes(dHandle, "211", A_LEADER.P211)
        WriteDXFCodes(dHandle, "212", A_LEADER.P212)
        WriteDXFCodes(dHandle, "213", A_LEADER.P213)
        WriteDXFCodes(dHandle, "220", A_LEADER.P220)
        WriteDXFCodes(dHandle, "221", A_LEADER.P221)
        WriteDXFCodes(dHandle, "222", A_LEADER.P222)
        WriteDXFCodes(dHandle, "223", A_LEADER.P223)
        WriteDXFCodes(dHandle, "230", A_LEADER.P230)
        WriteDXFCodes(dHandle, "231", A_LEADER.P231)
        WriteDXFCodes(dHandle, "232", A_LEADER.P232)
        WriteDXFCodes(dHandle, "233", A_LEADER.P233)
        ' The returned two-element array holds the stopping pair, for example {"0", "INSERT"}. The
        ' caller must use it as the next record's start, because it is no longer in the reader.
        WriteLEADER = TempValue
        Exit Function
ErrSub:
    End Function

End Module
