' Copies one SHAPE entity's group codes from a DXF reader to a DXF writer. WriteSHAPE resets the
' shared A_Public fields and this module's A_SHAPE record. It then reads code/value pairs with
' ReadDXFCodes until it meets a code 0, an ENDSEC value or the end of the stream, and keeps each
' code it handles. Last, it writes every stored field back through WriteDXFCodes in a fixed order.
' The caller must already have consumed the entity's own code 0 pair, because the loop stops at
' the first code 0 it reads.
Imports CADAutoSign.ReadDXF_Public

Module ReadDXF_SHAPE
    Private Structure T_SHAPE
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P39 As String
        Dim P40 As String
        Dim P41 As String
        Dim P50 As String
        Dim P51 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Module-level record that InitSHAPE and WriteSHAPE share; it holds one shape at a time and is
    ''' reset on every call.
    ''' </summary>
    Private A_SHAPE As T_SHAPE

    ''' <summary>
    ''' Defaults for codes the source leaves out are all "0" except 230, which is "1", so a missing
    ''' 210/220/230 triple is written as 0,0,1.
    ''' </summary>
    Private Sub InitSHAPE()
        A_SHAPE.P10 = "0"
        A_SHAPE.P20 = "0"
        A_SHAPE.P30 = "0"
        A_SHAPE.P39 = "0"
        A_SHAPE.P40 = "0"
        A_SHAPE.P41 = "0"
        A_SHAPE.P50 = "0"
        A_SHAPE.P51 = "0"
        A_SHAPE.P210 = "0"
        A_SHAPE.P220 = "0"
        A_SHAPE.P230 = "1"

    End Sub

    ''' <summary>
    ''' Returns the pair that stopped the loop (the code 0 of the next entity, or ENDSEC) as a
    ''' two-element array, or an empty string after any runtime error; the return type is Object, so
    ''' callers must tell the two apart.
    ''' </summary>
    Public Function WriteSHAPE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        InitSHAPE()
        ' Đọc mã và giá trị nhóm tiếp theo
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' VB's And does not short-circuit, so CInt runs on every code read; a code that is not an
        ' integer raises an error, which goes to ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            Select Case vText(0)
                Case "6"
                    A_Public.P6 = vText(1)
                Case "8"
                    A_Public.P8 = vText(1)
                Case "48"
                    A_Public.P48 = vText(1)
                Case "60"
                    A_Public.P60 = vText(1)
                Case "62"
                    A_Public.P62 = vText(1)
                Case "67"
                    A_Public.P67 = vText(1)
                Case "370"
                    A_Public.P370 = vText(1)
                Case "420"
                    A_Public.P420 = vText(1)
                Case "430"
                    A_Public.P430 = vText(1)
                Case "440"
                    A_Public.P440 = vText(1)
                Case "10"
                    A_SHAPE.P10 = vText(1)
                Case "20"
                    A_SHAPE.P20 = vText(1)
                Case "30"
                    A_SHAPE.P30 = vText(1)
                Case "39"
                    A_SHAPE.P39 = vText(1)
                Case "40"
                    A_SHAPE.P40 = vText(1)
                Case "41"
                    A_SHAPE.P41 = vText(1)
                Case "50"
                    A_SHAPE.P50 = vText(1)
                Case "51"
                    A_SHAPE.P51 = vText(1)
                Case "210"
                    A_SHAPE.P210 = vText(1)
                Case "220"
                    A_SHAPE.P220 = vText(1)
                Case "230"
                    A_SHAPE.P230 = vText(1)

            End Select
            vText(0) = ReadDXFCodes(sHandle, 0)
            vText(1) = ReadDXFCodes(sHandle, 1)
        End While

        ' Every field is written, even one absent from the source, so a shape with no code 50
        ' still gets 50 with its default "0".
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
        WriteDXFCodes(dHandle, "10", A_SHAPE.P10)
        WriteDXFCodes(dHandle, "20", A_SHAPE.P20)
        WriteDXFCodes(dHandle, "30", A_SHAPE.P30)
        WriteDXFCodes(dHandle, "39", A_SHAPE.P39)
        WriteDXFCodes(dHandle, "40", A_SHAPE.P40)
        WriteDXFCodes(dHandle, "41", A_SHAPE.P41)
        WriteDXFCodes(dHandle, "50", A_SHAPE.P50)
        WriteDXFCodes(dHandle, "51", A_SHAPE.P51)
        WriteDXFCodes(dHandle, "210", A_SHAPE.P210)
        WriteDXFCodes(dHandle, "220", A_SHAPE.P220)
        WriteDXFCodes(dHandle, "230", A_SHAPE.P230)
        'Code của SHAPE
        Return vText

' Anything already written to dHandle before the error stays there.
ErrHandle:
        Return ""
    End Function

End Module
