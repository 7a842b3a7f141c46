' Copies the header of one polyline entity from a DXF reader to a writer as a fixed list of value
' lines. WritePOLYLINE first resets the shared A_Public fields and this module's A_POLYLINE record
' to defaults. It then reads code and value pairs through ReadDXFCodes until the next code 0, an
' ENDSEC value or the end of the stream, storing each known code in its field. Finally it writes
' every field through WriteDXFCodes, which writes only the value, rounded by the code's range, and
' returns the pair that stopped the loop so the caller can continue from the next entity.
Option Explicit On

Module ReadDXF_POLYLINE
    ''' <summary>
    ''' One string per kept group code, named P plus the code; values stay as read text until
    ''' WriteDXFCodes formats them on output.
    ''' </summary>
    Private Structure T_POLYLINE
        Dim P30 As String
        Dim P39 As String
        Dim P40 As String
        Dim P41 As String
        Dim P70 As String
        Dim P71 As String
        Dim P72 As String
        Dim P73 As String
        Dim P74 As String
        Dim P75 As String
        Dim P210 As String
        Dim P220 As String
        Dim P230 As String
    End Structure
    ''' <summary>
    ''' Module-level record shared by the calls in this file; it holds the last entity read until
    ''' the next InitPOLYLINE.
    ''' </summary>
    Dim A_POLYLINE As T_POLYLINE

    '初始化
    Private Sub InitPOLYLINE()
        A_POLYLINE.P30 = "0"
        A_POLYLINE.P39 = "0"
        A_POLYLINE.P40 = "0"
        A_POLYLINE.P41 = "0"
        A_POLYLINE.P70 = "0"
        A_POLYLINE.P71 = "0"
        A_POLYLINE.P72 = "0"
        A_POLYLINE.P73 = "0"
        A_POLYLINE.P74 = "0"
        A_POLYLINE.P75 = "0"
        A_POLYLINE.P210 = "0"
        A_POLYLINE.P220 = "0"
        ' Codes 210, 220 and 230 are the DXF extrusion direction, so the default is the vector 0,
        ' 0, 1 rather than all zeros; written back, 230 becomes 1.0.
        A_POLYLINE.P230 = "1"
    End Sub

    Public Function WritePOLYLINE(sHandle As IO.StreamReader, dHandle As IO.StreamWriter)
        Dim strCode() As String
        On Error GoTo Err
        ReDim strCode(1)
        InitPublic()
        InitPOLYLINE()
        ' The first pair is read before the loop so its condition can test it; a code of 0 or an
        ' ENDSEC value here means nothing is stored and only defaults are written.
        strCode(0) = ReadDXFCodes(sHandle, 0)
        strCode(1) = ReadDXFCodes(sHandle, 1)
        ' A code that is not a whole number makes CInt fail, which jumps to Err and returns an
        ' empty string without writing anything.
        Do While (Not CInt(strCode(0)) = 0) And (Not strCode(1) = "ENDSEC") And (Not sHandle.EndOfStream)
            ' Codes not listed are read and dropped; a code seen twice keeps its last value.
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
                Case "30"
                    A_POLYLINE.P30 = strCode(1)
                Case "39"
                    A_POLYLINE.P39 = strCode(1)
                Case "40"
                    A_POLYLINE.P40 = strCode(1)
                Case "41"
                    A_POLYLINE.P41 = strCode(1)
                Case "70"
                    A_POLYLINE.P70 = strCode(1)
                Case "71"
                    A_POLYLINE.P71 = strCode(1)
                Case "72"
                    A_POLYLINE.P72 = strCode(1)
                Case "73"
                    A_POLYLINE.P73 = strCode(1)
                Case "74"
                    A_POLYLINE.P74 = strCode(1)
                Case "75"
                    A_POLYLINE.P75 = strCode(1)
                Case "210"
                    A_POLYLINE.P210 = strCode(1)
                Case "220"
                    A_POLYLINE.P220 = strCode(1)
                Case "230"
                    A_POLYLINE.P230 = strCode(1)
            End Select
            strCode(0) = ReadDXFCodes(sHandle, 0)
            strCode(1) = ReadDXFCodes(sHandle, 1)
        Loop

        ' Only values are written, in this fixed order, so whatever reads the output must know the
        ' order; for example, P40 of 0.25 becomes 0.3 and P70 of 1 stays 1.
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
        WriteDXFCodes(dHandle, "30", A_POLYLINE.P30)
        WriteDXFCodes(dHandle, "39", A_POLYLINE.P39)
        WriteDXFCodes(dHandle, "40", A_POLYLINE.P40)
        WriteDXFCodes(dHandle, "41", A_POLYLINE.P41)
        WriteDXFCodes(dHandle, "70", A_POLYLINE.P70)
        WriteDXFCodes(dHandle, "71", A_POLYLINE.P71)
        WriteDXFCodes(dHandle, "72", A_POLYLINE.P72)
        WriteDXFCodes(dHandle, "73", A_POLYLINE.P73)
        WriteDXFCodes(dHandle, "74", A_POLYLINE.P74)
        WriteDXFCodes(dHandle, "75", A_POLYLINE.P75)
        WriteDXFCodes(dHandle, "210", A_POLYLINE.P210)
        WriteDXFCodes(dHandle, "220", A_POLYLINE.P220)
        WriteDXFCodes(dHandle, "230", A_POLYLINE.P230)
        ' Returns the pair that ended the loop, usually code 0 and the next entity's name in
        ' capitals, so that entity is not lost.
        Return strCode
Err:
        Return ""
    End Function
End Module
