''' <summary>
''' Copies one polyline VERTEX from one DXF text stream to another. WriteVERTEX clears the shared
''' common properties and A_VERTEX, then reads code/value pairs until code 0, ENDSEC or the end of
''' the stream. It stores the location, widths, bulge, tangent direction, flags, mesh indices and
''' identifier. Everything is then written in one fixed order, and the stopping pair goes back to
''' the caller.
''' </summary>
Module ReadDXF_VERTEX
    ''' <summary>
    ''' One polyline vertex: location, widths, bulge, tangent direction, flags, mesh indices and
    ''' identifier, kept as text.
    ''' </summary>
    Private Structure T_VERTEX
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P40 As String
        Dim P41 As String
        Dim P42 As String
        Dim P50 As String
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
        Dim P74 As String
        Dim P91 As String
    End Structure

    ''' <summary>
    ''' Filled by the read loop and emptied by InitVERTEX at the start of every call.
    ''' </summary>
    Private A_VERTEX As T_VERTEX

    ''' <summary>
    ''' Every value defaults to zero.
    ''' </summary>
    Private Sub InitVERTEX()
        ' Unlike the other entities, every default here is 0, including the tangent direction and
        ' the mesh indices 71 to 74.
        A_VERTEX.P10 = "0"
        A_VERTEX.P20 = "0"
        A_VERTEX.P30 = "0"
        A_VERTEX.P40 = "0"
        A_VERTEX.P41 = "0"
        A_VERTEX.P42 = "0"
        A_VERTEX.P50 = "0"
        A_VERTEX.P70 = "0"
        A_VERTEX.P71 = "0"
        A_VERTEX.P72 = "0"
        A_VERTEX.P73 = "0"
        A_VERTEX.P74 = "0"
        A_VERTEX.P91 = "0"
    End Sub

    ''' <summary>
    ''' Copies one VERTEX from sHandle to dHandle. Returns the pair that ended the loop, or "" after
    ''' an error.
    ''' </summary>
    Public Function WriteVERTEX(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        InitVERTEX()
        ' The code must come before its value; CInt in the While test raises an error on a code
        ' that is not a number.
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' Stops at code 0, at ENDSEC or at end of stream. A code that CInt cannot parse raises an
        ' error and ends the entity via ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            ' There is no Case for 210, 220 or 230, so an extrusion direction given on a vertex is
            ' read past and not written.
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
                Case "10" : A_VERTEX.P10 = vText(1)
                Case "20" : A_VERTEX.P20 = vText(1)
                Case "30" : A_VERTEX.P30 = vText(1)
                Case "40" : A_VERTEX.P40 = vText(1)
                Case "41" : A_VERTEX.P41 = vText(1)
                Case "42" : A_VERTEX.P42 = vText(1)
                Case "50" : A_VERTEX.P50 = vText(1)
                Case "70" : A_VERTEX.P70 = vText(1)
                Case "71" : A_VERTEX.P71 = vText(1)
                Case "72" : A_VERTEX.P72 = vText(1)
                Case "73" : A_VERTEX.P73 = vText(1)
                Case "74" : A_VERTEX.P74 = vText(1)
                Case "91" : A_VERTEX.P91 = vText(1)
            End Select
            ' Reading the next pair here means the pair that stops the loop is never stored in
            ' A_VERTEX.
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

        WriteDXFCodes(dHandle, "10", A_VERTEX.P10)
        WriteDXFCodes(dHandle, "20", A_VERTEX.P20)
        WriteDXFCodes(dHandle, "30", A_VERTEX.P30)
        WriteDXFCodes(dHandle, "40", A_VERTEX.P40)
        WriteDXFCodes(dHandle, "41", A_VERTEX.P41)
        WriteDXFCodes(dHandle, "42", A_VERTEX.P42)
        WriteDXFCodes(dHandle, "50", A_VERTEX.P50)
        ' Flags 70 go out after the location, widths, bulge and tangent direction, whatever order
        ' the source used: a source listing 70 before 10 is written with 10 first.
        WriteDXFCodes(dHandle, "70", A_VERTEX.P70)
        WriteDXFCodes(dHandle, "71", A_VERTEX.P71)
        WriteDXFCodes(dHandle, "72", A_VERTEX.P72)
        WriteDXFCodes(dHandle, "73", A_VERTEX.P73)
        WriteDXFCodes(dHandle, "74", A_VERTEX.P74)
        WriteDXFCodes(dHandle, "91", A_VERTEX.P91)

        ' A normal exit returns the two-element array, code first and then value.
        Return vText

' Reached on any runtime error; an empty string comes back instead of a pair.
ErrHandle:
        Return ""
    End Function

End Module
