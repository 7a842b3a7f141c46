''' <summary>
''' Reads the group-code/value pairs of one XLINE entity from a DXF text reader and writes them to a
''' writer in a fixed order. Shared entity properties go into A_Public, which InitPublic resets, and
''' point values go into the module-level A_XLINE, which InitXLINE resets, so each call starts from
''' defaults. Reading stops at the next group code 0, at an ENDSEC value, or at the end of the
''' stream. The pair that stopped it is returned so the caller can handle it.
''' </summary>
Module ReadDXF_XLINE
Private Structure T_XLINE
      Dim P10 As String '直线起点X坐标
      Dim P11 As String '直线终点X坐标         
      Dim P20 As String '直线起点Y坐标         
      Dim P21 As String '直线终点Y坐标         
      Dim P30 As String '直线起点Z坐标        
      Dim P31 As String '直线终点Z坐标       
End Structure

''' <summary>
''' Kept at module level and shared by every call, so WriteXLINE must reset it before reading.
''' </summary>
Private A_XLINE As T_XLINE

Private Sub InitXLINE()
      ' Coordinates that are absent from the input are still written, with the value "0".
      A_XLINE.P10 = "0"
      A_XLINE.P11 = "0"
      A_XLINE.P20 = "0"
      A_XLINE.P21 = "0"
      A_XLINE.P30 = "0"
      A_XLINE.P31 = "0"

End Sub


      '----------------------------------------------------------
      '读写construction line 图元相关组码
      '参数: sHandle,文本文件指针
      '      dHandle,写数据缓存指针
      '说明:当遇到下一个图元码时,把结果送出
      '      遇到下一个图元则退出
      '--------------------------------
Public Function WriteXLINE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter)
      On Error GoTo err
      ' Index 0 holds the group code and index 1 holds its value.
      Dim strResult(1) As String
      WriteXLINE = ""
      '1.初始化
      InitPublic()
      InitXLINE()
      '2.读码值
      strResult(0) = ReadDXFCodes(sHandle, 0)
      strResult(1) = ReadDXFCodes(sHandle, 1)
      ' If a group code is not numeric, CInt raises an error and control goes to err.
      Do While CInt(strResult(0)) <> 0 And strResult(1) <> "ENDSEC" And Not sHandle.EndOfStream
            ' Codes not listed here are read and dropped.
            Select Case strResult(0)
                  Case "6"
                        A_Public.P6 = strResult(1) '线型名称
                        '8 图层信息
                  Case "8"
                        A_Public.P8 = strResult(1) '图层信息
                  Case "48"
                        A_Public.P48 = strResult(1) '线型比例
                        '60 图元可见性
                  Case "60"
                        A_Public.P60 = strResult(1) '图元可见性
                        '62 颜色信息
                  Case "62"
                        A_Public.P62 = strResult(1) '颜色信息
                        '67 空间信息
                  Case "67"
                        A_Public.P67 = strResult(1) '空间信息(只在模型空间和布局空间中有图元)
                        '370 线宽
                  Case "370"
                        A_Public.P370 = strResult(1) '线宽
                        '420 杂项(缺省为0)
                  Case "420"
                        A_Public.P420 = strResult(1) 'RGB真彩色
                  Case "430"
                        A_Public.P430 = strResult(1)
                        '440 杂项(缺省为0)
                  Case "440"
                        A_Public.P440 = strResult(1) 'RGB真彩色
                        '10 X坐标
                  Case "10"
                        A_XLINE.P10 = strResult(1)
                        '------------------------------------------------------------------------------
                  Case "20"
                        A_XLINE.P20 = strResult(1)
                  Case "30"
                        A_XLINE.P30 = strResult(1)
                        '11 X坐标
                  Case "11"
                        A_XLINE.P11 = strResult(1)
                        '21 Y坐标
                  Case "21"
                        A_XLINE.P21 = strResult(1)
                        '------------------------------------------------------------------------------
                  Case "31"
                        A_XLINE.P31 = strResult(1)
            End Select
            strResult(0) = ReadDXFCodes(sHandle, 0)
            strResult(1) = ReadDXFCodes(sHandle, 1)
      Loop
      '-----------------------------------------------
      '开始写内容到缓存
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

      WriteDXFCodes(dHandle, "10", A_XLINE.P10)

      WriteDXFCodes(dHandle, "11", A_XLINE.P11)
      WriteDXFCodes(dHandle, "20", A_XLINE.P20)
      WriteDXFCodes(dHandle, "21", A_XLINE.P21)
      WriteDXFCodes(dHandle, "30", A_XLINE.P30)
      WriteDXFCodes(dHandle, "31", A_XLINE.P31)

      ' Returns the pair that ended the loop, for example code "0" with the next entity's name, so
      ' the caller need not read it again. On error a plain "" comes back instead of the array.
      Return strResult
err:
      Return ""
End Function
End Module
