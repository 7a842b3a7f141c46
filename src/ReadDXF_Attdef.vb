' Copies one ATTDEF entity from the DXF input to the output with the same read-then-write pattern
' as WriteARC, over a larger field set. Values collect in the module-level A_ATTDEF and A_Public,
' which InitPublic and InitATTDEF must reset before reading. Every listed code is then written
' back in one fixed sequence, with defaults for absent codes, and unlisted codes are dropped. The
' function returns the pair that ended the entity.
Imports System.IO

Module ReadDXF_ATTDEF

    ''' <summary>
    ''' Adds text codes 1 to 3, a second point in 11/21/31, code 41 and the integer codes 70 to 74
    ''' to the arc's field set, all kept as raw strings.
    ''' </summary>
    Private Structure T_ATTDEF
        Dim P1 As String
        Dim P2 As String
        Dim P3 As String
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
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
        Dim P74 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    Dim A_ATTDEF As T_ATTDEF

    Private Sub InitATTDEF()
        ' Text codes start empty, so a definition lacking them still gets codes 1, 2 and 3 in the
        ' output with empty values.
        A_ATTDEF.P1 = ""
        A_ATTDEF.P2 = ""
        A_ATTDEF.P3 = ""
        A_ATTDEF.P10 = "0"
        A_ATTDEF.P11 = "0"
        A_ATTDEF.P20 = "0"
        A_ATTDEF.P21 = "0"
        A_ATTDEF.P30 = "0"
        A_ATTDEF.P31 = "0"
        A_ATTDEF.P39 = "0"
        A_ATTDEF.P40 = "0"
        ' P41 and P230 are the only fields defaulting to "1"; every other numeric field defaults
        ' to "0".
        A_ATTDEF.P41 = "1"
        A_ATTDEF.P50 = "0"
        A_ATTDEF.P51 = "0"
        A_ATTDEF.P70 = "0"
        A_ATTDEF.P71 = "0"
        A_ATTDEF.P72 = "0"
        A_ATTDEF.P73 = "0"
        A_ATTDEF.P74 = "0"
        A_ATTDEF.P210 = "0"
        A_ATTDEF.P220 = "0"
        A_ATTDEF.P230 = "1"

    End Sub

    Public Function WriteATTDEF(ByVal sHandle As StreamReader, ByVal dHandle As StreamWriter)
        Dim temp() As String
        WriteATTDEF = ""
        ' On a runtime error the function ends at DXFerror and returns the "" assigned just above
        ' instead of a pair.
        On Error GoTo DXFerror
        ReDim temp(1)
        ' Both resets must come before the first read, or A_Public and A_ATTDEF keep the previous
        ' entity's values.
        Call InitPublic()
        Call InitATTDEF()

        '   开始读取一个ATTDEF对象的信息.错误的DXF数据可能引起无限循环.
        '	暂时估计到以下情况:
        '	1、没有遇到定点组码而遇到了文件尾。
        '	2、结构错误，出现了另一个实体起始组码(0)，而ATTDEF本身没有结束。    

        temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
        temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        ' Stops on code 0, an "ENDSEC" value or end of stream, and the stopping pair is neither
        ' stored nor written. A non-numeric code makes CInt throw.
        Do While (CInt(temp(0)) <> 0) And (temp(1) <> "ENDSEC") And Not sHandle.EndOfStream()
            ' Matches the code string exactly as ReadDXFCodes returned it. Unlisted codes fall
            ' through and are lost.
            Select Case temp(0)
                Case "6"
                    A_Public.P6 = temp(1)
                Case "8"
                    A_Public.P8 = temp(1)
                Case "48"
                    A_Public.P48 = temp(1)
                Case "60"
                    A_Public.P60 = temp(1)
                Case "62"
                    A_Public.P62 = temp(1)
                Case "67"
                    A_Public.P67 = temp(1)
                Case "370"
                    A_Public.P370 = temp(1)
                Case "420"
                    A_Public.P420 = temp(1)
                Case "430"
                    A_Public.P430 = temp(1)
                Case "440"
                    A_Public.P440 = temp(1)
                Case "1"
                    A_ATTDEF.P1 = temp(1)
                Case "2"
                    A_ATTDEF.P2 = temp(1)
                Case "3"
                    A_ATTDEF.P3 = temp(1)
                Case "10"
                    A_ATTDEF.P10 = temp(1)
                Case "11"
                    A_ATTDEF.P11 = temp(1)
                Case "20"
                    A_ATTDEF.P20 = temp(1)
                Case "21"
                    A_ATTDEF.P21 = temp(1)
                Case "30"
                    A_ATTDEF.P30 = temp(1)
                Case "31"
                    A_ATTDEF.P31 = temp(1)
                Case "39"
                    A_ATTDEF.P39 = temp(1)
                Case "40"
                    A_ATTDEF.P40 = temp(1)
                Case "41"
                    A_ATTDEF.P41 = temp(1)
                Case "50"
                    A_ATTDEF.P50 = temp(1)
                Case "51"
                    A_ATTDEF.P51 = temp(1)
                Case "70"
                    A_ATTDEF.P70 = temp(1)
                Case "71"
                    A_ATTDEF.P71 = temp(1)
                Case "72"
                    A_ATTDEF.P72 = temp(1)
                Case "73"
                    A_ATTDEF.P73 = temp(1)
                Case "74"
                    A_ATTDEF.P74 = temp(1)
                Case "210"
                    A_ATTDEF.P210 = temp(1)
                Case "220"
                    A_ATTDEF.P220 = temp(1)
                Case "230"
                    A_ATTDEF.P230 = temp(1)
            End Select
            ' Reading the next pair at the end of the body gives the loop test a fresh pair each
            ' time, including the one that ends the entity.
            temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
            temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        Loop
        ' The common fields from A_Public go out first, then the definition's own fields.
        Call WriteDXFCodes(dHandle, "6", A_Public.P6)
        Call WriteDXFCodes(dHandle, "8", A_Public.P8)
        Call WriteDXFCodes(dHandle, "48", A_Public.P48)
        Call WriteDXFCodes(dHandle, "60", A_Public.P60)
        Call WriteDXFCodes(dHandle, "62", A_Public.P62)
        Call WriteDXFCodes(dHandle, "67", A_Public.P67)
        Call WriteDXFCodes(dHandle, "370", A_Public.P370)
        Call WriteDXFCodes(dHandle, "420", A_Public.P420)
        Call WriteDXFCodes(dHandle, "430", A_Public.P430)
        Call WriteDXFCodes(dHandle, "440", A_Public.P440)

        ' Output order is fixed here: 1, 2, 3, then the coordinates interleaved as 10, 11, 20, 21,
        ' 30, 31, whatever order the input used.
        Call WriteDXFCodes(dHandle, "1", A_ATTDEF.P1)
        Call WriteDXFCodes(dHandle, "2", A_ATTDEF.P2)
        Call WriteDXFCodes(dHandle, "3", A_ATTDEF.P3)
        Call WriteDXFCodes(dHandle, "10", A_ATTDEF.P10)
        Call WriteDXFCodes(dHandle, "11", A_ATTDEF.P11)
        Call WriteDXFCodes(dHandle, "20", A_ATTDEF.P20)
        Call WriteDXFCodes(dHandle, "21", A_ATTDEF.P21)
        Call WriteDXFCodes(dHandle, "30", A_ATTDEF.P30)
        Call WriteDXFCodes(dHandle, "31", A_ATTDEF.P31)
        Call WriteDXFCodes(dHandle, "39", A_ATTDEF.P39)
        Call WriteDXFCodes(dHandle, "40", A_ATTDEF.P40)
        Call WriteDXFCodes(dHandle, "41", A_ATTDEF.P41)
        Call WriteDXFCodes(dHandle, "50", A_ATTDEF.P50)
        Call WriteDXFCodes(dHandle, "51", A_ATTDEF.P51)
        Call WriteDXFCodes(dHandle, "70", A_ATTDEF.P70)
        Call WriteDXFCodes(dHandle, "71", A_ATTDEF.P71)
        Call WriteDXFCodes(dHandle, "72", A_ATTDEF.P72)
        Call WriteDXFCodes(dHandle, "73", A_ATTDEF.P73)
        Call WriteDXFCodes(dHandle, "74", A_ATTDEF.P74)

        ' Absent extrusion codes come out as 0, 0, 1, taken from InitATTDEF.
        Call WriteDXFCodes(dHandle, "210", A_ATTDEF.P210)
        Call WriteDXFCodes(dHandle, "220", A_ATTDEF.P220)
        Call WriteDXFCodes(dHandle, "230", A_ATTDEF.P230)

        ' The caller receives the ending pair, for example code "0" with the next entity's name.
        Return temp
DXFerror:
    End Function

End Module
