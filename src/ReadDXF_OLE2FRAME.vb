''' <summary>
''' Copies one OLE2FRAME entity from a DXF reader to a writer. WriteOLE2FRAME resets the shared
''' A_Public and the module-level A_OLE2FRAME, then reads code/value pairs until the next code 0,
''' ENDSEC or end of stream. It keeps the listed codes and writes them back in a fixed order, with
''' defaults for those absent. Unlisted codes are dropped, and the pair that ended the loop is
''' returned.
''' </summary>
Module ReadDXF_OLE2FRAME
    ''' <summary>
    ''' The corners 10/20/30 and 11/21/31 are copied as text and never parsed, so the source number
    ''' format is kept. The binary data's 310 chunks are joined in file order.
    ''' </summary>
    Private Structure T_OLE2FRAME
        Dim P3 As String
        Dim P10 As String
        Dim P11 As String
        Dim P20 As String
        Dim P21 As String
        Dim P30 As String
        Dim P31 As String
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P90 As String
        Dim P310 As String
    End Structure
    Private A_OLE2FRAME As T_OLE2FRAME
    ''' <summary>
    ''' A missing coordinate, number or flag is written as "0" rather than left out, missing text
    ''' or data as "".
    ''' </summary>
    Private Sub InitOLE2FRAME()
        A_OLE2FRAME.P3 = ""
        A_OLE2FRAME.P10 = "0"
        A_OLE2FRAME.P11 = "0"
        A_OLE2FRAME.P20 = "0"
        A_OLE2FRAME.P21 = "0"
        A_OLE2FRAME.P30 = "0"
        A_OLE2FRAME.P31 = "0"
        A_OLE2FRAME.P70 = "0"
        A_OLE2FRAME.P71 = "0"
        A_OLE2FRAME.P72 = "0"
        A_OLE2FRAME.P90 = "0"
        A_OLE2FRAME.P310 = ""
    End Sub


    ''' <summary>
    ''' The reader must stand just after the entity's code 0 pair. A non-numeric code fails CInt,
    ''' and any error jumps to label 100, so the function returns "" rather than the pair, possibly
    ''' after part of the entity was already written.
    ''' </summary>
    Public Function WriteOLE2FRAME(ByVal sHandle As IO.StreamReader, ByVal dHandle As IO.StreamWriter)
        On Error GoTo 100
        Dim Data(1) As String

        InitPublic()
        InitOLE2FRAME()

        Data(0) = ReadDXFCodes(sHandle, 0)
        Data(1) = ReadDXFCodes(sHandle, 1)

        ' Codes are matched as strings, one Case each, and the shared codes go to A_Public. A
        ' repeated code keeps only its last value, except 310, which accumulates.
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

                Case "70" : A_OLE2FRAME.P70 = Data(1)
                Case "3" : A_OLE2FRAME.P3 = Data(1)
                Case "10" : A_OLE2FRAME.P10 = Data(1)
                Case "20" : A_OLE2FRAME.P20 = Data(1)
                Case "30" : A_OLE2FRAME.P30 = Data(1)
                Case "11" : A_OLE2FRAME.P11 = Data(1)
                Case "21" : A_OLE2FRAME.P21 = Data(1)
                Case "31" : A_OLE2FRAME.P31 = Data(1)
                Case "71" : A_OLE2FRAME.P71 = Data(1)
                Case "72" : A_OLE2FRAME.P72 = Data(1)
                Case "90" : A_OLE2FRAME.P90 = Data(1)
                ' With 310 lines AB then CD, P310 becomes ABCD and is written back as a single 310
                ' value.
                Case "310" : A_OLE2FRAME.P310 = A_OLE2FRAME.P310 & Data(1)
            End Select

            Data(0) = ReadDXFCodes(sHandle, 0)
            Data(1) = ReadDXFCodes(sHandle, 1)

        End While

        ' The shared codes are written before the entity's own, each one passed to WriteDXFCodes
        ' even when the source lacked it, carrying whatever InitPublic set.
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

        ' Version and name first, then the corners grouped by axis (10, 11, 20, 21, 30, 31), not
        ' point by point, then the data. This fixed order does not depend on the source.
        WriteDXFCodes(dHandle, "70", A_OLE2FRAME.P70)
        WriteDXFCodes(dHandle, "3", A_OLE2FRAME.P3)
        WriteDXFCodes(dHandle, "10", A_OLE2FRAME.P10)
        WriteDXFCodes(dHandle, "11", A_OLE2FRAME.P11)
        WriteDXFCodes(dHandle, "20", A_OLE2FRAME.P20)
        WriteDXFCodes(dHandle, "21", A_OLE2FRAME.P21)
        WriteDXFCodes(dHandle, "30", A_OLE2FRAME.P30)
        WriteDXFCodes(dHandle, "31", A_OLE2FRAME.P31)
        WriteDXFCodes(dHandle, "71", A_OLE2FRAME.P71)
        WriteDXFCodes(dHandle, "72", A_OLE2FRAME.P72)
        WriteDXFCodes(dHandle, "90", A_OLE2FRAME.P90)
        WriteDXFCodes(dHandle, "310", A_OLE2FRAME.P310)

        ' Data holds the pair that stopped the loop, normally the next entity's code 0 and its
        ' value.
        Return Data
100:
        Return ""
    End Function
End Module
