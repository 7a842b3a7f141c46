''' <summary>
''' Stores a binary file on a card through RWESeal.dll and restores it, carrying the data as a hex
''' string of two characters per byte. WriteBinFileInCard hex-encodes the file with BinFileToHexStr
''' and passes the string to WriteSignFile. ReadBinFileInCard gets the string back through
''' ReadHexStrInCard and turns each character pair back into a byte. A DLL call that returns 0 is
''' treated as failure.
''' </summary>
Module RWHexFileInCard
Public Declare Function WriteSignFile Lib "RWESeal.dll" (ByVal inData As String, ByVal PINCode As String) As Long
Public Declare Function ReadSignFile Lib "RWESeal.dll" (ByVal oData As String, ByVal PINCode As String) As Long
Public Declare Function CreateSignFile Lib "RWESeal.dll" () As Long
Public Declare Sub GetErrInfo Lib "RWESeal.dll" (ByVal ErrInfo As String)

Public Function InitCard() As Boolean
   On Error Resume Next
   If CreateSignFile() = 0 Then
      InitCard = False
   Else
      InitCard = True
   End If
End Function

Public Function WriteBinFileInCard(ByVal BinFileName As String, ByVal PINCode As String) As Boolean
   On Error Resume Next
   ' A PIN made only of spaces is sent as empty, but a PIN with content keeps its surrounding
   ' spaces.
   If Len(Trim$(PINCode)) = 0 Then PINCode = ""
   Dim inData As String
   inData = BinFileToHexStr(BinFileName)
   ' An unreadable file gives "", and nothing is written over what the card holds.
   If inData = "" Then Exit Function
   If WriteSignFile(inData, PINCode) = 0 Then
      WriteBinFileInCard = False
   Else
      WriteBinFileInCard = True
   End If
End Function

Public Function ReadBinFileInCard(ByVal BinFileName As String, ByVal PINCode As String) As Boolean
   On Error GoTo ErrL
   If Len(Trim$(PINCode)) = 0 Then PINCode = ""
   Dim HexStr As String
   Dim i As Long
   Dim inByte() As Byte, str As String

   HexStr = ReadHexStrInCard(PINCode)
   str = ""
   i = 0
   ' Each pass takes two characters off the front and grows the array by one, so "0A1F" yields two
   ' bytes.
   Do While Len(HexStr) > 0
      If i = 0 Then
         ReDim inByte(i)
      Else
         ReDim Preserve inByte(i)
      End If
      str = Left$(HexStr, 2)
      HexStr = Right$(HexStr, Len(HexStr) - 2)
      inByte(i) = B_To_D(H_To_B(str))
      i = i + 1
   Loop
   ' An empty hex string leaves i at 0 and falls into ErrL, so no file is written and False is
   ' returned.
   If i > 0 Then
      My.Computer.FileSystem.WriteAllBytes(BinFileName, inByte, False)
      ReadBinFileInCard = True
      Exit Function
   End If
ErrL:
   ReadBinFileInCard = False
End Function

Private Function ReadHexStrInCard(ByVal PINCode As String) As String
   On Error GoTo ErrL
   ReadHexStrInCard = ""
   Dim iPos As Integer
   Dim str As String

   ' The DLL fills this NUL-padded buffer, and the card text is taken up to the first NUL.
   str = StrDup(32000, Chr(0))
   If ReadSignFile(str, PINCode) = 0 Then
      ReadHexStrInCard = ""
      Exit Function
   Else
      iPos = InStr(1, str, Chr(0))
      ReadHexStrInCard = Left$(str, iPos - 1)
   End If

ErrL:
End Function

'返回的十六进制数为大写
Private Function BinFileToHexStr(BinFileName As String) As String
   On Error GoTo ErrL
   BinFileToHexStr = ""
   Dim inByte() As Byte, str As String
   Dim i As Long, temp As String

   inByte = My.Computer.FileSystem.ReadAllBytes(BinFileName)

   str = ""
   For i = LBound(inByte) To UBound(inByte)
      temp = Hex(inByte(i))
      ' A single digit is padded, so byte 10 gives "A" and then "0A", and every byte takes exactly
      ' two characters.
      If Len(temp) = 1 Then temp = "0" + temp
      str = str + temp
   Next i
   BinFileToHexStr = str
   Exit Function
ErrL:
End Function

End Module
