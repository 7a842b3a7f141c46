Module ReadDXF_LWPOLYLINE
    ''' <summary>
    ''' One text field per group code kept, named P plus the code; values stay strings so they can
    ''' be written back unchanged. The per-vertex codes 10, 20, 40, 41 and 42 keep every value.
    ''' </summary>
    Private Structure T_LWPOLYLINE
        Dim P10 As String
        Dim P20 As String
        Dim P38 As String
        Dim P39 As String
        Dim P40 As String
        Dim P41 As String
        Dim P42 As String
        Dim P43 As String
        Dim P70 As String
        Dim P90 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure


    Dim A_LWPOLYLINE As T_LWPOLYLINE

    ''' <summary>
    ''' Must run before each entity. A_LWPOLYLINE is module-level, so without this reset the vertices
    ''' of the previous polyline would carry over. The per-vertex codes start with no value, 230 at
    ''' "1" and every other code at "0".
    ''' </summary>
    Private Sub InitLWPOLYLINE()
        A_LWPOLYLINE.P10 = ""
        A_LWPOLYLINE.P20 = ""
        A_LWPOLYLINE.P38 = "0"
        A_LWPOLYLINE.P39 = "0"
        A_LWPOLYLINE.P40 = ""
        A_LWPOLYLINE.P41 = ""
        A_LWPOLYLINE.P42 = ""
        A_LWPOLYLINE.P43 = "0"
        A_LWPOLYLINE.P70 = "0"
        A_LWPOLYLINE.P90 = "0"
        A_LWPOLYLINE.P210 = "0"
        A_LWPOLYLINE.P220 = "0"
        A_LWPOLYLINE.P230 = "1"

    End Sub


    ''' <summary>
    ''' Copies one polyline's group codes from sHandle to dHandle. Returns the code/value pair that
    ''' ended the entity so the caller can go on from it, or "" if any step raised an error. Codes
    ''' already written by then stay in dHandle.
    ''' </summary>
    Function WriteLWPOLYLINE(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        On Error GoTo L0

        Dim namaunsur(1) As String

        InitPublic()
        InitLWPOLYLINE()
        'Membaca Data Point Dua Dimensi
        namaunsur(0) = ReadDXFCodes(sHandle, 0)
        namaunsur(1) = ReadDXFCodes(sHandle, 1)
        ' Stops at the next code 0, at the value ENDSEC, or at end of stream. The pair read when
        ' the stream ends is returned, not stored. A code that CInt cannot convert jumps to L0.
        Do While CInt(namaunsur(0)) <> 0 And namaunsur(1) <> "ENDSEC" And Not sHandle.EndOfStream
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
                ' Every vertex's values are kept in the order read, e.g. x values 1.5, 2.5 and 3 are
                ' written as 1.5, 2.5 and 3.0. The other codes keep the last value read.
                Case "10" : A_LWPOLYLINE.P10 = A_LWPOLYLINE.P10 & vbLf & namaunsur(1)
                Case "20" : A_LWPOLYLINE.P20 = A_LWPOLYLINE.P20 & vbLf & namaunsur(1)
                Case "38" : A_LWPOLYLINE.P38 = namaunsur(1)
                Case "39" : A_LWPOLYLINE.P39 = namaunsur(1)
                Case "40" : A_LWPOLYLINE.P40 = A_LWPOLYLINE.P40 & vbLf & namaunsur(1)
                Case "41" : A_LWPOLYLINE.P41 = A_LWPOLYLINE.P41 & vbLf & namaunsur(1)
                Case "42" : A_LWPOLYLINE.P42 = A_LWPOLYLINE.P42 & vbLf & namaunsur(1)
                Case "43" : A_LWPOLYLINE.P43 = namaunsur(1)
                Case "70" : A_LWPOLYLINE.P70 = namaunsur(1)
                Case "90" : A_LWPOLYLINE.P90 = namaunsur(1)
                Case "210" : A_LWPOLYLINE.P210 = namaunsur(1)
                Case "220" : A_LWPOLYLINE.P220 = namaunsur(1)
                Case "230" : A_LWPOLYLINE.P230 = namaunsur(1)
            End Select
            namaunsur(0) = ReadDXFCodes(sHandle, 0)
            namaunsur(1) = ReadDXFCodes(sHandle, 1)
        Loop

        ' All codes are written in this fixed order whether or not they appeared in the input;
        ' absent ones keep their initial value, and a per-vertex code gives one line per vertex.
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
        WriteDXFList(dHandle, "10", A_LWPOLYLINE.P10)
        WriteDXFList(dHandle, "20", A_LWPOLYLINE.P20)
        WriteDXFCodes(dHandle, "38", A_LWPOLYLINE.P38)
        WriteDXFCodes(dHandle, "39", A_LWPOLYLINE.P39)
        WriteDXFList(dHandle, "40", A_LWPOLYLINE.P40)
        WriteDXFList(dHandle, "41", A_LWPOLYLINE.P41)
        WriteDXFList(dHandle, "42", A_LWPOLYLINE.P42)
        WriteDXFCodes(dHandle, "43", A_LWPOLYLINE.P43)
        WriteDXFCodes(dHandle, "70", A_LWPOLYLINE.P70)
        WriteDXFCodes(dHandle, "90", A_LWPOLYLINE.P90)
        WriteDXFCodes(dHandle, "210", A_LWPOLYLINE.P210)
        WriteDXFCodes(dHandle, "220", A_LWPOLYLINE.P220)
        WriteDXFCodes(dHandle, "230", A_LWPOLYLINE.P230)
        Return namaunsur

L0:
        Return ""

    End Function

End Module
