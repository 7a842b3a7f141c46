''' <summary>
''' Copies one circle entity from a DXF group-code stream to an output stream, filling in any codes
''' the input left out. WriteCIRCLE resets the shared common fields and this module's record, then
''' reads code/value pairs into them until it meets a code 0, an ENDSEC value or the end of the
''' reader. It then writes every field back in a fixed order, so codes absent from the input come
''' out with their defaults. The pair that stopped reading is returned so the caller can continue
''' from it.
''' </summary>
Module ReadDXF_CIRCLE
    ''' <summary>
    ''' Each field holds the raw text for the group code in its name; values are never parsed, so
    ''' they are written back exactly as read.
    ''' </summary>
    Private Structure T_CIRCLE
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P39 As String

        Dim P40 As String

        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    Private A_CIRCLE As T_CIRCLE

    ''' <summary>
    ''' Codes 210, 220 and 230 start as 0, 0, 1, so a circle whose input gives no DXF extrusion
    ''' direction is written along the Z axis.
    ''' </summary>
    Private Sub InitCIRCLE()
        A_CIRCLE.P10 = "0"
        A_CIRCLE.P20 = "0"
        A_CIRCLE.P30 = "0"
        A_CIRCLE.P39 = "0"

        A_CIRCLE.P40 = "0"

        A_CIRCLE.P210 = "0"
        A_CIRCLE.P220 = "0"
        A_CIRCLE.P230 = "1"
    End Sub

    Public Function WriteCIRCLE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim Tmp(1) As String
        On Error GoTo Err_Ex
        InitPublic()
        InitCIRCLE()
        Tmp(0) = ReadDXFCodes(sHandle, 0)
        Tmp(1) = ReadDXFCodes(sHandle, 1)

        ' When a code repeats, its last value wins; codes not listed below are read and dropped.
        While CInt(Tmp(0)) <> 0 And Tmp(1) <> "ENDSEC" And Not sHandle.EndOfStream
            Select Case Tmp(0)
                Case "6"
                    A_Public.P6 = Tmp(1)
                Case "8"
                    A_Public.P8 = Tmp(1)
                Case "48"
                    A_Public.P48 = Tmp(1)
                Case "60"
                    A_Public.P60 = Tmp(1)
                Case "62"
                    A_Public.P62 = Tmp(1)
                Case "67"
                    A_Public.P67 = Tmp(1)
                Case "370"
                    A_Public.P370 = Tmp(1)
                Case "420"
                    A_Public.P420 = Tmp(1)
                Case "430"
                    A_Public.P430 = Tmp(1)

                Case "440"
                    A_Public.P440 = Tmp(1)
                Case "10"
                    A_CIRCLE.P10 = Tmp(1)
                Case "20"
                    A_CIRCLE.P20 = Tmp(1)
                Case "30"
                    A_CIRCLE.P30 = Tmp(1)
                Case "39"
                    A_CIRCLE.P39 = Tmp(1)

                Case "40"
                    A_CIRCLE.P40 = Tmp(1)

                Case "210"
                    A_CIRCLE.P210 = Tmp(1)
                Case "220"
                    A_CIRCLE.P220 = Tmp(1)
                Case "230"
                    A_CIRCLE.P230 = Tmp(1)
            End Select
            Tmp(0) = ReadDXFCodes(sHandle, 0)
            Tmp(1) = ReadDXFCodes(sHandle, 1)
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
        WriteDXFCodes(dHandle, "10", A_CIRCLE.P10)
        WriteDXFCodes(dHandle, "20", A_CIRCLE.P20)
        WriteDXFCodes(dHandle, "30", A_CIRCLE.P30)
        WriteDXFCodes(dHandle, "39", A_CIRCLE.P39)

        WriteDXFCodes(dHandle, "40", A_CIRCLE.P40)

        WriteDXFCodes(dHandle, "210", A_CIRCLE.P210)
        WriteDXFCodes(dHandle, "220", A_CIRCLE.P220)
        WriteDXFCodes(dHandle, "230", A_CIRCLE.P230)

        Return Tmp
' A non-numeric code makes CInt throw and lands here before any write, so nothing is output for
' this entity and the caller gets an empty string instead of the pair.
Err_Ex:
        Return ""
    End Function

End Module
