' Copies one ARC entity from a DXF group-code stream to an output stream. It reads code/value
' pairs until the entity ends, then writes them back in a fixed order. InitPublic and InitARC
' first reset the shared module state. The loop then sorts common codes into A_Public and arc
' codes into A_ARC, and the write phase emits every field, defaults included. The pair that
' stopped the loop is returned to the caller rather than consumed.
Imports System.IO

Module ReadDXF_ARC

    ''' <summary>
    ''' Holds one arc's values as the raw strings read, one field per group code, so numbers pass
    ''' through without being parsed or reformatted.
    ''' </summary>
    Private Structure T_ARC
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P39 As String
        Dim P40 As String
        Dim P50 As String
        Dim P51 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Shared across calls, so one arc's values would carry into the next if InitARC were skipped.
    ''' </summary>
    Dim A_ARC As T_ARC

    Private Sub InitARC()
        A_ARC.P10 = "0"
        A_ARC.P20 = "0"
        A_ARC.P30 = "0"
        A_ARC.P39 = "0"
        A_ARC.P40 = "0"
        A_ARC.P50 = "0"
        A_ARC.P51 = "0"
        A_ARC.P210 = "0"
        A_ARC.P220 = "0"
        ' With P210 and P220 at "0", this default makes the written extrusion direction (0,0,1)
        ' when the input gives none.
        A_ARC.P230 = "1"

    End Sub

    Public Function WriteARC(ByVal sHandle As StreamReader, ByVal dHandle As StreamWriter)
        Dim temp() As String
        WriteARC = ""
        ' Any runtime error, such as CInt failing on a non-numeric code, jumps to DXFerror, so the
        ' function returns "".
        On Error GoTo DXFerror
        ReDim temp(1)
        Call InitPublic()
        Call InitARC()

        '   开始读取一个ARC对象的信息.错误的DXF数据可能引起无限循环.
        '	暂时估计到以下情况:
        '	1、没有遇到定点组码而遇到了文件尾。
        '	2、结构错误，出现了另一个实体起始组码(0)，而ARC本身没有结束。    
        temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
        temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        ' VB And does not short-circuit, so CInt runs on every code. The pair that stops the loop
        ' is never stored or written: code 0, an "ENDSEC" value, or a pair whose read reaches end
        ' of stream.
        Do While (CInt(temp(0)) <> 0) And (temp(1) <> "ENDSEC") And Not sHandle.EndOfStream()
            ' A code seen twice keeps its last value, and codes not listed here never reach the
            ' output.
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
                Case "10"
                    A_ARC.P10 = temp(1)
                Case "20"
                    A_ARC.P20 = temp(1)
                Case "30"
                    A_ARC.P30 = temp(1)
                Case "39"
                    A_ARC.P39 = temp(1)
                Case "40"
                    A_ARC.P40 = temp(1)
                Case "50"
                    A_ARC.P50 = temp(1)
                Case "51"
                    A_ARC.P51 = temp(1)
                Case "210"
                    A_ARC.P210 = temp(1)
                Case "220"
                    A_ARC.P220 = temp(1)
                Case "230"
                    A_ARC.P230 = temp(1)
            End Select
            temp(0) = ReadDXFCodes(sHandle, 0)   ' DXF组码
            temp(1) = ReadDXFCodes(sHandle, 1)   ' DXF数据
        Loop

        ' Written in this fixed order regardless of input order, with defaults for any code the
        ' arc lacked.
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

        Call WriteDXFCodes(dHandle, "10", A_ARC.P10)
        Call WriteDXFCodes(dHandle, "20", A_ARC.P20)
        Call WriteDXFCodes(dHandle, "30", A_ARC.P30)
        Call WriteDXFCodes(dHandle, "39", A_ARC.P39)
        Call WriteDXFCodes(dHandle, "40", A_ARC.P40)
        Call WriteDXFCodes(dHandle, "50", A_ARC.P50)
        Call WriteDXFCodes(dHandle, "51", A_ARC.P51)
        Call WriteDXFCodes(dHandle, "210", A_ARC.P210)
        Call WriteDXFCodes(dHandle, "220", A_ARC.P220)
        Call WriteDXFCodes(dHandle, "230", A_ARC.P230)
        ' temp(0) is the ending code and temp(1) its value.
        Return temp
DXFerror:
    End Function

End Module
