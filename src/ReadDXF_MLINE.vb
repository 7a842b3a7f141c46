''' <summary>
''' Copies one multiline entity from a DXF input stream to an output stream, group code by group
''' code. WriteMLINE calls InitPublic and InitMLINE. It then reads code/value pairs and stores each
''' recognised code in A_Public or the module-level A_MLINE, until it reaches a code 0, ENDSEC or
''' the end of the stream. Next it writes all stored fields in a fixed order, using WriteDXFList for
''' the codes that gather several values and WriteDXFCodes for the rest. It returns the pair that
''' ended the read, or "" on any error.
''' </summary>
Module ReadDXF_MLINE
    ''' <summary>
    ''' Each field keeps a code's value as read. Codes 11 to 13, 21 to 23 and 31 to 33 gather many
    ''' values joined by vbLf, so after reading 4 and then 6 for code 11, P11 holds vbLf &amp; "4"
    ''' &amp; vbLf &amp; "6". The leading line feed is there because appending starts from "".
    ''' </summary>
    Private Structure T_MLINE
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
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P74 As String
        Dim P75 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure


    ''' <summary>
    ''' InitMLINE and WriteMLINE share this one instance, so only one multiline can be in progress
    ''' at a time.
    ''' </summary>
    Dim A_MLINE As T_MLINE

    ''' <summary>
    ''' Must run before each entity. A_MLINE is module-level, so without this reset the vertices of
    ''' the previous multiline would carry over. The per-vertex codes start with no value, 230 at "1"
    ''' and every other code at "0".
    ''' </summary>
    Private Sub InitMLINE()
        A_MLINE.P10 = "0"
        A_MLINE.P11 = ""
        A_MLINE.P12 = ""
        A_MLINE.P13 = ""
        A_MLINE.P20 = "0"
        A_MLINE.P21 = ""
        A_MLINE.P22 = ""
        A_MLINE.P23 = ""
        A_MLINE.P30 = "0"
        A_MLINE.P31 = ""
        A_MLINE.P32 = ""
        A_MLINE.P33 = ""
        A_MLINE.P40 = "0"
        A_MLINE.P41 = "0"
        A_MLINE.P42 = "0"
        A_MLINE.P70 = "0"
        A_MLINE.P71 = "0"
        A_MLINE.P72 = "0"
        A_MLINE.P74 = "0"
        A_MLINE.P75 = "0"
        A_MLINE.P210 = "0"
        A_MLINE.P220 = "0"
        A_MLINE.P230 = "1"

    End Sub


    Function WriteMLINE(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        ' Any error raised while reading, while converting the code with CInt or while writing
        ' jumps to L0; anything written to dHandle before the error stays there.
        On Error GoTo L0

        ' Element 0 holds the group code and element 1 holds its value.
        Dim namaunsur(1) As String

        InitPublic()
        InitMLINE()
        namaunsur(0) = ReadDXFCodes(sHandle, 0)
        namaunsur(1) = ReadDXFCodes(sHandle, 1)
        ' VB's And evaluates all three tests, so CInt runs on every code, and a non-numeric code
        ' raises an error that ends at L0. For example, after the pairs 8/A, 11/4 and 11/6, the
        ' pair 0/LINE stops the loop and is not stored.
        Do While CInt(namaunsur(0)) <> 0 And namaunsur(1) <> "ENDSEC" And Not sHandle.EndOfStream
            ' Codes with no Case here are read and dropped, so they never reach the output.
            Select Case namaunsur(0)
                Case "6" : A_Public.P6 = namaunsur(1)
                Case "8" : A_Public.P8 = namaunsur(1)
                Case "48" : A_Public.P48 = namaunsur(1)
                Case "60" : A_Public.P60 = namaunsur(1)
                Case "62" : A_Public.P62 = namaunsur(1)
                Case "67" : A_Public.P67 = namaunsur(1)
                Case "370" : A_Public.P370 = namaunsur(1)
                Case "420" : A_Public.P420 = namaunsur(1)
                Case "430" : A_Public.P430 = namaunsur(1)
                Case "440" : A_Public.P440 = namaunsur(1)
                ' Codes 10, 20 and 30 hold one value each; if one repeats, the last value read
                ' replaces the earlier ones.
                Case "10" : A_MLINE.P10 = namaunsur(1)
                Case "20" : A_MLINE.P20 = namaunsur(1)
                Case "30" : A_MLINE.P30 = namaunsur(1)
                ' Every vertex's values are kept in the order read, e.g. 11 read as 4 and then 6 is
                ' written as 4.0 and 6.0.
                Case "11" : A_MLINE.P11 = A_MLINE.P11 & vbLf & namaunsur(1)
                Case "12" : A_MLINE.P12 = A_MLINE.P12 & vbLf & namaunsur(1)
                Case "13" : A_MLINE.P13 = A_MLINE.P13 & vbLf & namaunsur(1)
                Case "21" : A_MLINE.P21 = A_MLINE.P21 & vbLf & namaunsur(1)
                Case "22" : A_MLINE.P22 = A_MLINE.P22 & vbLf & namaunsur(1)
                Case "23" : A_MLINE.P23 = A_MLINE.P23 & vbLf & namaunsur(1)
                Case "31" : A_MLINE.P31 = A_MLINE.P31 & vbLf & namaunsur(1)
                Case "32" : A_MLINE.P32 = A_MLINE.P32 & vbLf & namaunsur(1)
                Case "33" : A_MLINE.P33 = A_MLINE.P33 & vbLf & namaunsur(1)
                Case "40" : A_MLINE.P40 = namaunsur(1)
                Case "41" : A_MLINE.P41 = namaunsur(1)
                Case "42" : A_MLINE.P42 = namaunsur(1)
                Case "70" : A_MLINE.P70 = namaunsur(1)
                Case "71" : A_MLINE.P71 = namaunsur(1)
                Case "72" : A_MLINE.P72 = namaunsur(1)
                Case "74" : A_MLINE.P74 = namaunsur(1)
                Case "75" : A_MLINE.P75 = namaunsur(1)
                Case "210" : A_MLINE.P210 = namaunsur(1)
                Case "220" : A_MLINE.P220 = namaunsur(1)
                Case "230" : A_MLINE.P230 = namaunsur(1)
            End Select
            namaunsur(0) = ReadDXFCodes(sHandle, 0)
            namaunsur(1) = ReadDXFCodes(sHandle, 1)
        Loop

        ' The common entity codes are written first, from A_Public, before any multiline code.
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

        ' Every code is written in this fixed order even when absent from the input, so a missing
        ' code comes out with its initial value; a per-vertex code gives one line per vertex.
        WriteDXFCodes(dHandle, "10", A_MLINE.P10)
        WriteDXFList(dHandle, "11", A_MLINE.P11)
        WriteDXFList(dHandle, "12", A_MLINE.P12)
        WriteDXFList(dHandle, "13", A_MLINE.P13)
        WriteDXFCodes(dHandle, "20", A_MLINE.P20)
        WriteDXFList(dHandle, "21", A_MLINE.P21)
        WriteDXFList(dHandle, "22", A_MLINE.P22)
        WriteDXFList(dHandle, "23", A_MLINE.P23)
        WriteDXFCodes(dHandle, "30", A_MLINE.P30)
        WriteDXFList(dHandle, "31", A_MLINE.P31)
        WriteDXFList(dHandle, "32", A_MLINE.P32)
        WriteDXFList(dHandle, "33", A_MLINE.P33)
        WriteDXFCodes(dHandle, "40", A_MLINE.P40)
        WriteDXFCodes(dHandle, "41", A_MLINE.P41)
        WriteDXFCodes(dHandle, "42", A_MLINE.P42)
        WriteDXFCodes(dHandle, "70", A_MLINE.P70)
        WriteDXFCodes(dHandle, "71", A_MLINE.P71)
        WriteDXFCodes(dHandle, "72", A_MLINE.P72)
        WriteDXFCodes(dHandle, "74", A_MLINE.P74)
        WriteDXFCodes(dHandle, "75", A_MLINE.P75)
        WriteDXFCodes(dHandle, "210", A_MLINE.P210)
        WriteDXFCodes(dHandle, "220", A_MLINE.P220)
        WriteDXFCodes(dHandle, "230", A_MLINE.P230)
        ' The stopping pair has already been consumed from sHandle, so returning it lets the
        ' caller see which entity or ENDSEC follows.
        Return namaunsur

L0:
        ' Returning a String instead of the two-element array lets a caller tell a failed copy
        ' from a completed one.
        Return ""

    End Function

End Module
