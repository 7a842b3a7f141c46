' Copies one ATTRIB entity from the DXF input to the output. It reads every pair before writing
' anything, so the layer and tag are both known when the filtering rules run. On the layer 签署, an
' attribute whose tag begins with DATE is dropped entirely. One whose tag is REVISION is written
' with its own fields reset to defaults, while the common fields keep their read values. Any other
' attribute is copied the way WriteATTDEF copies a definition, without code 3.
Imports System.IO

Module ReadDXF_ATTRIB

    ''' <summary>
    ''' Same fields as the ATTDEF structure, except that there is no code 3.
    ''' </summary>
    Private Structure T_ATTRIB
        Dim P1 As String
        Dim P2 As String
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

    ''' <summary>
    ''' Shared by every call and overwritten in place by the REVISION rule below.
    ''' </summary>
    Dim A_ATTRIB As T_ATTRIB

    Private Sub InitATTRIB()
        ' The REVISION branch repeats these defaults field for field, so a change to one list
        ' belongs in the other too.
        A_ATTRIB.P1 = ""
        A_ATTRIB.P2 = ""
        A_ATTRIB.P10 = "0"
        A_ATTRIB.P11 = "0"
        A_ATTRIB.P20 = "0"
        A_ATTRIB.P21 = "0"
        A_ATTRIB.P30 = "0"
        A_ATTRIB.P31 = "0"
        A_ATTRIB.P39 = "0"
        A_ATTRIB.P40 = "0"
        A_ATTRIB.P41 = "1"
        A_ATTRIB.P50 = "0"
        A_ATTRIB.P51 = "0"
        A_ATTRIB.P70 = "0"
        A_ATTRIB.P71 = "0"
        A_ATTRIB.P72 = "0"
        A_ATTRIB.P73 = "0"
        A_ATTRIB.P74 = "0"
        A_ATTRIB.P210 = "0"
        A_ATTRIB.P220 = "0"
        A_ATTRIB.P230 = "1"

    End Sub

    ''' <summary>
    ''' Copies one attribute unless the signature-layer rules below drop or blank it. Returns the
    ''' pair that ended the entity, also when a date attribute is dropped, or "" on a runtime error.
    ''' </summary>
    Public Function WriteATTRIB(ByVal sHandle As StreamReader, ByVal dHandle As StreamWriter)
        Dim temp() As String
        WriteATTRIB = ""
        ' A failure anywhere, including in the filtering below, lands on DXFerror with the ""
        ' result.
        On Error GoTo DXFerror
        ReDim temp(1)
        ' Both resets run before reading, because A_Public and A_ATTRIB persist between entities.
        Call InitPublic()
        Call InitATTRIB()

        '   开始读取一个ATTRIB对象的信息.错误的DXF数据可能引起无限循环.
        '	暂时估计到以下情况:
        '	1、没有遇到定点组码而遇到了文件尾。
        '	2、结构错误，出现了另一个实体起始组码(0)，而ATTRIB本身没有结束。    

        temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
        temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        ' Exits on code 0, "ENDSEC" or end of stream. The exiting pair stays in temp for the
        ' caller but is never copied into the fields, so it cannot affect the layer or tag tests.
        Do While (CInt(temp(0)) <> 0) And (temp(1) <> "ENDSEC") And Not sHandle.EndOfStream()
            ' When a code repeats, the last value wins. This matters for codes 2 and 8, which the
            ' rules below read.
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
                    A_ATTRIB.P1 = temp(1)
                Case "2"
                    A_ATTRIB.P2 = temp(1)
                Case "10"
                    A_ATTRIB.P10 = temp(1)
                Case "11"
                    A_ATTRIB.P11 = temp(1)
                Case "20"
                    A_ATTRIB.P20 = temp(1)
                Case "21"
                    A_ATTRIB.P21 = temp(1)
                Case "30"
                    A_ATTRIB.P30 = temp(1)
                Case "31"
                    A_ATTRIB.P31 = temp(1)
                Case "39"
                    A_ATTRIB.P39 = temp(1)
                Case "40"
                    A_ATTRIB.P40 = temp(1)
                Case "41"
                    A_ATTRIB.P41 = temp(1)
                Case "50"
                    A_ATTRIB.P50 = temp(1)
                Case "51"
                    A_ATTRIB.P51 = temp(1)
                Case "70"
                    A_ATTRIB.P70 = temp(1)
                Case "71"
                    A_ATTRIB.P71 = temp(1)
                Case "72"
                    A_ATTRIB.P72 = temp(1)
                Case "73"
                    A_ATTRIB.P73 = temp(1)
                Case "74"
                    A_ATTRIB.P74 = temp(1)
                Case "210"
                    A_ATTRIB.P210 = temp(1)
                Case "220"
                    A_ATTRIB.P220 = temp(1)
                Case "230"
                    A_ATTRIB.P230 = temp(1)
            End Select
            temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
            temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        Loop

        ' On the signature layer (签署), a tag that begins with DATE after trimming and upper-casing
        ' is dropped. Nothing is written, and the caller still gets the ending pair.
        ' "Date_Sign" and " date" match; "UPDATE" does not.
        If Left(UCase(Trim(A_ATTRIB.P2)), 4) = "DATE" And UCase(Trim(A_Public.P8)) = "签署" Then  '删除日期
            Return temp
        End If

        ' Unlike the DATE test, this is a whole-string match after trimming: " revision" matches,
        ' "REVISIONS" does not. UCase leaves 签署 unchanged, so only surrounding spaces are
        ' tolerated on the layer name.
        If UCase(Trim(A_ATTRIB.P2)) = "REVISION" And UCase(Trim(A_Public.P8)) = "签署" Then   '删除版本号
            ' Only the attribute's own fields are reset. A_Public keeps the layer and other common
            ' codes, so an empty attribute with both points at the origin is still written on 签署.
            A_ATTRIB.P1 = ""
            A_ATTRIB.P2 = ""
            A_ATTRIB.P10 = "0"
            A_ATTRIB.P11 = "0"
            A_ATTRIB.P20 = "0"
            A_ATTRIB.P21 = "0"
            A_ATTRIB.P30 = "0"
            A_ATTRIB.P31 = "0"
            A_ATTRIB.P39 = "0"
            A_ATTRIB.P40 = "0"
            A_ATTRIB.P41 = "1"
            A_ATTRIB.P50 = "0"
            A_ATTRIB.P51 = "0"
            A_ATTRIB.P70 = "0"
            A_ATTRIB.P71 = "0"
            A_ATTRIB.P72 = "0"
            A_ATTRIB.P73 = "0"
            A_ATTRIB.P74 = "0"
            A_ATTRIB.P210 = "0"
            A_ATTRIB.P220 = "0"
            A_ATTRIB.P230 = "1"
        End If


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

        ' Text codes are written even when empty, so a blanked REVISION still emits codes 1 and 2
        ' with empty values.
        Call WriteDXFCodes(dHandle, "1", A_ATTRIB.P1)
        Call WriteDXFCodes(dHandle, "2", A_ATTRIB.P2)
        Call WriteDXFCodes(dHandle, "10", A_ATTRIB.P10)
        Call WriteDXFCodes(dHandle, "11", A_ATTRIB.P11)
        Call WriteDXFCodes(dHandle, "20", A_ATTRIB.P20)
        Call WriteDXFCodes(dHandle, "21", A_ATTRIB.P21)
        Call WriteDXFCodes(dHandle, "30", A_ATTRIB.P30)
        Call WriteDXFCodes(dHandle, "31", A_ATTRIB.P31)
        Call WriteDXFCodes(dHandle, "39", A_ATTRIB.P39)
        Call WriteDXFCodes(dHandle, "40", A_ATTRIB.P40)
        Call WriteDXFCodes(dHandle, "41", A_ATTRIB.P41)
        Call WriteDXFCodes(dHandle, "50", A_ATTRIB.P50)
        Call WriteDXFCodes(dHandle, "51", A_ATTRIB.P51)
        Call WriteDXFCodes(dHandle, "70", A_ATTRIB.P70)
        Call WriteDXFCodes(dHandle, "71", A_ATTRIB.P71)
        Call WriteDXFCodes(dHandle, "72", A_ATTRIB.P72)
        Call WriteDXFCodes(dHandle, "73", A_ATTRIB.P73)
        Call WriteDXFCodes(dHandle, "74", A_ATTRIB.P74)
        Call WriteDXFCodes(dHandle, "210", A_ATTRIB.P210)
        Call WriteDXFCodes(dHandle, "220", A_ATTRIB.P220)
        Call WriteDXFCodes(dHandle, "230", A_ATTRIB.P230)
        ' The ending pair is returned whether the attribute was copied or blanked.
        Return temp
DXFerror:
    End Function

End Module
