''' <summary>
''' Copies one ellipse entity from a DXF group-code stream to an output stream. WriteELLIPSE resets
''' the shared common fields and this module's record, then reads code/value pairs until it meets a
''' code 0, an ENDSEC value or the end of the reader, keeping the last value of each handled code.
''' It then writes all common codes and 10, 11, 20, 21, 30, 31, 40–42 and 210–230 in that order. The
''' pair that stopped reading is returned for the caller to continue from.
''' </summary>
Module ReadDXF_ELLIPSE
    Private Structure T_ELLIPSE
        Dim P10 As String
        Dim P11 As String
        Dim P20 As String
        Dim P21 As String
        Dim P30 As String
        Dim P31 As String

        Dim P40 As String
        Dim P41 As String
        Dim P42 As String

        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Shared by every call; InitELLIPSE must run before each read so an ellipse lacking a code
    ''' does not inherit that code's value from the one before.
    ''' </summary>
    Private A_ELLIPSE As T_ELLIPSE

    ''' <summary>
    ''' Every code starts at "0" except 230 at "1", giving a 0, 0, 1 extrusion direction. Codes 40,
    ''' 41 and 42 also fall back to "0" when absent, and that zero is written out.
    ''' </summary>
    Private Sub InitELLIPSE()
        A_ELLIPSE.P10 = "0"
        A_ELLIPSE.P11 = "0"
        A_ELLIPSE.P20 = "0"
        A_ELLIPSE.P21 = "0"
        A_ELLIPSE.P30 = "0"
        A_ELLIPSE.P31 = "0"

        A_ELLIPSE.P40 = "0"
        A_ELLIPSE.P41 = "0"
        A_ELLIPSE.P42 = "0"

        A_ELLIPSE.P210 = "0"
        A_ELLIPSE.P220 = "0"
        A_ELLIPSE.P230 = "1"
    End Sub

    Public Function WriteELLIPSE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim Tmp(1) As String
        On Error GoTo Err_Ex
        InitPublic()
        InitELLIPSE()
        Tmp(0) = ReadDXFCodes(sHandle, 0)
        Tmp(1) = ReadDXFCodes(sHandle, 1)

        ' Example: the pairs 10/0, 20/0, 11/5, 21/0, 40/0.5 and 0/ENDSEC fill those five fields,
        ' and reading stops because the code is 0. The output then carries 30 = 0, 31 = 0, 41 = 0
        ' and 42 = 0 from the defaults.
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
                    A_ELLIPSE.P10 = Tmp(1)
                Case "11"
                    A_ELLIPSE.P11 = Tmp(1)
                Case "20"
                    A_ELLIPSE.P20 = Tmp(1)
                Case "21"
                    A_ELLIPSE.P21 = Tmp(1)
                Case "30"
                    A_ELLIPSE.P30 = Tmp(1)
                Case "31"
                    A_ELLIPSE.P31 = Tmp(1)

                Case "40"
                    A_ELLIPSE.P40 = Tmp(1)
                Case "41"
                    A_ELLIPSE.P41 = Tmp(1)
                Case "42"
                    A_ELLIPSE.P42 = Tmp(1)

                Case "210"
                    A_ELLIPSE.P210 = Tmp(1)
                Case "220"
                    A_ELLIPSE.P220 = Tmp(1)
                Case "230"
                    A_ELLIPSE.P230 = Tmp(1)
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

        WriteDXFCodes(dHandle, "10", A_ELLIPSE.P10)
        WriteDXFCodes(dHandle, "11", A_ELLIPSE.P11)
        WriteDXFCodes(dHandle, "20", A_ELLIPSE.P20)
        WriteDXFCodes(dHandle, "21", A_ELLIPSE.P21)
        WriteDXFCodes(dHandle, "30", A_ELLIPSE.P30)
        WriteDXFCodes(dHandle, "31", A_ELLIPSE.P31)

        WriteDXFCodes(dHandle, "40", A_ELLIPSE.P40)
        WriteDXFCodes(dHandle, "41", A_ELLIPSE.P41)
        WriteDXFCodes(dHandle, "42", A_ELLIPSE.P42)

        WriteDXFCodes(dHandle, "210", A_ELLIPSE.P210)
        WriteDXFCodes(dHandle, "220", A_ELLIPSE.P220)
        WriteDXFCodes(dHandle, "230", A_ELLIPSE.P230)

        ' On success the caller gets the two-element array, in the example above {"0", "ENDSEC"};
        ' on any error it gets the empty string from Err_Ex.
        Return Tmp
Err_Ex:
        Return ""
    End Function

End Module
