''' <summary>
''' Copies one INSERT (block reference) entity from a DXF reader to a DXF writer. WriteINSERT reads
''' group code and value pairs until it meets a code 0, the value ENDSEC or the end of the stream.
''' It stores the general entity codes in the shared A_Public and the block reference codes in the
''' module-level A_INSERT. It then writes the fields back in a fixed order and returns the pair that
''' stopped it. Block reference codes the source omitted come out with InitINSERT's defaults.
''' </summary>
Module ReadDXF_INSERT

    ''' <summary>
    ''' Fields hold the text exactly as read and are never parsed, so a value such as 1.50 is
    ''' written back unchanged.
    ''' </summary>
    Private Structure T_INSERT
        Dim P2 As String        '-----> Ten Khoi
        Dim P10 As String       '-----> Sa Trong X
        Dim P20 As String       '-----> Sa Trong Y
        Dim P30 As String       '-----> Sa Trong Z
        Dim P41 As String       '-----> Ty Le X
        Dim P42 As String       '-----> Ty Le Y
        Dim P43 As String       '-----> Ty Le Z
        Dim P44 As String       '-----> Goc Quay
        Dim P45 As String       '-----> Goc nghieng
        Dim P50 As String       '-----> Goc Nhin
        Dim P66 As String       '-----> Co Thuoc Tinh
        Dim P70 As String       '-----> Lap Theo hang X
        Dim P71 As String       '-----> Lap Theo hang Y
    End Structure

    Private A_INSERT As T_INSERT

    ''' <summary>
    ''' Defaults for codes the source omits: no block name, zero position and angles, unit scale, no
    ''' attributes following, one row and one column. This runs before every record because the
    ''' structure is module-level and would otherwise carry values over.
    ''' </summary>
    Private Sub InitINSERT()
        A_INSERT.P2 = ""
        A_INSERT.P10 = "0"
        A_INSERT.P20 = "0"
        A_INSERT.P30 = "0"
        A_INSERT.P41 = "1"
        A_INSERT.P42 = "1"
        A_INSERT.P43 = "1"
        A_INSERT.P44 = "0"
        A_INSERT.P45 = "0"
        A_INSERT.P50 = "0"
        A_INSERT.P66 = "0"
        A_INSERT.P70 = "1"
        A_INSERT.P71 = "1"
    End Sub

    ''' <summary>
    ''' Reading stops at the first code 0, so sHandle must already be past the code 0 pair that
    ''' named this INSERT.
    ''' </summary>
    Public Function WriteINSERT(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter) As Object
        WriteINSERT = ""
        ' Any error, such as CInt failing on a group code that is not a number, jumps to ErrSub
        ' and leaves the empty string set above as the result.
        On Error GoTo ErrSub
        Dim TempValue(1) As String
        ' Both resets come before the first read, since the other entity readers also fill
        ' A_Public and A_INSERT outlives each call.
        InitPublic()
        InitINSERT()
        TempValue(0) = ReadDXFCodes(sHandle, 0)
        TempValue(1) = ReadDXFCodes(sHandle, 1)
        ' For example, 8/Doors, 2/Door1, 10/5, 20/3, 0/INSERT stores the layer, the block name and
        ' the insertion X and Y, then stops on the 0 pair. A pair read just as the stream reaches
        ' its end stops the loop without being stored.
        Do While (CInt(TempValue(0)) <> 0) And (TempValue(1) <> "ENDSEC") And (sHandle.EndOfStream <> True)
            ' A repeated code keeps its last value, and codes not listed here, such as 5 or 100,
            ' are read and dropped.
            Select Case TempValue(0)
                Case "6" : A_Public.P6 = TempValue(1)
                Case "8" : A_Public.P8 = TempValue(1)
                Case "48" : A_Public.P48 = TempValue(1)
                Case "60" : A_Public.P60 = TempValue(1)
                Case "62" : A_Public.P62 = TempValue(1)
                Case "67" : A_Public.P67 = TempValue(1)
                Case "370" : A_Public.P370 = TempValue(1)
                Case "420" : A_Public.P420 = TempValue(1)
                Case "430" : A_Public.P430 = TempValue(1)
                Case "440" : A_Public.P440 = TempValue(1)
                Case "2" : A_INSERT.P2 = TempValue(1)
                Case "10" : A_INSERT.P10 = TempValue(1)
                Case "20" : A_INSERT.P20 = TempValue(1)
                Case "30" : A_INSERT.P30 = TempValue(1)
                Case "41" : A_INSERT.P41 = TempValue(1)
                Case "42" : A_INSERT.P42 = TempValue(1)
                Case "43" : A_INSERT.P43 = TempValue(1)
                Case "44" : A_INSERT.P44 = TempValue(1)
                Case "45" : A_INSERT.P45 = TempValue(1)
                Case "50" : A_INSERT.P50 = TempValue(1)
                Case "66" : A_INSERT.P66 = TempValue(1)
                Case "70" : A_INSERT.P70 = TempValue(1)
                Case "71" : A_INSERT.P71 = TempValue(1)
            End Select
            TempValue(0) = ReadDXFCodes(sHandle, 0)
            TempValue(1) = ReadDXFCodes(sHandle, 1)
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
        WriteDXFCodes(dHandle, "2", A_INSERT.P2)
        WriteDXFCodes(dHandle, "10", A_INSERT.P10)
        WriteDXFCodes(dHandle, "20", A_INSERT.P20)
        WriteDXFCodes(dHandle, "30", A_INSERT.P30)
        WriteDXFCodes(dHandle, "41", A_INSERT.P41)
        WriteDXFCodes(dHandle, "42", A_INSERT.P42)
        WriteDXFCodes(dHandle, "43", A_INSERT.P43)
        WriteDXFCodes(dHandle, "44", A_INSERT.P44)
        WriteDXFCodes(dHandle, "45", A_INSERT.P45)
        WriteDXFCodes(dHandle, "50", A_INSERT.P50)
        WriteDXFCodes(dHandle, "66", A_INSERT.P66)
        WriteDXFCodes(dHandle, "70", A_INSERT.P70)
        WriteDXFCodes(dHandle, "71", A_INSERT.P71)
        ' The stopping pair, for example {"0", "LINE"}, has already been consumed from sHandle, so
        ' the caller must start the next record from it.
        WriteINSERT = TempValue
        Exit Function
ErrSub:
    End Function

End Module
