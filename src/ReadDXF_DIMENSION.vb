''' <summary>
''' Copies one dimension entity from a DXF group-code stream to an output stream, with every
''' supported code present. WriteDIMENSION clears the shared common fields (InitPublic) and this
''' module's record, then consumes code/value pairs until it meets a code 0, an ENDSEC value or the
''' end of the reader. It then writes the common codes followed by 1, 10–16, 20–26, 30–36, 40, 41,
''' 50–53, 70–72 and 210–230. It returns the pair that ended the read, which belongs to the next
''' entity or section.
''' </summary>
Module ReadDXF_DIMENSION
    ''' <summary>
    ''' One string per handled group code, named after it; the text is stored and rewritten
    ''' verbatim, so the input's number formatting is kept.
    ''' </summary>
    Private Structure T_DIMENSION
        Dim P1 As String
        Dim P10 As String
        Dim P11 As String
        Dim P12 As String
        Dim P13 As String
        Dim P14 As String
        Dim P15 As String
        Dim P16 As String
        Dim P20 As String
        Dim P21 As String
        Dim P22 As String
        Dim P23 As String
        Dim P24 As String
        Dim P25 As String
        Dim P26 As String
        Dim P30 As String
        Dim P31 As String
        Dim P32 As String
        Dim P33 As String
        Dim P34 As String
        Dim P35 As String
        Dim P36 As String
        Dim P40 As String
        Dim P41 As String
        Dim P50 As String
        Dim P51 As String
        Dim P52 As String
        Dim P53 As String
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Module-wide and reused for every dimension, so InitDIMENSION must run before each read;
    ''' otherwise a code missing from one entity would inherit the previous entity's value.
    ''' </summary>
    Private A_DIMENSION As T_DIMENSION

    ''' <summary>
    ''' Code 1 starts empty, 41 starts at "1" and every other code at "0", with 210/220/230 set to
    ''' 0, 0, 1 for a Z-axis extrusion. Because all codes are written later, these defaults reach
    ''' the output, for example as an empty code 1 value.
    ''' </summary>
    Private Sub InitDIMENSION()
        A_DIMENSION.P1 = ""
        A_DIMENSION.P10 = "0"
        A_DIMENSION.P11 = "0"
        A_DIMENSION.P12 = "0"
        A_DIMENSION.P13 = "0"
        A_DIMENSION.P14 = "0"
        A_DIMENSION.P15 = "0"
        A_DIMENSION.P16 = "0"
        A_DIMENSION.P20 = "0"
        A_DIMENSION.P21 = "0"
        A_DIMENSION.P22 = "0"
        A_DIMENSION.P23 = "0"
        A_DIMENSION.P24 = "0"
        A_DIMENSION.P25 = "0"
        A_DIMENSION.P26 = "0"
        A_DIMENSION.P30 = "0"
        A_DIMENSION.P31 = "0"
        A_DIMENSION.P32 = "0"
        A_DIMENSION.P33 = "0"
        A_DIMENSION.P34 = "0"
        A_DIMENSION.P35 = "0"
        A_DIMENSION.P36 = "0"
        A_DIMENSION.P40 = "0"
        A_DIMENSION.P41 = "1"
        A_DIMENSION.P50 = "0"
        A_DIMENSION.P51 = "0"
        A_DIMENSION.P52 = "0"
        A_DIMENSION.P53 = "0"
        A_DIMENSION.P70 = "0"
        A_DIMENSION.P71 = "0"
        A_DIMENSION.P72 = "0"
        A_DIMENSION.P210 = "0"
        A_DIMENSION.P220 = "0"
        A_DIMENSION.P230 = "1"
    End Sub

    ''' <summary>
    ''' With no As clause the function returns Object: a two-element String array on success or an
    ''' empty String on error, and callers must tell the two apart.
    ''' </summary>
    Public Function WriteDIMENSION(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim Tmp(1) As String
        On Error GoTo Err_Ex
        InitPublic()
        InitDIMENSION()
        ' The first pair is read before the loop so the loop test can see it; each pass then
        ' stores one pair and reads the next at the bottom.
        Tmp(0) = ReadDXFCodes(sHandle, 0)
        Tmp(1) = ReadDXFCodes(sHandle, 1)

        ' The stop test converts the code with CInt, while Select Case below compares the code
        ' text exactly. And does not short-circuit, so CInt runs on every pass, even when ENDSEC
        ' or end of stream already decides the result.
        While CInt(Tmp(0)) <> 0 And Tmp(1) <> "ENDSEC" And Not sHandle.EndOfStream
            ' Example: the pairs 8/DIM, 10/1.5, 10/2.0, 999/x and 0/LINE store P8 = DIM and P10 =
            ' 2.0, since the later duplicate wins. Code 999 is skipped as unhandled, and reading
            ' stops at 0/LINE, which is returned without being stored.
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
                Case "1"
                    A_DIMENSION.P1 = Tmp(1)
                Case "10"
                    A_DIMENSION.P10 = Tmp(1)
                Case "11"
                    A_DIMENSION.P11 = Tmp(1)
                Case "12"
                    A_DIMENSION.P12 = Tmp(1)
                Case "13"
                    A_DIMENSION.P13 = Tmp(1)
                Case "14"
                    A_DIMENSION.P14 = Tmp(1)
                Case "15"
                    A_DIMENSION.P15 = Tmp(1)
                Case "16"
                    A_DIMENSION.P16 = Tmp(1)
                Case "20"
                    A_DIMENSION.P20 = Tmp(1)
                Case "21"
                    A_DIMENSION.P21 = Tmp(1)
                Case "22"
                    A_DIMENSION.P22 = Tmp(1)
                Case "23"
                    A_DIMENSION.P23 = Tmp(1)
                Case "24"
                    A_DIMENSION.P24 = Tmp(1)
                Case "25"
                    A_DIMENSION.P25 = Tmp(1)
                Case "26"
                    A_DIMENSION.P26 = Tmp(1)
                Case "30"
                    A_DIMENSION.P30 = Tmp(1)
                Case "31"
                    A_DIMENSION.P31 = Tmp(1)
                Case "32"
                    A_DIMENSION.P32 = Tmp(1)
                Case "33"
                    A_DIMENSION.P33 = Tmp(1)
                Case "34"
                    A_DIMENSION.P34 = Tmp(1)
                Case "35"
                    A_DIMENSION.P35 = Tmp(1)
                Case "36"
                    A_DIMENSION.P36 = Tmp(1)
                Case "40"
                    A_DIMENSION.P40 = Tmp(1)
                Case "41"
                    A_DIMENSION.P41 = Tmp(1)
                Case "50"
                    A_DIMENSION.P50 = Tmp(1)
                Case "51"
                    A_DIMENSION.P51 = Tmp(1)
                Case "52"
                    A_DIMENSION.P52 = Tmp(1)
                Case "53"
                    A_DIMENSION.P53 = Tmp(1)
                Case "70"
                    A_DIMENSION.P70 = Tmp(1)
                Case "71"
                    A_DIMENSION.P71 = Tmp(1)
                Case "72"
                    A_DIMENSION.P72 = Tmp(1)
                Case "210"
                    A_DIMENSION.P210 = Tmp(1)
                Case "220"
                    A_DIMENSION.P220 = Tmp(1)
                Case "230"
                    A_DIMENSION.P230 = Tmp(1)
            End Select
            Tmp(0) = ReadDXFCodes(sHandle, 0)
            Tmp(1) = ReadDXFCodes(sHandle, 1)
        End While

        ' Output order is fixed and does not follow input order: common codes first, then the
        ' dimension codes in ascending order, each written even if the input never had it.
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
        WriteDXFCodes(dHandle, "1", A_DIMENSION.P1)
        WriteDXFCodes(dHandle, "10", A_DIMENSION.P10)
        WriteDXFCodes(dHandle, "11", A_DIMENSION.P11)
        WriteDXFCodes(dHandle, "12", A_DIMENSION.P12)
        WriteDXFCodes(dHandle, "13", A_DIMENSION.P13)
        WriteDXFCodes(dHandle, "14", A_DIMENSION.P14)
        WriteDXFCodes(dHandle, "15", A_DIMENSION.P15)
        WriteDXFCodes(dHandle, "16", A_DIMENSION.P16)
        WriteDXFCodes(dHandle, "20", A_DIMENSION.P20)
        WriteDXFCodes(dHandle, "21", A_DIMENSION.P21)

        WriteDXFCodes(dHandle, "22", A_DIMENSION.P22)
        WriteDXFCodes(dHandle, "23", A_DIMENSION.P23)
        WriteDXFCodes(dHandle, "24", A_DIMENSION.P24)
        WriteDXFCodes(dHandle, "25", A_DIMENSION.P25)
        WriteDXFCodes(dHandle, "26", A_DIMENSION.P26)
        WriteDXFCodes(dHandle, "30", A_DIMENSION.P30)
        WriteDXFCodes(dHandle, "31", A_DIMENSION.P31)

        WriteDXFCodes(dHandle, "32", A_DIMENSION.P32)
        WriteDXFCodes(dHandle, "33", A_DIMENSION.P33)
        WriteDXFCodes(dHandle, "34", A_DIMENSION.P34)
        WriteDXFCodes(dHandle, "35", A_DIMENSION.P35)
        WriteDXFCodes(dHandle, "36", A_DIMENSION.P36)
        WriteDXFCodes(dHandle, "40", A_DIMENSION.P40)
        WriteDXFCodes(dHandle, "41", A_DIMENSION.P41)

        WriteDXFCodes(dHandle, "50", A_DIMENSION.P50)
        WriteDXFCodes(dHandle, "51", A_DIMENSION.P51)
        WriteDXFCodes(dHandle, "52", A_DIMENSION.P52)
        WriteDXFCodes(dHandle, "53", A_DIMENSION.P53)

        WriteDXFCodes(dHandle, "70", A_DIMENSION.P70)
        WriteDXFCodes(dHandle, "71", A_DIMENSION.P71)
        WriteDXFCodes(dHandle, "72", A_DIMENSION.P72)

        WriteDXFCodes(dHandle, "210", A_DIMENSION.P210)
        WriteDXFCodes(dHandle, "220", A_DIMENSION.P220)
        WriteDXFCodes(dHandle, "230", A_DIMENSION.P230)

        ' Returning the unconsumed pair lets the caller dispatch the next entity without rereading
        ' the stream.
        Return Tmp
' Reached when CInt meets a non-numeric code or any call raises an error. An error inside the loop
' means nothing is written for this entity; one in the write block leaves the codes written so
' far.
Err_Ex:
        Return ""
    End Function

End Module
