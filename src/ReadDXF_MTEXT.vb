''' <summary>
''' Copies one MTEXT entity from a DXF reader to a writer. Each function reads group-code/value line
''' pairs until the next code 0, ENDSEC or end of stream, keeps the listed codes in A_Public and the
''' module-level A_MTEXT, and writes them back in a fixed order with defaults for absent codes. Both
''' functions reset that shared state with InitPublic and InitMTEXT at entry, so no values carry
''' over from the previous entity. WriteMTEXT122 keeps the text of codes 1 and 3, while WriteMTEXT
''' writes a code 1 text fetched from CADBatchSignClass.GetMText by the code 5 value.
''' </summary>
Module ReadDXF_MTEXT
    ''' <summary>
    ''' Every value is held as the raw text read, so numbers go back out in the source's own format.
    ''' Each field is named after its group code, and only WriteMTEXT fills P5.
    ''' </summary>
    Private Structure T_MTEXT
        Dim P1 As String
        Dim P3 As String
        Dim P5 As String
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P40 As String
        Dim P41 As String
        Dim P44 As String
        Dim P50 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
    End Structure
    Private A_MTEXT As T_MTEXT
    ''' <summary>
    ''' Text fields start as "" and numeric ones as "0", so a code missing from the source is still
    ''' written, with that default.
    ''' </summary>
    Private Sub InitMTEXT()
        A_MTEXT.P1 = ""
        A_MTEXT.P3 = ""
        A_MTEXT.P5 = ""
        A_MTEXT.P10 = "0"
        A_MTEXT.P20 = "0"
        A_MTEXT.P30 = "0"
        A_MTEXT.P40 = "0"
        A_MTEXT.P41 = "0"
        A_MTEXT.P44 = "0"
        A_MTEXT.P50 = "0"
        A_MTEXT.P71 = "0"
        A_MTEXT.P72 = "0"
        A_MTEXT.P73 = "0"
    End Sub

    ''' <summary>
    ''' The reader must stand just after the entity's opening code 0 pair, or the loop stops at
    ''' once. A non-numeric code makes CInt fail, and that or any other error jumps to label 100.
    ''' The function then returns "" instead of the pair array, possibly after part of the entity
    ''' was written.
    ''' </summary>
    Public Function WriteMTEXT122(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        On Error GoTo 100
        Dim Data(1) As String

        InitPublic()
        InitMTEXT()

        Data(0) = ReadDXFCodes(sHandle, 0)
        Data(1) = ReadDXFCodes(sHandle, 1)

        ' With pairs 8/Walls, 10/2.5, 999/x, 0/TEXT, the loop stores P8 and P10 and drops 999
        ' because no Case matches. It stops on 0, leaving Data as 0 and TEXT for the return. A
        ' repeated code other than 3 keeps its last value.
        While CInt(Data(0)) <> 0 And Data(1) <> "ENDSEC" And sHandle.EndOfStream = False

            Select Case Data(0)
                Case "6" : A_Public.P6 = Data(1)
                Case "8" : A_Public.P8 = Data(1)
                Case "48" : A_Public.P48 = Data(1)
                Case "60" : A_Public.P60 = Data(1)
                Case "62" : A_Public.P62 = Data(1)
                Case "67" : A_Public.P67 = Data(1)
                Case "370" : A_Public.P370 = Data(1)
                Case "420" : A_Public.P420 = Data(1)
                Case "430" : A_Public.P430 = Data(1)
                Case "440" : A_Public.P440 = Data(1)

                ' Only this function reads code 1, and it passes the value through ConvertString
                ' before storing it.
                Case "1" : A_MTEXT.P1 = ConvertString(Data(1))
                ' Code 3 may repeat. The chunks are joined in file order and written back as one
                ' code 3, before the code 1 that ends the text.
                Case "3" : A_MTEXT.P3 = A_MTEXT.P3 & Data(1)
                Case "10" : A_MTEXT.P10 = Data(1)
                Case "20" : A_MTEXT.P20 = Data(1)
                Case "30" : A_MTEXT.P30 = Data(1)
                Case "40" : A_MTEXT.P40 = Data(1)
                Case "41" : A_MTEXT.P41 = Data(1)
                Case "44" : A_MTEXT.P44 = Data(1)
                Case "50" : A_MTEXT.P50 = Data(1)
                Case "71" : A_MTEXT.P71 = Data(1)
                Case "72" : A_MTEXT.P72 = Data(1)
                Case "73" : A_MTEXT.P73 = Data(1)
            End Select

            Data(0) = ReadDXFCodes(sHandle, 0)
            Data(1) = ReadDXFCodes(sHandle, 1)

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

        ' P3 is passed on even when no code 3 was read, and then it holds its initial value.
        WriteDXFCodes(dHandle, "3", A_MTEXT.P3)
        WriteDXFCodes(dHandle, "1", A_MTEXT.P1)
        WriteDXFCodes(dHandle, "10", A_MTEXT.P10)
        WriteDXFCodes(dHandle, "20", A_MTEXT.P20)
        WriteDXFCodes(dHandle, "30", A_MTEXT.P30)
        WriteDXFCodes(dHandle, "40", A_MTEXT.P40)
        WriteDXFCodes(dHandle, "41", A_MTEXT.P41)
        WriteDXFCodes(dHandle, "44", A_MTEXT.P44)
        WriteDXFCodes(dHandle, "50", A_MTEXT.P50)
        WriteDXFCodes(dHandle, "71", A_MTEXT.P71)
        WriteDXFCodes(dHandle, "72", A_MTEXT.P72)
        WriteDXFCodes(dHandle, "73", A_MTEXT.P73)

        Return Data
100:
        Return ""
    End Function
    ''' <summary>
    ''' Runs the same read loop as WriteMTEXT122, but codes 1 and 3 match no Case here and are
    ''' dropped, while code 5 is kept instead.
    ''' </summary>
    Public Function WriteMTEXT(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        On Error GoTo 100
        Dim Data(1) As String

        InitPublic()
        InitMTEXT()

        Data(0) = ReadDXFCodes(sHandle, 0)
        Data(1) = ReadDXFCodes(sHandle, 1)

        While CInt(Data(0)) <> 0 And Data(1) <> "ENDSEC" And sHandle.EndOfStream = False

            Select Case Data(0)
                Case "6" : A_Public.P6 = Data(1)
                Case "8" : A_Public.P8 = Data(1)
                Case "48" : A_Public.P48 = Data(1)
                Case "60" : A_Public.P60 = Data(1)
                Case "62" : A_Public.P62 = Data(1)
                Case "67" : A_Public.P67 = Data(1)
                Case "370" : A_Public.P370 = Data(1)
                Case "420" : A_Public.P420 = Data(1)
                Case "430" : A_Public.P430 = Data(1)
                Case "440" : A_Public.P440 = Data(1)

                Case "5" : A_MTEXT.P5 = Data(1)
                Case "10" : A_MTEXT.P10 = Data(1)
                Case "20" : A_MTEXT.P20 = Data(1)
                Case "30" : A_MTEXT.P30 = Data(1)
                Case "40" : A_MTEXT.P40 = Data(1)
                Case "41" : A_MTEXT.P41 = Data(1)
                Case "44" : A_MTEXT.P44 = Data(1)
                Case "50" : A_MTEXT.P50 = Data(1)
                Case "71" : A_MTEXT.P71 = Data(1)
                Case "72" : A_MTEXT.P72 = Data(1)
                Case "73" : A_MTEXT.P73 = Data(1)
            End Select

            Data(0) = ReadDXFCodes(sHandle, 0)
            Data(1) = ReadDXFCodes(sHandle, 1)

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

        ' The output text comes only from GetMText keyed by the code 5 value. With no code 5, P1
        ' keeps its initial "" and code 1 is written with it. Codes 3 and 5 themselves are never
        ' written.
        If A_MTEXT.P5 <> "" Then A_MTEXT.P1 = CADBatchSignClass.GetMText(A_MTEXT.P5)

        WriteDXFCodes(dHandle, "1", A_MTEXT.P1)
        WriteDXFCodes(dHandle, "10", A_MTEXT.P10)
        WriteDXFCodes(dHandle, "20", A_MTEXT.P20)
        WriteDXFCodes(dHandle, "30", A_MTEXT.P30)
        WriteDXFCodes(dHandle, "40", A_MTEXT.P40)
        WriteDXFCodes(dHandle, "41", A_MTEXT.P41)
        WriteDXFCodes(dHandle, "44", A_MTEXT.P44)
        WriteDXFCodes(dHandle, "50", A_MTEXT.P50)
        WriteDXFCodes(dHandle, "71", A_MTEXT.P71)
        WriteDXFCodes(dHandle, "72", A_MTEXT.P72)
        WriteDXFCodes(dHandle, "73", A_MTEXT.P73)

        Return Data
100:
        Return ""
    End Function
End Module
