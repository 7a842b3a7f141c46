''' <summary>
''' Copies one TRACE entity from one DXF text stream to another. WriteTRACE resets A_Public and
''' A_TRACE, reads code/value pairs until code 0, ENDSEC or the end of the stream, and stores the
''' codes it recognises. It then writes the common properties, the four corners, the thickness and
''' the extrusion, each from the source or from its default. Finally it returns the stopping pair.
''' </summary>
Module ReadDXF_TRACE
    ''' <summary>
    ''' The four corners 10/20/30 to 13/23/33, thickness and extrusion direction, kept as text.
    ''' </summary>
    Private Structure T_TRACE
        Dim P10 As String
        Dim P11 As String
        Dim P12 As String
        Dim P13 As String
        Dim P20 As String
        Dim P21 As String
        Dim P22 As String
        Dim P23 As String
        Dim P30 As String
        Dim P31 As String
        Dim P32 As String
        Dim P33 As String
        Dim P39 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Module-level state that carries the parsed corners from the read loop to the writes;
    ''' InitTRACE clears it on each call.
    ''' </summary>
    Private A_TRACE As T_TRACE

    ''' <summary>
    ''' Corners and thickness default to zero, the extrusion direction to (0,0,1).
    ''' </summary>
    Private Sub InitTRACE()
        A_TRACE.P10 = "0"
        A_TRACE.P11 = "0"
        A_TRACE.P12 = "0"
        A_TRACE.P13 = "0"
        A_TRACE.P20 = "0"
        A_TRACE.P21 = "0"
        A_TRACE.P22 = "0"
        A_TRACE.P23 = "0"
        A_TRACE.P30 = "0"
        A_TRACE.P31 = "0"
        A_TRACE.P32 = "0"
        A_TRACE.P33 = "0"
        A_TRACE.P39 = "0"
        A_TRACE.P210 = "0"
        A_TRACE.P220 = "0"
        A_TRACE.P230 = "1"
    End Sub

    ''' <summary>
    ''' Copies one TRACE from sHandle to dHandle. Returns the pair that ended the loop, or "" after
    ''' an error.
    ''' </summary>
    Public Function WriteTRACE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        ' Both resets run before the first read, so values from the previous entity cannot reach
        ' this one's output.
        InitTRACE()
        ' The While test joins its parts with And, which evaluates all of them, so CInt also runs
        ' on a pair whose value is ENDSEC; that pair's code must parse as well.
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' Stops at code 0, at ENDSEC or at end of stream. A code that CInt cannot parse raises an
        ' error and ends the entity via ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            ' Any code not listed here, such as 5, is read past and never written.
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
                Case "10" : A_TRACE.P10 = vText(1)
                Case "11" : A_TRACE.P11 = vText(1)
                Case "12" : A_TRACE.P12 = vText(1)
                Case "13" : A_TRACE.P13 = vText(1)
                Case "20" : A_TRACE.P20 = vText(1)
                Case "21" : A_TRACE.P21 = vText(1)
                Case "22" : A_TRACE.P22 = vText(1)
                Case "23" : A_TRACE.P23 = vText(1)
                Case "30" : A_TRACE.P30 = vText(1)
                Case "31" : A_TRACE.P31 = vText(1)
                Case "32" : A_TRACE.P32 = vText(1)
                Case "33" : A_TRACE.P33 = vText(1)
                Case "39" : A_TRACE.P39 = vText(1)
                Case "210" : A_TRACE.P210 = vText(1)
                Case "220" : A_TRACE.P220 = vText(1)
                Case "230" : A_TRACE.P230 = vText(1)
            End Select
            ' The next pair is read at the end of each pass so the While test sees it before
            ' anything is stored.
            vText(0) = ReadDXFCodes(sHandle, 0)
            vText(1) = ReadDXFCodes(sHandle, 1)
        End While

        ' The common properties go out first, ahead of the corners, for every entity, with
        ' whatever InitPublic left where the source gave none.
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

        ' Points are written grouped by axis (10 to 13, then 20 to 23, then 30 to 33), as in SOLID.
        WriteDXFCodes(dHandle, "10", A_TRACE.P10)
        WriteDXFCodes(dHandle, "11", A_TRACE.P11)
        WriteDXFCodes(dHandle, "12", A_TRACE.P12)
        WriteDXFCodes(dHandle, "13", A_TRACE.P13)
        WriteDXFCodes(dHandle, "20", A_TRACE.P20)
        WriteDXFCodes(dHandle, "21", A_TRACE.P21)
        WriteDXFCodes(dHandle, "22", A_TRACE.P22)
        WriteDXFCodes(dHandle, "23", A_TRACE.P23)
        WriteDXFCodes(dHandle, "30", A_TRACE.P30)
        WriteDXFCodes(dHandle, "31", A_TRACE.P31)
        WriteDXFCodes(dHandle, "32", A_TRACE.P32)
        WriteDXFCodes(dHandle, "33", A_TRACE.P33)
        ' For example, a source giving only 10/20 = (0,0) and 11/21 = (4,0) is written with 12,
        ' 13, 22, 23 and 30 to 33 all 0, thickness 0 and extrusion 0, 0, 1.
        WriteDXFCodes(dHandle, "39", A_TRACE.P39)
        WriteDXFCodes(dHandle, "210", A_TRACE.P210)
        WriteDXFCodes(dHandle, "220", A_TRACE.P220)
        WriteDXFCodes(dHandle, "230", A_TRACE.P230)

        ' Returns the pair that stopped the loop, for example 0 and ENDSEC at the end of the
        ' section.
        Return vText

' The function declares no return type, so it returns an Object: an empty String here and the
' two-element array on the normal path.
ErrHandle:
        Return ""
    End Function

End Module
