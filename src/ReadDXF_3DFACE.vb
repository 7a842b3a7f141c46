Imports System.IO

''' <summary>
''' Copies one 3DFACE entity from a DXF source stream to a destination stream, rewriting it as a
''' fixed set of group codes.
''' </summary>
Module ReadDXF_3DFACE
    ''' <summary>
    ''' Group-code values kept as text. In DXF, 10/20/30, 11/21/31, 12/22/32 and 13/23/33 are the X,
    ''' Y and Z of the four corners, and 70 holds the invisible-edge flags.
    ''' </summary>
    Private Structure T_3DFACE
        Public P10 As String
        Public P11 As String
        Public P12 As String
        Public P13 As String
        Public P20 As String
        Public P21 As String
        Public P22 As String
        Public P23 As String
        Public P30 As String
        Public P31 As String
        Public P32 As String
        Public P33 As String
        Public P70 As String
    End Structure
    ''' <summary>
    ''' A single shared instance, so its fields must be reset before each entity is read.
    ''' </summary>
    Private A_3DFACE As T_3DFACE

    ''' <summary>
    ''' Every field defaults to "0", which is what gets written for any code the source entity
    ''' omits.
    ''' </summary>
    Private Sub Init3DFACE()
        A_3DFACE.P10 = "0"
        A_3DFACE.P11 = "0"
        A_3DFACE.P12 = "0"
        A_3DFACE.P13 = "0"
        A_3DFACE.P20 = "0"
        A_3DFACE.P21 = "0"
        A_3DFACE.P22 = "0"
        A_3DFACE.P23 = "0"
        A_3DFACE.P30 = "0"
        A_3DFACE.P31 = "0"
        A_3DFACE.P32 = "0"
        A_3DFACE.P33 = "0"
        A_3DFACE.P70 = "0"
    End Sub

    ''' <summary>
    ''' Reads code/value pairs until code 0, a value of ENDSEC or the end of the stream. Returns the
    ''' two-element array holding the pair that stopped the loop, so the caller can carry on from
    ''' it, or "" on any error, such as a non-numeric code rejected by CInt.
    ''' </summary>
    Public Function Write3DFACE(ByVal sHandle As StreamReader, ByVal dHandle As StreamWriter) As Object
        Dim comCodes(1) As String

        On Error GoTo panErr
        InitPublic()
        Init3DFACE()

        comCodes(0) = ReadDXFCodes(sHandle, 0)
        comCodes(1) = ReadDXFCodes(sHandle, 1)
        ' A repeated code overwrites the earlier value, and codes not listed below are dropped
        ' from the output.
        Do While CInt(comCodes(0)) <> 0 And comCodes(1) <> "ENDSEC" And Not (sHandle.EndOfStream)
            Select Case comCodes(0)
                Case "6"
                    A_Public.P6 = comCodes(1)
                Case "8"
                    A_Public.P8 = comCodes(1)
                Case "48"
                    A_Public.P48 = comCodes(1)
                Case "60"
                    A_Public.P60 = comCodes(1)
                Case "62"
                    A_Public.P62 = comCodes(1)
                Case "67"
                    A_Public.P67 = comCodes(1)
                Case "370"
                    A_Public.P370 = comCodes(1)
                Case "420"
                    A_Public.P420 = comCodes(1)
                Case "430"
                    A_Public.P430 = comCodes(1)
                Case "440"
                    A_Public.P440 = comCodes(1)
                Case "10"
                    A_3DFACE.P10 = comCodes(1)
                Case "11"
                    A_3DFACE.P11 = comCodes(1)
                Case "12"
                    A_3DFACE.P12 = comCodes(1)
                Case "13"
                    A_3DFACE.P13 = comCodes(1)
                Case "20"
                    A_3DFACE.P20 = comCodes(1)
                Case "21"
                    A_3DFACE.P21 = comCodes(1)
                Case "22"
                    A_3DFACE.P22 = comCodes(1)
                Case "23"
                    A_3DFACE.P23 = comCodes(1)
                Case "30"
                    A_3DFACE.P30 = comCodes(1)
                Case "31"
                    A_3DFACE.P31 = comCodes(1)
                Case "32"
                    A_3DFACE.P32 = comCodes(1)
                Case "33"
                    A_3DFACE.P33 = comCodes(1)
                Case "70"
                    A_3DFACE.P70 = comCodes(1)
            End Select
            comCodes(0) = ReadDXFCodes(sHandle, 0)
            comCodes(1) = ReadDXFCodes(sHandle, 1)
        Loop

        ' Output order is fixed: shared properties first, then corner coordinates, then flags,
        ' whatever order the source used.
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
        WriteDXFCodes(dHandle, "10", A_3DFACE.P10)
        WriteDXFCodes(dHandle, "11", A_3DFACE.P11)
        WriteDXFCodes(dHandle, "12", A_3DFACE.P12)
        WriteDXFCodes(dHandle, "13", A_3DFACE.P13)
        WriteDXFCodes(dHandle, "20", A_3DFACE.P20)
        WriteDXFCodes(dHandle, "21", A_3DFACE.P21)
        WriteDXFCodes(dHandle, "22", A_3DFACE.P22)
        WriteDXFCodes(dHandle, "23", A_3DFACE.P23)
        WriteDXFCodes(dHandle, "30", A_3DFACE.P30)
        WriteDXFCodes(dHandle, "31", A_3DFACE.P31)
        WriteDXFCodes(dHandle, "32", A_3DFACE.P32)
        WriteDXFCodes(dHandle, "33", A_3DFACE.P33)
        WriteDXFCodes(dHandle, "70", A_3DFACE.P70)

        Write3DFACE = comCodes
        Exit Function


panErr:
        Write3DFACE = ""
        Exit Function
    End Function

End Module
