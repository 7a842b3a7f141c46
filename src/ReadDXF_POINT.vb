''' <summary>
''' Copies one POINT entity from a DXF reader to a writer. WritePOINT resets A_Public and A_POINT,
''' reads code/value pairs until the next code 0, ENDSEC or end of stream, and keeps the listed
''' codes as raw text. It then writes them back in a fixed order. Unlisted codes are dropped, and
''' the pair that ended the loop is returned, or "" after any error.
''' </summary>
Module ReadDXF_POINT
    Private Structure T_POINT
        Dim P10 As String
        Dim P20 As String
        Dim P30 As String
        Dim P39 As String
        Dim P50 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure
    Private A_POINT As T_POINT
    ''' <summary>
    ''' Absent codes are written as "0" except 230. A point without 210, 220 and 230 therefore gets
    ''' the extrusion direction 0, 0, 1 rather than a zero vector.
    ''' </summary>
    Private Sub InitPOINT()
        A_POINT.P10 = "0"
        A_POINT.P20 = "0"
        A_POINT.P30 = "0"
        A_POINT.P39 = "0"
        A_POINT.P50 = "0"
        A_POINT.P210 = "0"
        A_POINT.P220 = "0"
        A_POINT.P230 = "1"
    End Sub

    Public Function WritePOINT(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        On Error GoTo 100
        Dim Data(1) As String

        InitPublic()
        InitPOINT()

        Data(0) = ReadDXFCodes(sHandle, 0)
        Data(1) = ReadDXFCodes(sHandle, 1)

        ' A repeated code keeps its last value. A pair read as the stream ends stops the loop
        ' before the Select, so it is not stored.
        While CInt(Data(0)) <> 0 And Data(1) <> "ENDSEC" And sHandle.EndOfStream = False

            Select Case Data(0)
                Case "6" : A_Public.P6 = Data(1)
                Case "8" : A_Public.P8 = Data(1)
                Case "48" : A_Public.P48 = Data(1)
                Case "60" : A_Public.P60 = Data(1)
                Case "62" : A_Public.P62 = Data(1)
                Case "67" : A_Public.P67 = Data(1)
                Case "370" : A_Public.P370 = Data(1)
                Case "420" : A_Public.P420 = Data(1)
                Case "430" : A_Public.P430 = Data(1)
                Case "440" : A_Public.P440 = Data(1)

                Case "10" : A_POINT.P10 = Data(1)
                Case "20" : A_POINT.P20 = Data(1)
                Case "30" : A_POINT.P30 = Data(1)
                Case "39" : A_POINT.P39 = Data(1)
                Case "50" : A_POINT.P50 = Data(1)
                Case "210" : A_POINT.P210 = Data(1)
                Case "220" : A_POINT.P220 = Data(1)
                Case "230" : A_POINT.P230 = Data(1)
            End Select

            Data(0) = ReadDXFCodes(sHandle, 0)
            Data(1) = ReadDXFCodes(sHandle, 1)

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

        ' The coordinates, then 39 and 50, then the direction codes 210 to 230 are written in this
        ' order, whatever order the source used.
        WriteDXFCodes(dHandle, "10", A_POINT.P10)
        WriteDXFCodes(dHandle, "20", A_POINT.P20)
        WriteDXFCodes(dHandle, "30", A_POINT.P30)
        WriteDXFCodes(dHandle, "39", A_POINT.P39)
        WriteDXFCodes(dHandle, "50", A_POINT.P50)
        WriteDXFCodes(dHandle, "210", A_POINT.P210)
        WriteDXFCodes(dHandle, "220", A_POINT.P220)
        WriteDXFCodes(dHandle, "230", A_POINT.P230)

        Return Data
100:
        Return ""
    End Function
End Module
