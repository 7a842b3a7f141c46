''' <summary>
''' Copies one SOLID entity's group codes from a DXF reader to a writer, following the same
''' read-then-write pattern as the SHAPE handler. WriteSOLID resets the shared A_Public fields and
''' this module's A_SOLID record. It then reads code/value pairs until it meets a code 0, an ENDSEC
''' value or the end of the stream. Next, it writes the common entity codes, then four points (10–13
''' for X, 20–23 for Y, 30–33 for Z), thickness and the 210/220/230 triple. The pair that ended the
''' loop is returned so the caller can continue from it.
''' </summary>
Module ReadDXF_SOLID
    ''' <summary>
    ''' Each field is named after the group code it holds, and the last digit picks the point, so
    ''' P21 pairs with P11 and P31 as the second point; values stay as text and are written back
    ''' exactly as read.
    ''' </summary>
    Private Structure T_SOLID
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
        Dim P39 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure

    ''' <summary>
    ''' Shared by InitSOLID and WriteSOLID; only one solid is held at a time, and each call starts
    ''' by resetting it.
    ''' </summary>
    Private A_SOLID As T_SOLID

    ''' <summary>
    ''' Missing points default to 0,0,0 and a missing 210/220/230 triple to 0,0,1, so the output
    ''' always has every code.
    ''' </summary>
    Private Sub InitSOLID()
        A_SOLID.P10 = "0"
        A_SOLID.P11 = "0"
        A_SOLID.P12 = "0"
        A_SOLID.P13 = "0"
        A_SOLID.P20 = "0"
        A_SOLID.P21 = "0"
        A_SOLID.P22 = "0"
        A_SOLID.P23 = "0"
        A_SOLID.P30 = "0"
        A_SOLID.P31 = "0"
        A_SOLID.P32 = "0"
        A_SOLID.P33 = "0"
        A_SOLID.P39 = "0"
        A_SOLID.P210 = "0"
        A_SOLID.P220 = "0"
        A_SOLID.P230 = "1"
    End Sub

    '------------------------------------------------------------------------------------------
    Public Function WriteSOLID(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)

        ' Holds the latest code in element 0 and its value in element 1; after the loop it is the
        ' stopping pair that the function returns, or the function returns an empty string after
        ' any runtime error.
        Dim vText(1) As String

        On Error GoTo ErrHandle
        InitPublic()
        InitSOLID()
        ' Đọc mã và giá trị nhóm tiếp theo
        vText(0) = ReadDXFCodes(sHandle, 0)
        vText(1) = ReadDXFCodes(sHandle, 1)
        ' A code that is not an integer makes CInt raise an error, since And evaluates every test,
        ' and control moves to ErrHandle.
        While CInt(vText(0)) <> 0 And vText(1) <> "ENDSEC" And sHandle.EndOfStream = False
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
                    A_SOLID.P10 = vText(1)
                Case "20"
                    A_SOLID.P20 = vText(1)
                Case "30"
                    A_SOLID.P30 = vText(1)
                ' Point codes may arrive in any order, since each goes to its own field; a
                ' repeated code keeps only its last value.
                Case "11"
                    A_SOLID.P11 = vText(1)
                Case "21"
                    A_SOLID.P21 = vText(1)
                Case "31"
                    A_SOLID.P31 = vText(1)
                Case "12"
                    A_SOLID.P12 = vText(1)
                Case "22"
                    A_SOLID.P22 = vText(1)
                Case "32"
                    A_SOLID.P32 = vText(1)
                Case "13"
                    A_SOLID.P13 = vText(1)
                Case "23"
                    A_SOLID.P23 = vText(1)
                Case "33"
                    A_SOLID.P33 = vText(1)
                Case "39"
                    A_SOLID.P39 = vText(1)
                Case "210"
                    A_SOLID.P210 = vText(1)
                Case "220"
                    A_SOLID.P220 = vText(1)
                Case "230"
                    A_SOLID.P230 = vText(1)
            End Select
            ' The stopping pair, code 0 or ENDSEC, is read here and left in vText without being
            ' stored.
            vText(0) = ReadDXFCodes(sHandle, 0)
            vText(1) = ReadDXFCodes(sHandle, 1)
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

        ' Points are written grouped by axis (10, 11, 12, 13, then 20, 21, 22, 23) rather than as
        ' X,Y,Z triples per point.
        WriteDXFCodes(dHandle, "10", A_SOLID.P10)
        WriteDXFCodes(dHandle, "11", A_SOLID.P11)
        WriteDXFCodes(dHandle, "12", A_SOLID.P12)
        WriteDXFCodes(dHandle, "13", A_SOLID.P13)
        WriteDXFCodes(dHandle, "20", A_SOLID.P20)
        WriteDXFCodes(dHandle, "21", A_SOLID.P21)
        WriteDXFCodes(dHandle, "22", A_SOLID.P22)
        WriteDXFCodes(dHandle, "23", A_SOLID.P23)
        WriteDXFCodes(dHandle, "30", A_SOLID.P30)
        WriteDXFCodes(dHandle, "31", A_SOLID.P31)
        WriteDXFCodes(dHandle, "32", A_SOLID.P32)
        WriteDXFCodes(dHandle, "33", A_SOLID.P33)
        WriteDXFCodes(dHandle, "39", A_SOLID.P39)
        WriteDXFCodes(dHandle, "210", A_SOLID.P210)
        WriteDXFCodes(dHandle, "220", A_SOLID.P220)
        WriteDXFCodes(dHandle, "230", A_SOLID.P230)

        Return vText

' Output already written before an error stays in dHandle; the caller gets only the empty string.
ErrHandle:
        Return ""
    End Function

End Module
