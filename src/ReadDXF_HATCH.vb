' Copies the group code/value pairs of one HATCH entity from the reader to the writer. It first
' resets the shared A_Public fields and the module-level A_HATCH. It then reads pairs and stores
' each recognised code until a code 0, an ENDSEC value or the end of the stream. Finally it writes
' every stored field in a fixed order and returns the pair that stopped the loop. Input order is
' not kept: the common codes are always written first, then the HATCH codes in the order of the
' structure.
Option Strict Off
Option Explicit On

Module ReadDXF_HATCH
	
	''' <summary>
	''' Holds one string per group code. A code that appears more than once in the entity keeps only
	''' its last value.
	''' </summary>
	Private Structure T_HATCH
		Dim P11 As String '//ダミー（２Ｄベクトル）
		Dim P41 As String '//ダミー
		Dim P43 As String '// ボックスの上右位置
		Dim P44 As String '// テキストの左および右タブ境界の量
		Dim P45 As String '// 上行境界の幅
		Dim P46 As String '// 下行境界の幅
		Dim P47 As String '//ダミー
		Dim P52 As String '// 方位角
		Dim P53 As String '// 回転角
		Dim P63 As String '// 色
		Dim P70 As String '// パターン・ハッチのフラグ（ビット・コード値）：
		Dim P71 As String '// 関連フラグ（ハッチ・オブジェクト）
		Dim P72 As String '// ハッチ・エッジ・タイプ
		Dim P73 As String '// ソリッド・ハッチ
		Dim P75 As String '// ソリッド・ハッチ"The 75 code specifies the hatch style:
		Dim P76 As String '// ハッチ・パターン・タイプ
		Dim P77 As String '// パターンのダブル・フラグ
		Dim P78 As String '// 平行線の数
		Dim P79 As String '//ダミー
		Dim P92 As String
		Dim P93 As String
		Dim P97 As String '// ソース・ハッチ・オブジェクト
		Dim P98 As String '//ダミー（通常４）
		Dim P99 As String '// パターン定義線を表す、後に続くデータ・ラインの数
		Dim P210 As String '//ダミー（３Ｄベクトル）
		Dim P220 As String
		Dim P230 As String
		Dim P450 As String '//パターン・データのバージョン
		Dim P452 As String
		Dim P453 As String
		Dim P460 As String 'パターンの定義データ・ライン(7セットの値)
		Dim P461 As String
		Dim P462 As String
		Dim P470 As String
	End Structure
	''' <summary>
	''' Module-level, so it is shared by InitHATCH and WriteHATCH and keeps its values after a call.
	''' WriteHATCH resets it through InitHATCH before each read.
	''' </summary>
	Private A_HATCH As T_HATCH
	
	'//*VERGIN		:	INITIALIZE HATCH
	'//*RETURN		:	NON
	'//*ARGUMENT		:	NON
	'//*DATE 		:	2009.6.15
	Private Sub InitHATCH()
		'********************************************************************************************
		'//HATCH
		A_HATCH.P11 = "0"
		A_HATCH.P41 = "0"
		A_HATCH.P43 = "0"
		A_HATCH.P44 = "0"
		A_HATCH.P45 = "0"
		A_HATCH.P46 = "0"
		A_HATCH.P47 = "0"
		A_HATCH.P52 = "0"
		A_HATCH.P53 = "0"
		A_HATCH.P63 = "0"
		A_HATCH.P70 = "0"
		A_HATCH.P71 = "0"
		A_HATCH.P72 = "0"
		A_HATCH.P73 = "0"
		A_HATCH.P75 = "0"
		A_HATCH.P76 = "0"
		A_HATCH.P77 = "0"
		A_HATCH.P78 = "0"
		A_HATCH.P79 = "0"
		A_HATCH.P92 = "0"
		A_HATCH.P93 = "0"
		A_HATCH.P97 = "0"
		A_HATCH.P98 = "0"
		A_HATCH.P99 = "0"
		A_HATCH.P210 = "0"
		A_HATCH.P220 = "0"
		' Every field defaults to "0" except 230, which defaults to "1". These defaults are what
		' gets written when the input has no pair for that code.
		A_HATCH.P230 = "1"
		A_HATCH.P450 = "0"
		A_HATCH.P452 = "0"
		A_HATCH.P453 = "0"
		A_HATCH.P460 = "0"
		A_HATCH.P461 = "0"
		A_HATCH.P462 = "0"
		A_HATCH.P470 = "0"
		'********************************************************************************************
	End Sub
	
	'//   HATCHの結果をＤＸＦファイルに書き込む
	'// *ARGUMENT		:
	'//	 BYVAL sHandle As StreamReader      // READ ファイルのハンドル
	'//   BYVAL dHandle As StreamWriter      // WRITE ファイルのハンドル
	'// *RETURN		:	OK:最後に読んだコードとデータの配列 NG:空文字
	Public Function WriteHATCH(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter) As Object
		'*********************************************************************************************
		Dim A(1) As String '//データ用配列
		
		' The return value stays an empty string unless the function reaches its end. The caller
		' can therefore treat "" as failure.
		WriteHATCH = ""
		
		' A runtime error anywhere below jumps to ERROR_HANDLER and the function returns "". An
		' error while reading skips all writing. An error partway through writing leaves only part
		' of the entity written.
		On Error GoTo ERROR_HANDLER
		
		'//１．コードタイプとデータタイプの検出
		'//  0または1かをチェック。異なるとエラー
		'//１－１．配列の初期化
		'//１－２．パブリックの初期化
		InitPublic()
		'//１－３．HATCHの初期化
		InitHATCH()
		'//１－４．コードタイプとデータタイプの読込み
		'//　　　　詳細は、ReadDXFCodeの関数上に
		A(0) = ReadDXFCodes(sHandle, 0)
		' The pair is read code first, then value, into A(0) and A(1). The loop relies on both
		' being filled before its condition is tested.
		A(1) = ReadDXFCodes(sHandle, 1)
		
		' VB's And does not short-circuit, so CInt(A(0)) is evaluated on every pass and a
		' non-numeric code raises an error. Worked case: for pairs 8/"L1", 70/"1", 0/"LINE", the
		' first two are stored and the third stops the loop unstored. If the stream ends right
		' after a pair is read, that pair is not stored either.
		Do While CInt(A(0)) <> 0 And A(1) <> "ENDSEC" And Not sHandle.EndOfStream
			'//２．コマンドコードの検出
			Select Case A(0)
				'//２－１．共通項目の読込み
				'//　　　　詳細は、ReadDXFCodePublicの関数上に
				Case "6"
					A_Public.P6 = A(1) '//線種
				Case "8"
					A_Public.P8 = A(1) '//レイヤー
				Case "48"
					A_Public.P48 = A(1) '//線種ピッチ(2005.4.19ADD)
				Case "60"
					A_Public.P60 = A(1) '//可視可/不可
				Case "62"
					A_Public.P62 = A(1) '//線色
				Case "67"
					A_Public.P67 = A(1) '//ペーパー空間
				Case "370"
					A_Public.P370 = A(1) '//線の太さ
				Case "420"
					A_Public.P420 = A(1) '//線の色
				Case "430"
					A_Public.P430 = A(1) '//色の名前
				Case "440"
					A_Public.P440 = A(1) '//透過性
				' Codes are matched as exact strings. A code with no Case, such as 10, falls
				' through the Select and does not appear in the output.
				Case "11" '//ダミー（２Ｄベクトル）
					A_HATCH.P11 = A(1)
				Case "41" '//ダミー
					A_HATCH.P41 = A(1)
				Case "43" '// ボックスの上右位置
					A_HATCH.P43 = A(1)
				Case "44" '// テキストの左および右タブ境界の量
					A_HATCH.P44 = A(1)
				Case "45" '// 上行境界の幅
					A_HATCH.P45 = A(1)
				Case "46" '// 下行境界の幅
					A_HATCH.P46 = A(1)
				Case "47" '//ダミー
					A_HATCH.P47 = A(1)
				Case "52" '// 方位角
					A_HATCH.P52 = A(1)
				Case "53" '// 回転角
					A_HATCH.P53 = A(1)
				Case "63" '// 色
					A_HATCH.P63 = A(1)
				Case "70" '// パターン・ハッチのフラグ（ビット・コード値）：
					A_HATCH.P70 = A(1)
				Case "71" '// 関連フラグ（ハッチ・オブジェクト）
					A_HATCH.P71 = A(1)
				Case "72" '// ハッチ・エッジ・タイプ
					A_HATCH.P72 = A(1)
				Case "73" '// ソリッド・ハッチ
					A_HATCH.P73 = A(1)
				Case "75" '// ソリッド・ハッチ"The 75 code specifies the hatch style:
					A_HATCH.P75 = A(1)
				Case "76" '// ハッチ・パターン・タイプ
					A_HATCH.P76 = A(1)
				Case "77" '// パターンのダブル・フラグ
					A_HATCH.P77 = A(1)
				Case "78" '// 平行線の数
					A_HATCH.P78 = A(1)
				Case "79" '//ダミー
					A_HATCH.P79 = A(1)
				Case "92"
					' Codes 92 and 93 are overwritten on every occurrence, so only the last value
					' read reaches the output.
					A_HATCH.P92 = A(1)
				Case "93"
					A_HATCH.P93 = A(1)
				Case "97" '// ソース・ハッチ・オブジェクト
					A_HATCH.P97 = A(1)
				Case "98" '//ダミー（通常４）
					A_HATCH.P98 = A(1)
				Case "99" '// パターン定義線を表す、後に続くデータ・ラインの数
					A_HATCH.P99 = A(1)
				Case "210" '//ダミー（３Ｄベクトル）
					A_HATCH.P210 = A(1)
				Case "220"
					A_HATCH.P220 = A(1)
				Case "230"
					A_HATCH.P230 = A(1)
				Case "450" '//パターン・データのバージョン
					A_HATCH.P450 = A(1)
				Case "452"
					A_HATCH.P452 = A(1)
				Case "453"
					A_HATCH.P453 = A(1)
				Case "460" 'パターンの定義データ・ライン(7セットの値)
					A_HATCH.P460 = A(1)
				Case "461"
					A_HATCH.P461 = A(1)
				Case "462"
					A_HATCH.P462 = A(1)
				Case "470"
					A_HATCH.P470 = A(1)
			End Select
			'********************************************************************************************
			A(0) = ReadDXFCodes(sHandle, 0)
			' Reading the next pair here, at the end of the body, means the pair that ends the
			' loop is never handled by the Select.
			A(1) = ReadDXFCodes(sHandle, 1)
		Loop
		
		'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
		'//３．書込み処理
		'//　　　　詳細は、WriteDXFCode_Publicの関数上に
		'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
		'//３－１．共通コマンドの書込み
		WriteDXFCodes(dHandle, "6", A_Public.P6) '//線種
		' Writing starts only after the whole entity has been read, so all values come from
		' A_Public and A_HATCH, not from the stream.
		WriteDXFCodes(dHandle, "8", A_Public.P8) '//レイヤー
		WriteDXFCodes(dHandle, "48", A_Public.P48) '//線種ピッチ(2005.4.19ADD)
		WriteDXFCodes(dHandle, "60", A_Public.P60) '//可視可/不可
		WriteDXFCodes(dHandle, "62", A_Public.P62) '//線色
		WriteDXFCodes(dHandle, "67", A_Public.P67) '//ペーパー空間
		WriteDXFCodes(dHandle, "370", A_Public.P370) '//線の太さ
		WriteDXFCodes(dHandle, "420", A_Public.P420) '//線の色
		WriteDXFCodes(dHandle, "430", A_Public.P430) '//色の名前
		WriteDXFCodes(dHandle, "440", A_Public.P440) '//透過性
		'********************************************************************************************
		WriteDXFCodes(dHandle, "11", A_HATCH.P11) '//ダミー（２Ｄベクトル）
		WriteDXFCodes(dHandle, "41", A_HATCH.P41) '//ダミー
		WriteDXFCodes(dHandle, "43", A_HATCH.P43) '// ボックスの上右位置
		WriteDXFCodes(dHandle, "44", A_HATCH.P44) '// テキストの左および右タブ境界の量
		WriteDXFCodes(dHandle, "45", A_HATCH.P45) '// 上行境界の幅
		WriteDXFCodes(dHandle, "46", A_HATCH.P46) '// 下行境界の幅
		WriteDXFCodes(dHandle, "47", A_HATCH.P47) '//ダミー
		WriteDXFCodes(dHandle, "52", A_HATCH.P52) '// 方位角
		WriteDXFCodes(dHandle, "53", A_HATCH.P53) '// 回転角
		WriteDXFCodes(dHandle, "63", A_HATCH.P63) '// 色
		WriteDXFCodes(dHandle, "70", A_HATCH.P70) '// パターン・ハッチのフラグ（ビット・コード値）：
		WriteDXFCodes(dHandle, "71", A_HATCH.P71) '// 関連フラグ（ハッチ・オブジェクト）
		WriteDXFCodes(dHandle, "72", A_HATCH.P72) '// ハッチ・エッジ・タイプ
		WriteDXFCodes(dHandle, "73", A_HATCH.P73) '// ソリッド・ハッチ
		WriteDXFCodes(dHandle, "75", A_HATCH.P75) '// ソリッド・ハッチ"The 75 code specifies the hatch style:
		WriteDXFCodes(dHandle, "76", A_HATCH.P76) '// ハッチ・パターン・タイプ
		WriteDXFCodes(dHandle, "77", A_HATCH.P77) '// パターンのダブル・フラグ
		WriteDXFCodes(dHandle, "78", A_HATCH.P78) '// 平行線の数
		WriteDXFCodes(dHandle, "79", A_HATCH.P79) '//ダミー
		WriteDXFCodes(dHandle, "92", A_HATCH.P92)
		WriteDXFCodes(dHandle, "93", A_HATCH.P93)
		WriteDXFCodes(dHandle, "97", A_HATCH.P97) '// ソース・ハッチ・オブジェクト
		WriteDXFCodes(dHandle, "98", A_HATCH.P98) '//ダミー（通常４）
		WriteDXFCodes(dHandle, "99", A_HATCH.P99) '// パターン定義線を表す、後に続くデータ・ラインの数
		WriteDXFCodes(dHandle, "210", A_HATCH.P210) '//ダミー（３Ｄベクトル）
		WriteDXFCodes(dHandle, "220", A_HATCH.P220)
		' Without a 230 pair in the input, this passes the default "1" set in InitHATCH.
		WriteDXFCodes(dHandle, "230", A_HATCH.P230)
		WriteDXFCodes(dHandle, "450", A_HATCH.P450) '//パターン・データのバージョン
		WriteDXFCodes(dHandle, "452", A_HATCH.P452)
		WriteDXFCodes(dHandle, "453", A_HATCH.P453)
		WriteDXFCodes(dHandle, "460", A_HATCH.P460) 'パターンの定義データ・ライン(7セットの値)
		WriteDXFCodes(dHandle, "461", A_HATCH.P461)
		WriteDXFCodes(dHandle, "462", A_HATCH.P462)
		WriteDXFCodes(dHandle, "470", A_HATCH.P470)
		'********************************************************************************************
		
		WriteHATCH = A
		
		' This exit is reached only after all writes, with the result set to A, the pair that
		' stopped the loop (for example "0" and "LINE"). Returning it hands the already-consumed
		' pair back to the caller. The handler label below does nothing, so an error leaves the
		' result as "".
		Exit Function
ERROR_HANDLER: 
	End Function
End Module
