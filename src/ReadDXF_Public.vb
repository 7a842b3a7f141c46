Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions

Module ReadDXF_Public
    ''' <summary>
    ''' Group values shared by all entity types. Each field is named after its DXF group code.
    ''' </summary>
    Public Structure T_Public
        Dim P6 As String
        Dim P8 As String
        Dim P48 As String
        Dim P60 As String
        Dim P62 As String
        Dim P67 As String
        Dim P370 As String
        Dim P420 As String
        Dim P430 As String
        Dim P440 As String
    End Structure

    Public A_Public As T_Public
    '初始化
    Sub InitPublic()
        A_Public.P6 = "BYLAYER"
        A_Public.P8 = ""
        A_Public.P48 = "1"
        A_Public.P60 = "0"
        A_Public.P62 = "256"
        A_Public.P67 = "0"
        A_Public.P370 = "0"
        A_Public.P420 = "0"
        A_Public.P430 = ""
        A_Public.P440 = "0"
    End Sub

    ''' <summary>
    ''' Flag 0 reads a group code, skipping lines until one is a plain integer or the stream ends.
    ''' Any other flag reads one value line as it is. The result is trimmed and uppercased, so text
    ''' values such as layer names come back in capitals.
    ''' </summary>
    Public Function ReadDXFCodes(iFileHandle As IO.StreamReader, Flag As Integer) As String
        Dim strDXF As String

        On Error Resume Next
        strDXF = iFileHandle.ReadLine
        If (Flag = 0) Then
            '读DXF码时，查找代码
            Do While Not isInt(Trim(strDXF)) And Not iFileHandle.EndOfStream
                strDXF = iFileHandle.ReadLine
            Loop
        End If
        Return UCase(Trim(strDXF))
    End Function

    ''' <summary>
    ''' True only for canonical integer text, because the string form of Fix must match exactly.
    ''' "10" and "-5" pass; "10.0", "010" and "abc" fail.
    ''' </summary>
    Private Function isInt(ByVal str As String) As Boolean
        If Not IsNumeric(str) Then
            Return False
        End If
        If CStr(Fix(str)) = str Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' codeStr only selects the number format; the line written is the value alone. If codeStr is
    ''' not numeric, nothing is written.
    ''' </summary>
    Public Sub WriteDXFCodes(iFileHandle As IO.StreamWriter, codeStr As String, valStr As String)
        On Error GoTo err
        ' Examples: code 10 with "12.34" writes "12.3", code 62 with "2.5" writes "3", and code 48
        ' with "1" writes "1.0". Codes outside these ranges, such as 6, 8 and 430, pass through
        ' untouched.
        If (CInt(codeStr) >= 10 And CInt(codeStr) <= 59) Then valStr = FormatStr(Trim(valStr), "0.0") 'Double 3D Pts And Real
        If (CInt(codeStr) >= 60 And CInt(codeStr) <= 99) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 110 And CInt(codeStr) <= 149) Then valStr = FormatStr(Trim(valStr), "0.0") 'Double 3D Pts And Real
        If (CInt(codeStr) >= 170 And CInt(codeStr) <= 179) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 210 And CInt(codeStr) <= 239) Then valStr = FormatStr(Trim(valStr), "0.0") 'Double 3D Pts And Real
        If (CInt(codeStr) >= 270 And CInt(codeStr) <= 289) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 370 And CInt(codeStr) <= 389) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 400 And CInt(codeStr) <= 409) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 420 And CInt(codeStr) <= 429) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 440 And CInt(codeStr) <= 449) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        ' This overlaps 400 to 449 above, but rounding an integer again leaves it unchanged.
        If (CInt(codeStr) >= 400 And CInt(codeStr) <= 459) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        If (CInt(codeStr) >= 460 And CInt(codeStr) <= 469) Then valStr = FormatStr(Trim(valStr), "0.0") 'Double 3D Pts And Real
        If (CInt(codeStr) >= 1010 And CInt(codeStr) <= 1059) Then valStr = FormatStr(Trim(valStr), "0.0") 'Double 3D Pts And Real
        If (CInt(codeStr) >= 1060 And CInt(codeStr) <= 1071) Then valStr = FormatStr(Trim(valStr), "0") 'Integer
        iFileHandle.WriteLine(valStr)
