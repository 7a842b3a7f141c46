Option Strict Off
Option Explicit On

''' <summary>
''' Follows the same flow as the HATCH copier, for one IMAGE entity.
''' </summary>
Module ReadDXF_IMAGE
	
	''' <summary>
	''' Holds one string per group code, with each coordinate code in its own field. A repeated code
	''' keeps only its last value, but for the clip boundary's vertices (14, 24), which keep them all.
	''' </summary>
	Private Structure T_IMAGE
		Dim P10 As String '// Definition point insertion point
		Dim P11 As String '// イメージに適用される表示プロパティの集合
		Dim P12 As String '// イメージの高さおよび幅（ベクトルとして）のサイズを定義します。これは、イメージの他のコーナーを決めるために使用されるベクトル(U,V)の場合があります。
		Dim P13 As String '// 高さおよび幅を表す(U, V)ベクトルは、イメージのサイズが変更される場合、各フレームにおいてユニット数およびピクセル数にクランプされます。サイズ変更オプションに比例している場合、最小の１つよりも大きい（ユニット関係なし）になるように制限されます。これは、サイズ変更プロパティのうち１つにより設定されます。
		Dim P14 As String '// Clip boundary vertices, all of them
		Dim P20 As String '// Convert IMAGE to meesches
		Dim P21 As String '// この定数は以下の値に設定されます（0<> input:0)
		Dim P22 As String
		Dim P23 As String
		Dim P24 As String
		Dim P30 As String '// This constant is set to the following values: （1<> input:0)
		Dim P31 As String
		Dim P32 As String
		Dim P70 As String '// このデータは、バージョン番号として解釈する場合、値はゼロでなければいけません。
		Dim P71 As String '// 因続くフラグは以下のプロパティを表す
		Dim P90 As String '// クラス・バージョン（値０ must be 0）
		Dim P91 As String '//  クラス・バージョン（値０ must be 0）
		Dim P280 As String '//  クラス・バージョン（値０ must be 0）
		Dim P281 As String '//  クラス・バージョン（値０ must be 50）
		Dim P282 As String '//  クラス・バージョン（値０ must be 50）
		Dim P283 As String '//  クラス・バージョン（値０ must be 0）
		Dim P340 As String '// Image definition's handle
		
	End Structure
	
	''' <summary>
	''' Every call shares this copy, and InitIMAGE resets it on each call.
	''' </summary>
	Private A_IMAGE As T_IMAGE
	
	'//*VERGIN		:	INITIALIZE IMAGE
	'//*RETURN		:	NON
	'//*ARGUMENT		:	NON
	'//*DATE 		:	2009.6.15
	Private Sub InitIMAGE()
		'********************************************************************************************
		'//IMAGE
		A_IMAGE.P10 = "0"
		A_IMAGE.P11 = "0"
		A_IMAGE.P12 = "0"
		A_IMAGE.P13 = "0"
		A_IMAGE.P14 = ""
		A_IMAGE.P20 = "0"
		A_IMAGE.P21 = "0"
		A_IMAGE.P22 = "0"
		A_IMAGE.P23 = "0"
		A_IMAGE.P24 = ""
		A_IMAGE.P30 = "0"
		A_IMAGE.P31 = "0"
		A_IMAGE.P32 = "0"
		A_IMAGE.P70 = "0"
		A_IMAGE.P71 = "0"
		A_IMAGE.P90 = "0"
		A_IMAGE.P91 = "0"
		A_IMAGE.P280 = "0"
		' Only 281 and 282 start at 50, so an entity lacking them is written with 50; every other
		' code defaults to 0.
		A_IMAGE.P281 = "50"
		A_IMAGE.P282 = "50"
		A_IMAGE.P283 = "0"
		A_IMAGE.P340 = ""
		'********************************************************************************************
	End Sub
	
	'//   IMAGEの結果をＤＸＦファイルに書き込む
	'// *ARGUMENT		:
	'//	 BYVAL sHandle As StreamReader      // READ ファイルのハンドル
	'//   BYVAL dHandle As StreamWriter      // WRITE ファイルのハンドル
	'// *RETURN		:	OK:最後に読んだコードとデータの配列 NG:空文字
	Public Function WriteIMAGE(ByVal sHandle As System.IO.StreamReader, ByVal dHandle As System.IO.StreamWriter) As Object
		'*********************************************************************************************
		Dim A(1) As String '//データ用配列
		
		' The empty string is the failure result. It is set before anything can raise so the error
		' path returns it.
		WriteIMAGE = ""
		
		' Any error, such as CInt on a non-numeric code line, jumps to ERROR_HANDLER with the
		' empty result. Pairs already written stay in the output.
		On Error GoTo ERROR_HANDLER
		
		'//１．コードタイプとデータタイプの検出
		'//  0または1かをチェック。異なるとエラー
		'//１－１．配列の初期化
		'//１－２．パブリックの初期化
		InitPublic()
		'//１－３．IMAGEの初期化
		InitIMAGE()
		'//１－４．コードタイプとデータタイプの読込み
		'//　　　　詳細は、ReadDXFCodeの関数上に
		A(0) = ReadDXFCodes(sHandle, 0)
		A(1) = ReadDXFCodes(sHandle, 1)
		
		' The loop stops on the first code 0, the next entity or ENDSEC, and leaves that pair
		' unstored. VB's And evaluates all three tests every time.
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
				Case "10" '// Definition point insertion point
					A_IMAGE.P10 = A(1)
				Case "11" '// イメージに適用される表示プロパティの集合
					A_IMAGE.P11 = A(1)
				Case "12" '// イメージの高さおよび幅（ベクトルとして）のサイズを定義します。これは、イメージの他のコーナーを決めるために使用されるベクトル(U,V)の場合があります。
					A_IMAGE.P12 = A(1)
				Case "13" '// 高さおよび幅を表す(U, V)ベクトルは、イメージのサイズが変更される場合、各フレームにおいてユニット数およびピクセル数にクランプされます。サイズ変更オプションに比例している場合、最小の１つよりも大きい（ユニット関係なし）になるように制限されます。これは、サイズ変更プロパティのうち１つにより設定されます。
					A_IMAGE.P13 = A(1)
				Case "14"
					A_IMAGE.P14 = A_IMAGE.P14 & vbLf & A(1)
				Case "20" '// Convert IMAGE to meesches
					A_IMAGE.P20 = A(1)
				Case "21" '// この定数は以下の値に設定されます（0<> input:0)
					A_IMAGE.P21 = A(1)
				Case "22"
					A_IMAGE.P22 = A(1)
				Case "23"
					A_IMAGE.P23 = A(1)
				Case "24"
					A_IMAGE.P24 = A_IMAGE.P24 & vbLf & A(1)
				Case "30" '// This constant is set to the following values: （1<> input:0)
					A_IMAGE.P30 = A(1)
				Case "31"
					A_IMAGE.P31 = A(1)
				Case "32"
					A_IMAGE.P32 = A(1)
				Case "70" '// このデータは、バージョン番号として解釈する場合、値はゼロでなければいけません。
					A_IMAGE.P70 = A(1)
				Case "71" '// 因続くフラグは以下のプロパティを表す
					A_IMAGE.P71 = A(1)
				Case "90" '// クラス・バージョン（値０ must be 0）
					A_IMAGE.P90 = A(1)
				Case "91" '//  クラス・バージョン（値０ must be 0）
					A_IMAGE.P91 = A(1)
				Case "280" '//  クラス・バージョン（値０ must be 0）
					A_IMAGE.P280 = A(1)
				Case "281" '//  クラス・バージョン（値０ must be 50）
					A_IMAGE.P281 = A(1)
				Case "282" '//  クラス・バージョン（値０ must be 50）
					A_IMAGE.P282 = A(1)
				Case "283" '//  クラス・バージョン（値０ must be 0）
					A_IMAGE.P283 = A(1)
				Case "340"
					A_IMAGE.P340 = A(1)
				' Any other code is read and dropped, so it never reaches the output.
				Case Else
					'//not must Code
			End Select
			'********************************************************************************************
			A(0) = ReadDXFCodes(sHandle, 0)
			A(1) = ReadDXFCodes(sHandle, 1)
		Loop
		
		'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
		'//３．書込み処理
		'//　　　　詳細は、WriteDXFCode_Publicの関数上に
		'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
		'//３－１．共通コマンドの書込み
		WriteDXFCodes(dHandle, "6", A_Public.P6) '//線種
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
		WriteDXFCodes(dHandle, "10", A_IMAGE.P10) '// Definition point insertion point
		WriteDXFCodes(dHandle, "11", A_IMAGE.P11) '// イメージに適用される表示プロパティの集合
		WriteDXFCodes(dHandle, "12", A_IMAGE.P12) '// イメージの高さおよび幅（ベクトルとして）のサイズを定義します。これは、イメージの他のコーナーを決めるために使用されるベクトル(U,V)の場合があります。
		WriteDXFCodes(dHandle, "13", A_IMAGE.P13) '// 高さおよび幅を表す(U, V)ベクトルは、イメージのサイズが変更される場合、各フレームにおいてユニット数およびピクセル数にクランプされます。サイズ変更オプションに比例している場合、最小の１つよりも大きい（ユニット関係なし）になるように制限されます。これは、サイズ変更プロパティのうち１つにより設定されます。
		WriteDXFCodes(dHandle, "20", A_IMAGE.P20) '// Convert IMAGE to meesches
		WriteDXFCodes(dHandle, "21", A_IMAGE.P21) '// この定数は以下の値に設定されます（0<> input:0)
		WriteDXFCodes(dHandle, "22", A_IMAGE.P22)
		WriteDXFCodes(dHandle, "23", A_IMAGE.P23)
		WriteDXFList(dHandle, "14", A_IMAGE.P14)
		WriteDXFList(dHandle, "24", A_IMAGE.P24)
		WriteDXFCodes(dHandle, "30", A_IMAGE.P30) '// This constant is set to the following values: （1<> input:0)
		WriteDXFCodes(dHandle, "31", A_IMAGE.P31)
		WriteDXFCodes(dHandle, "32", A_IMAGE.P32)
		WriteDXFCodes(dHandle, "70", A_IMAGE.P70) '// このデータは、バージョン番号として解釈する場合、値はゼロでなければいけません。
		WriteDXFCodes(dHandle, "71", A_IMAGE.P71) '// 因続くフラグは以下のプロパティを表す
		WriteDXFCodes(dHandle, "90", A_IMAGE.P90) '// クラス・バージョン（値０ must be 0）
		WriteDXFCodes(dHandle, "91", A_IMAGE.P91) '//  クラス・バージョン（値０ must be 0）
		WriteDXFCodes(dHandle, "280", A_IMAGE.P280) '//  クラス・バージョン（値０ must be 0）
		WriteDXFCodes(dHandle, "281", A_IMAGE.P281) '//  クラス・バージョン（値０ must be 50）
		WriteDXFCodes(dHandle, "282", A_IMAGE.P282) '//  クラス・バージョン（値０ must be 50）
		WriteDXFCodes(dHandle, "283", A_IMAGE.P283) '//  クラス・バージョン（値０ must be 0）
		WriteDXFCodes(dHandle, "340", A_IMAGE.P340)
		'********************************************************************************************
		
		WriteIMAGE = A
		
		' The caller receives the code 0 pair that ended the loop, so it can dispatch the next
		' entity without rereading it.
		Exit Function
' There is no Resume or rethrow here, so the function ends returning the empty string.
ERROR_HANDLER: 
	End Function
End Module
