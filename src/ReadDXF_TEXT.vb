Module ReadDXF_TEXT
    ''' <summary>
    ''' One text entity as raw strings per group code: ATTRIB's codes less the attribute's own
    ''' (2 tag, 70 flags, 74 vertical alignment).
    ''' </summary>
    Private Structure T_TEXT
        Dim P1 As String
        Dim P10 As String
        Dim P11 As String
        Dim P20 As String
        Dim P21 As String
        Dim P30 As String
        Dim P31 As String
        Dim P39 As String
        Dim P40 As String
        Dim P41 As String
        Dim P50 As String
        Dim P51 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    Private A_TEXT As T_TEXT

    ''' <summary>
    ''' Text is empty, width factor 1 and the extrusion direction (0,0,1); everything else is zero.
    ''' Runs before each entity so the previous text's values do not leak in.
    ''' </summary>
    Private Sub InitTEXT()
        A_TEXT.P1 = ""
        A_TEXT.P10 = "0"
        A_TEXT.P11 = "0"
        A_TEXT.P20 = "0"
        A_TEXT.P21 = "0"
        A_TEXT.P30 = "0"
        A_TEXT.P31 = "0"
        A_TEXT.P39 = "0"
        A_TEXT.P40 = "0"
        A_TEXT.P41 = "1"
        A_TEXT.P50 = "0"
        A_TEXT.P51 = "0"
        A_TEXT.P71 = "0"
        A_TEXT.P72 = "0"
        A_TEXT.P73 = "0"
        A_TEXT.P210 = "0"
        A_TEXT.P220 = "0"
        A_TEXT.P230 = "1"
    End Sub

    ''' <summary>
    ''' Copies one TEXT from sHandle to dHandle. Returns the pair that ended the loop, or "" after
    ''' an error.
    ''' </summary>
    Public Function WriteTEXT(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        InitTEXT()
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' Stops at code 0, at ENDSEC or at end of stream. A code that CInt cannot parse raises an
        ' error and ends the entity via ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            ' A repeated code keeps its last value. Unlisted codes are dropped.
            Select Case vText(0)
                Case "6" : A_Public.P6 = vText(1)
                Case "8" : A_Public.P8 = vText(1)
                Case "48" : A_Public.P48 = vText(1)
                Case "60" : A_Public.P60 = vText(1)
                Case "62" : A_Public.P62 = vText(1)
                Case "67" : A_Public.P67 = vText(1)
                Case "370" : A_Public.P370 = vText(1)
                Case "420" : A_Public.P420 = vText(1)
                Case "430" : A_Public.P430 = vText(1)
                Case "440" : A_Public.P440 = vText(1)
                Case "1" : A_TEXT.P1 = vText(1)
                Case "10" : A_TEXT.P10 = vText(1)
                Case "11" : A_TEXT.P11 = vText(1)
                Case "20" : A_TEXT.P20 = vText(1)
                Case "21" : A_TEXT.P21 = vText(1)
                Case "30" : A_TEXT.P30 = vText(1)
                Case "31" : A_TEXT.P31 = vText(1)
                Case "39" : A_TEXT.P39 = vText(1)
                Case "40" : A_TEXT.P40 = vText(1)
                Case "41" : A_TEXT.P41 = vText(1)
                Case "50" : A_TEXT.P50 = vText(1)
                Case "51" : A_TEXT.P51 = vText(1)
                Case "71" : A_TEXT.P71 = vText(1)
                Case "72" : A_TEXT.P72 = vText(1)
                Case "73" : A_TEXT.P73 = vText(1)
                Case "210" : A_TEXT.P210 = vText(1)
                Case "220" : A_TEXT.P220 = vText(1)
                Case "230" : A_TEXT.P230 = vText(1)
            End Select
            vText(0) = ReadDXFCodes(sHandle, 0)
            vText(1) = ReadDXFCodes(sHandle, 1)
        End While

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

        ' Same order as ATTRIB, less 2, 70 and 74.
        WriteDXFCodes(dHandle, "1", A_TEXT.P1)
        WriteDXFCodes(dHandle, "10", A_TEXT.P10)
        WriteDXFCodes(dHandle, "11", A_TEXT.P11)
        WriteDXFCodes(dHandle, "20", A_TEXT.P20)
        WriteDXFCodes(dHandle, "21", A_TEXT.P21)
        WriteDXFCodes(dHandle, "30", A_TEXT.P30)
        WriteDXFCodes(dHandle, "31", A_TEXT.P31)
        WriteDXFCodes(dHandle, "39", A_TEXT.P39)
        WriteDXFCodes(dHandle, "40", A_TEXT.P40)
        WriteDXFCodes(dHandle, "41", A_TEXT.P41)
        WriteDXFCodes(dHandle, "50", A_TEXT.P50)
        WriteDXFCodes(dHandle, "51", A_TEXT.P51)
        WriteDXFCodes(dHandle, "71", A_TEXT.P71)
        WriteDXFCodes(dHandle, "72", A_TEXT.P72)
        WriteDXFCodes(dHandle, "73", A_TEXT.P73)
        WriteDXFCodes(dHandle, "210", A_TEXT.P210)
        WriteDXFCodes(dHandle, "220", A_TEXT.P220)
        WriteDXFCodes(dHandle, "230", A_TEXT.P230)

        Return vText

ErrHandle:
        Return ""
    End Function

End Module
