' Copies one ray entity, its public properties plus the DXF start point (codes 10 to 30) and
' direction (codes 11 to 31), from a reader to a writer as fixed value lines. WriteRAY resets
' A_Public and A_RAY, reads pairs until code 0, ENDSEC or end of stream, then writes every field
' and returns the stopping pair.
Option Explicit On

Module ReadDXF_RAY
    Private Structure T_RAY
        Dim P10 As String
        Dim P11 As String
        Dim P20 As String
        Dim P21 As String
        Dim P30 As String
        Dim P31 As String
    End Structure
    Dim A_RAY As T_RAY

    '初始化
    Private Sub InitRAY()
        A_RAY.P10 = "0"
        A_RAY.P11 = "0"
        A_RAY.P20 = "0"
        A_RAY.P21 = "0"
        A_RAY.P30 = "0"
        A_RAY.P31 = "0"
    End Sub

    Public Function WriteRAY(sHandle As IO.StreamReader, dHandle As IO.StreamWriter)
        Dim strCode() As String
        On Error GoTo Err
        ReDim strCode(1)
        ' Both records are reset before reading so values from the previous entity do not carry
        ' into this one.
        InitPublic()
        InitRAY()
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
                ' Point codes can arrive in any order and each goes to its own field; a repeated
                ' code keeps its last value.
                Case "10"
                    A_RAY.P10 = strCode(1)
                Case "20"
                    A_RAY.P20 = strCode(1)
                Case "30"
                    A_RAY.P30 = strCode(1)
                Case "11"
                    A_RAY.P11 = strCode(1)
                Case "21"
                    A_RAY.P21 = strCode(1)
                Case "31"
                    A_RAY.P31 = strCode(1)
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
        ' Output pairs codes by axis, 10 then 11 then 20, not point by point, and each value is
        ' rounded to one decimal, so 1.25 becomes 1.3.
        WriteDXFCodes(dHandle, "10", A_RAY.P10)
        WriteDXFCodes(dHandle, "11", A_RAY.P11)
        WriteDXFCodes(dHandle, "20", A_RAY.P20)
        WriteDXFCodes(dHandle, "21", A_RAY.P21)
        WriteDXFCodes(dHandle, "30", A_RAY.P30)
        WriteDXFCodes(dHandle, "31", A_RAY.P31)

        ' On any error the caller gets an empty string instead of the stopping pair.
        Return strCode
Err:
        Return ""
    End Function
End Module
