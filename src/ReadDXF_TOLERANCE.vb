''' <summary>
''' Copies one TOLERANCE entity from one DXF text stream to another. InitPublic and InitTOLERANCE
''' reset the shared common properties and A_TOLERANCE, and then group code/value pairs are read
''' until the next code 0, ENDSEC or the end of the stream. Known codes are kept and then written
''' back in a fixed order. Codes that match no Case are dropped, and codes missing from the source
''' still come out with their defaults. The pair that stopped the reading is returned to the caller.
''' </summary>
Module ReadDXF_TOLERANCE
    ''' <summary>
    ''' One tolerance: text (1), dimension style (3), insertion point 10/20/30, X-axis direction
    ''' 11/21/31 and extrusion direction 210/220/230, kept as text.
    ''' </summary>
    Private Structure T_TOLERANCE
        Dim P1 As String
        Dim P3 As String
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P11 As String
        Dim P21 As String
        Dim P31 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Holds the entity between the read loop and the writes; it lives at module level, so each
    ''' call must reset it first.
    ''' </summary>
    Private A_TOLERANCE As T_TOLERANCE

    ''' <summary>
    ''' Texts are empty, the X-axis direction (1,0,0) and the extrusion direction (0,0,1).
    ''' </summary>
    Private Sub InitTOLERANCE()
        A_TOLERANCE.P1 = ""
        A_TOLERANCE.P3 = ""
        A_TOLERANCE.P10 = "0"
        A_TOLERANCE.P20 = "0"
        A_TOLERANCE.P30 = "0"
        A_TOLERANCE.P11 = "1"
        A_TOLERANCE.P21 = "0"
        A_TOLERANCE.P31 = "0"
        A_TOLERANCE.P210 = "0"
        A_TOLERANCE.P220 = "0"
        A_TOLERANCE.P230 = "1"
    End Sub

    ''' <summary>
    ''' Copies one TOLERANCE from sHandle to dHandle. Returns the pair that ended the loop, or ""
    ''' after an error.
    ''' </summary>
    Public Function WriteTOLERANCE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        ' Any runtime error from here on jumps to ErrHandle; when the error comes during reading,
        ' none of this entity's codes have been written yet.
        On Error GoTo ErrHandle
        InitPublic()
        InitTOLERANCE()
        ' The first pair is read before the loop so the While test has a code to check; vText(0)
        ' holds the code and vText(1) its value.
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' Stops at code 0, at ENDSEC or at end of stream. A code that CInt cannot parse raises an
        ' error and ends the entity via ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            ' Matching is on the exact text of the code, and a repeated code keeps its last value,
            ' so two 8 pairs leave the second layer name.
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
                Case "1" : A_TOLERANCE.P1 = vText(1)
                Case "3" : A_TOLERANCE.P3 = vText(1)
                Case "10" : A_TOLERANCE.P10 = vText(1)
                Case "20" : A_TOLERANCE.P20 = vText(1)
                Case "30" : A_TOLERANCE.P30 = vText(1)
                Case "11" : A_TOLERANCE.P11 = vText(1)
                Case "21" : A_TOLERANCE.P21 = vText(1)
                Case "31" : A_TOLERANCE.P31 = vText(1)
                Case "210" : A_TOLERANCE.P210 = vText(1)
                Case "220" : A_TOLERANCE.P220 = vText(1)
                Case "230" : A_TOLERANCE.P230 = vText(1)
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

        ' Every code is written whether or not the source had it: a tolerance given only 10 = 5
        ' and 20 = 2.5 comes out with 30 = 0, 11 = 1, 21 = 0, 31 = 0 and the extrusion 0, 0, 1.
        WriteDXFCodes(dHandle, "1", A_TOLERANCE.P1)
        WriteDXFCodes(dHandle, "3", A_TOLERANCE.P3)
        WriteDXFCodes(dHandle, "10", A_TOLERANCE.P10)
        WriteDXFCodes(dHandle, "20", A_TOLERANCE.P20)
        WriteDXFCodes(dHandle, "30", A_TOLERANCE.P30)
        WriteDXFCodes(dHandle, "11", A_TOLERANCE.P11)
        WriteDXFCodes(dHandle, "21", A_TOLERANCE.P21)
        WriteDXFCodes(dHandle, "31", A_TOLERANCE.P31)
        WriteDXFCodes(dHandle, "210", A_TOLERANCE.P210)
        WriteDXFCodes(dHandle, "220", A_TOLERANCE.P220)
        WriteDXFCodes(dHandle, "230", A_TOLERANCE.P230)

        ' The pair that ended the loop, such as 0 and LINE, is returned unconsumed so the caller
        ' can carry on from it.
        Return vText

ErrHandle:
        Return ""
    End Function

End Module
