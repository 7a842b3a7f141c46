' Copies one SPLINE entity's group codes from a DXF reader to a writer. WriteSPLINE resets the
' shared A_Public fields and this module's A_SPLINE record, then reads code/value pairs until it
' meets a code 0, an ENDSEC value or the end of the stream. Unlike the SHAPE and SOLID handlers,
' it gathers codes 10, 11, 20, 21, 30, 31, 40 and 41 into line-feed-joined strings and writes them
' with WriteDXFList. Every other code goes through WriteDXFCodes. The last pair read is returned
' so the caller can go on from it.
Imports CADAutoSign.ReadDXF_Public

Module ReadDXF_SPLINE
    ''' <summary>
    ''' Repeating codes are kept as one string with a line feed before each value, so no array has
    ''' to grow; the other fields hold one value each.
    ''' </summary>
    Private Structure T_SPLINE
        Dim P10 As String
        Dim P11 As String
        Dim P12 As String
        Dim P13 As String
        Dim P20 As String
        Dim P21 As String
        Dim P22 As String
        Dim P23 As String
        Dim P30 As String
        Dim P31 As String
        Dim P32 As String
        Dim P33 As String
        Dim P40 As String
        Dim P41 As String
        Dim P42 As String
        Dim P43 As String
        Dim P44 As String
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
    ''' Shared by InitSPLINE and WriteSPLINE and reset at each call, so no value carries over from
    ''' one spline to the next.
    ''' </summary>
    Private A_SPLINE As T_SPLINE

    ''' <summary>
    ''' List fields start as "" rather than "0", so no default value sits ahead of the first value
    ''' appended; single-valued fields start at "0".
    ''' </summary>
    Private Sub InitSPLINE()
        A_SPLINE.P10 = ""
        A_SPLINE.P11 = ""
        A_SPLINE.P12 = "0"
        A_SPLINE.P13 = "0"
        A_SPLINE.P20 = ""
        A_SPLINE.P21 = ""
        A_SPLINE.P22 = "0"
        A_SPLINE.P23 = "0"
        A_SPLINE.P30 = ""
        A_SPLINE.P31 = ""
        A_SPLINE.P32 = "0"
        A_SPLINE.P33 = "0"
        A_SPLINE.P40 = ""
        A_SPLINE.P41 = ""
        A_SPLINE.P42 = "0"
        A_SPLINE.P43 = "0"
        A_SPLINE.P44 = "0"
        A_SPLINE.P70 = "0"
        A_SPLINE.P71 = "0"
        A_SPLINE.P72 = "0"
        A_SPLINE.P73 = "0"
        A_SPLINE.P74 = "0"
        A_SPLINE.P210 = "0"
        A_SPLINE.P220 = "0"
        ' As for SHAPE and SOLID, a spline without 210/220/230 is written with 0,0,1.
        A_SPLINE.P230 = "1"
    End Sub

    ' -------------------------------------------------------------------------
    Public Function WriteSPLINE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        InitSPLINE()
        ' Đọc mã và giá trị nhóm tiếp theo
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
            ' Codes outside this list are dropped. For most codes a repeat keeps only the last
            ' value, but see the point and knot codes below.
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
                    ' Codes 10, 11, 20, 21, 30, 31, 40 and 41 may repeat per point or knot, and
                    ' every occurrence is kept in the order read. For example, X values 1.5 and
                    ' 2.5 are written as 1.5 and 2.5.
                    A_SPLINE.P10 = A_SPLINE.P10 & vbLf & vText(1)
                Case "11"
                    A_SPLINE.P11 = A_SPLINE.P11 & vbLf & vText(1)
                Case "12"
                    ' Codes 12, 13, 22, 23, 32, 33 and 42 to 44 keep one value. A repeat simply
                    ' replaces the earlier value.
                    A_SPLINE.P12 = vText(1)
                Case "13"
                    A_SPLINE.P13 = vText(1)
                Case "20"
                    A_SPLINE.P20 = A_SPLINE.P20 & vbLf & vText(1)
                Case "21"
                    A_SPLINE.P21 = A_SPLINE.P21 & vbLf & vText(1)
                Case "22"
                    A_SPLINE.P22 = vText(1)
                Case "23"
                    A_SPLINE.P23 = vText(1)
                Case "30"
                    A_SPLINE.P30 = A_SPLINE.P30 & vbLf & vText(1)
                Case "31"
                    A_SPLINE.P31 = A_SPLINE.P31 & vbLf & vText(1)
                Case "32"
                    A_SPLINE.P32 = vText(1)
                Case "33"
                    A_SPLINE.P33 = vText(1)
                Case "40"
                    A_SPLINE.P40 = A_SPLINE.P40 & vbLf & vText(1)
                Case "41"
                    A_SPLINE.P41 = A_SPLINE.P41 & vbLf & vText(1)
                Case "42"
                    A_SPLINE.P42 = vText(1)
                Case "43"
                    A_SPLINE.P43 = vText(1)
                Case "44"
                    A_SPLINE.P44 = vText(1)
                ' Codes 70 to 74 each hold a single value, with "0" when the source has none.
                Case "70"
                    A_SPLINE.P70 = vText(1)
                Case "71"
                    A_SPLINE.P71 = vText(1)
                Case "72"
                    A_SPLINE.P72 = vText(1)
                Case "73"
                    A_SPLINE.P73 = vText(1)
                Case "74"
                    A_SPLINE.P74 = vText(1)
                Case "210"
                    A_SPLINE.P210 = vText(1)
                Case "220"
                    A_SPLINE.P220 = vText(1)
                Case "230"
                    A_SPLINE.P230 = vText(1)
            End Select
            ' The pair that stops the loop, code 0 or ENDSEC, is read here and left in vText
            ' without being stored.
            vText(0) = ReadDXFCodes(sHandle, 0)
            vText(1) = ReadDXFCodes(sHandle, 1)
        End While

        ' The codes are always written in this fixed order, whatever order the source had: one
        ' value per code, and one per point or knot for the codes that repeat.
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
        ' Every code 10 value is written before any code 20 value, so points (1,2) and (3,4) come
        ' out as X values 1 and 3, then Y values 2 and 4, not as pairs.
        WriteDXFList(dHandle, "10", A_SPLINE.P10)
        WriteDXFList(dHandle, "11", A_SPLINE.P11)
        WriteDXFCodes(dHandle, "12", A_SPLINE.P12)
        WriteDXFCodes(dHandle, "13", A_SPLINE.P13)
        WriteDXFList(dHandle, "20", A_SPLINE.P20)
        WriteDXFList(dHandle, "21", A_SPLINE.P21)
        WriteDXFCodes(dHandle, "22", A_SPLINE.P22)
        WriteDXFCodes(dHandle, "23", A_SPLINE.P23)
        WriteDXFList(dHandle, "30", A_SPLINE.P30)
        WriteDXFList(dHandle, "31", A_SPLINE.P31)
        WriteDXFCodes(dHandle, "32", A_SPLINE.P32)
        WriteDXFCodes(dHandle, "33", A_SPLINE.P33)
        ' Codes 40 and 41 are written as lists in the order read, between the Z codes and the
        ' single codes 42 to 44.
        WriteDXFList(dHandle, "40", A_SPLINE.P40)
        WriteDXFList(dHandle, "41", A_SPLINE.P41)
        ' Codes 42 to 44 are written once each, as "0" when the source had none.
        WriteDXFCodes(dHandle, "42", A_SPLINE.P42)
        WriteDXFCodes(dHandle, "43", A_SPLINE.P43)
        WriteDXFCodes(dHandle, "44", A_SPLINE.P44)
        WriteDXFCodes(dHandle, "70", A_SPLINE.P70)
        WriteDXFCodes(dHandle, "71", A_SPLINE.P71)
        WriteDXFCodes(dHandle, "72", A_SPLINE.P72)
        WriteDXFCodes(dHandle, "73", A_SPLINE.P73)
        WriteDXFCodes(dHandle, "74", A_SPLINE.P74)
        WriteDXFCodes(dHandle, "210", A_SPLINE.P210)
        WriteDXFCodes(dHandle, "220", A_SPLINE.P220)
        WriteDXFCodes(dHandle, "230", A_SPLINE.P230)
        Return vText

' Part of the output may already be in dHandle when an error jumps here, and the caller receives
' only the empty string.
ErrHandle:
        Return ""
    End Function

End Module