err:
    End Sub

    ''' <summary>
    ''' Writes each value of a code that repeats, such as vertices or knots, in the order read: the
    ''' field holds every value after a line feed, and with none read nothing is written.
    ''' </summary>
    Public Sub WriteDXFList(iFileHandle As IO.StreamWriter, codeStr As String, valStr As String)
        For Each v As String In Split(valStr, vbLf).Skip(1)
            WriteDXFCodes(iFileHandle, codeStr, v)
        Next
    End Sub

    ''' <summary>
    ''' Non-numeric text such as BYLAYER comes back unchanged, as does any value that fails to
    ''' parse. Midpoints round away from zero, so -2.25 with "0.0" gives "-2.3". The "0" and "0.0"
    ''' formats parse and write the period, as DXF does, whatever the current culture.
    ''' </summary>
    Private Function FormatStr(ByVal str As String, FormatType As String) As String
        On Error GoTo err
        If IsNumeric(str) Then
            If (FormatType = "0") Then
                ' ToString gives "3" for 2.5, with no decimal point.
                Dim result As Double = Math.Round(Double.Parse(str, Globalization.CultureInfo.InvariantCulture), 0, MidpointRounding.AwayFromZero)   '四舍五入
                Return result.ToString(Globalization.CultureInfo.InvariantCulture)
            ElseIf FormatType = "0.0" Then
                Return Math.Round(Double.Parse(str, Globalization.CultureInfo.InvariantCulture), 1, MidpointRounding.AwayFromZero).ToString("0.0", Globalization.CultureInfo.InvariantCulture)   '四舍五入
            Else
                Return Format(Double.Parse(str), FormatType)   '四舍五入
            End If
        End If
        Return str
err:
        Return str
    End Function


    ''' <summary>
    ''' Same read loop as the entity readers, but it keeps only the shared codes. Returns the
    ''' stopping pair, or "" on error.
    ''' </summary>
    Public Function WritePublic(sHandle As IO.StreamReader, dHandle As IO.StreamWriter)
        Dim strCode() As String
        On Error GoTo Err
        ReDim strCode(1)
        InitPublic()
        strCode(0) = ReadDXFCodes(sHandle, 0)
        strCode(1) = ReadDXFCodes(sHandle, 1)
        Do While (Not CInt(strCode(0)) = 0) And (Not strCode(1) = "ENDSEC") And (Not sHandle.EndOfStream)
            Select Case strCode(0)
                Case "6"
                    A_Public.P6 = strCode(1)
                Case "8"
                    A_Public.P8 = strCode(1)
                Case "48"
                    A_Public.P48 = strCode(1)
                Case "60"
                    A_Public.P60 = strCode(1)
                Case "62"
                    A_Public.P62 = strCode(1)
                Case "67"
                    A_Public.P67 = strCode(1)
                Case "370"
                    A_Public.P370 = strCode(1)
                Case "420"
                    A_Public.P420 = strCode(1)
                Case "430"
                    A_Public.P430 = strCode(1)
                Case "440"
                    A_Public.P440 = strCode(1)
            End Select
            strCode(0) = ReadDXFCodes(sHandle, 0)
            strCode(1) = ReadDXFCodes(sHandle, 1)
        Loop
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
        Return strCode
Err:
        Return ""
    End Function

    ''' <summary>
    ''' Round-trips the text through GB2312 bytes, so characters GB2312 cannot encode come back as
    ''' the encoding's replacement character. On any error the input is returned unchanged.
    ''' </summary>
    Public Function Utf8ToGB2312(str As String) As String
        On Error GoTo Err


        Dim bytsTemp As Byte()
        Dim charTemp As Char()

        Dim serr As Encoding = Encoding.UTF8

        Dim s As Encoding = System.Text.Encoding.GetEncoding("gb2312")
        Dim bytsSource As Byte() = serr.GetBytes(str)
        bytsTemp = System.Text.Encoding.Convert(serr, s, bytsSource)

        Dim intCharCount As Integer = s.GetCharCount(bytsTemp, 0, bytsTemp.Length)
        '重新确定目的地字节缓冲大小
        charTemp = New Char(intCharCount - 1) {}
        '开始转换
        s.GetChars(bytsTemp, 0, bytsTemp.Length, charTemp, 0)
        '返回字符串
        Return New String(charTemp)

Err:
        Return str
    End Function

    ''' <summary>
    ''' Replaces each \U+ followed by exactly four hex digits, in either case, with that UTF-16
    ''' character. "\U+0041" becomes "A", while "\U+41" is left as it is.
    ''' </summary>
    Public Function ConvertString(pString As String) As String
        '正则表达式     \U+6587\U+5B57
        Dim reg As New Regex("(\\U\+(?<CODE>[0-9a-fA-F]{4}))", RegexOptions.IgnoreCase)
        Return reg.Replace(pString, AddressOf ReplaceUxxxx)
    End Function


    Private Function ReplaceUxxxx(pMatch As Match) As String
        ' With the &H prefix, Val parses the four digits as hex, so "0041" gives 65.
        Return ChrW(Int(Val("&H" & pMatch.Groups("CODE").Value)))
    End Function
End Module
