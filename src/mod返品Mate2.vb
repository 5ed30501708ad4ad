''' <summary>
''' Builds one purchase-return slip from handheld rows and writes it. Each call to fncAdd返品明細Mate2
''' resolves the supplier, tax class and prices from the masters and the row, and overwrites the
''' module-level slip key. It then appends a detail line, plus component lines through fncAdd返品バラ
''' for set products, and feeds subAdd仕入合計, which accumulates the slip totals in gobjSITZ.mudtT.
''' fnc返品Mate2_1伝票_Insert copies the collected lines into gobjSITZ, inserts them with retries and
''' resets the module state through subClear返品Mate2. All lines of a slip must therefore be added
''' before the insert, and the key written is the one set by the last added line.
''' </summary>
Module mod返品Mate2

	''' <summary>
	''' Slip key, overwritten by every added line, so its values at insert time come from the last
	''' line. fncAdd返品バラ reads its DDATE for tax rates, so it must be set before components are
	''' built.
	''' </summary>
	Private mudtKey As clsSITZ.ClsSITZ.Data_Key
	''' <summary>
	''' Detail lines in add order. intLine is Count+1 at add time, so zero-quantity lines, which are
	''' not stored, take no line number.
	''' </summary>
	Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)
	''' <summary>
	''' Component lines of set products; each carries the intLine of its parent detail line and its
	''' set-master row number as intBGYO.
	''' </summary>
	Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)
	Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)
	''' <summary>
	''' Record numbers of input rows taken into the slip, handed to fncReWriteFlg_C after a
	''' successful insert; a row is recorded even when its quantity is zero.
	''' </summary>
	Private mlstRecNum As New List(Of Long)
	''' <summary>
	''' Filled by SetPriceAtTaxRate for tax-exclusive lines and zeroed in subClear返品Mate2.
	''' </summary>
	Private mudtRatePrice(4) As RatePrice ' 税率別の課税対象額

	''' <summary>
	''' Adds one handheld line to the current slip. -2, -3 and -4 mean a master lookup failed and
	''' the line was dropped. -12, -13 and -14 mean errors are allowed, so the line is kept and
	''' flagged. -11 means a set could not be split; without gblnErrOK that is -1 and the line is
	''' dropped.
	''' </summary>
	Function fncAdd返品明細Mate2(ByVal strRowData() As String,
							   ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, _
							   ByVal intErrField As Integer) As Integer

		Dim blnRet As Boolean

		Dim udtM As New clsSITZ.ClsSITZ.Data_M
		Dim intKubn As Integer = 2
		Dim intBara As Integer = 0
		Dim intSire_Key As Integer = 0
		Dim intTax_Comp As Integer = 0
		Dim intTax_Kubn As Integer = 0
		Dim intCYOUAI As Integer = 0
		Dim intRet As Integer = 0

		Dim decDKIN As Decimal = 0
		Dim decUKIN As Decimal = 0

		' A non-numeric row price leaves its override at 0, and a 0 override keeps the product
		' master price below.
		If (IsNumeric(strRowData(11))) Then
			decDKIN = strRowData(11)
		End If
		If (IsNumeric(strRowData(12))) Then
			decUKIN = strRowData(12)
		End If

		' Row type 53 gives slip category 12; every other row type gives 2.
		If strRowData(0) = "53" Then
			intKubn = 12
		End If

		' When gintDataKeta is below 60 the product master supplier is the default; a non-blank
		' row supplier field still replaces it below.
		If (gintDataKeta < 60) Then
			intSire_Key = udtSYOHN.mintSIIRE
		End If

		'帳合先
		If Not (String.IsNullOrWhiteSpace(strRowData(10))) Then
			intCYOUAI = CInt(strRowData(10))
		End If

		'仕入先
		If Not (String.IsNullOrWhiteSpace(strRowData(9))) Then
			intSire_Key = CInt(strRowData(9))
		End If

		'オペレーターから入力された「帳合先」が「仕入先」と一致しない場合
		If intCYOUAI = 0 Then
			'「オペレーター指定帳合先」がないため、主に商品マスタ帳合仕入先を採用
			gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
			' With no route supplier from the row, the supplier's own master record supplies one;
			' a failed lookup flags the line with -14 or rejects it with -4.
			gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
			gobjSIIRE.mudtSIIRE(0).mintCD = intSire_Key
			blnRet = gobjSIIRE.fnc仕入先_get()
			If blnRet = False Then
				If gblnErrOK = True Then
					'エラー仕入は許可
					intRet = -14
				Else
					Return -4   '帳合エラー  商品マスタ仕入先でも取得しなかった場合
				End If
			Else
				intCYOUAI = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
			End If
		End If
		' A route supplier that differs from the supplier must exist in the supplier master; a
		' route still 0 here means none was found, giving -4, or -14 when errors are allowed.
		If intSire_Key <> intCYOUAI Then
			If intCYOUAI = 0 Then
				'帳合先がないため、エラー
				If gblnErrOK = True Then
					intRet = -14
				Else
					Return -4   'マスタ結合エラー
				End If
			Else
				gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
				gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
				gobjSIIRE.mudtSIIRE(0).mintCD = intCYOUAI
				blnRet = gobjSIIRE.fnc仕入先_get()
				If blnRet = False Then
					If gblnErrOK = True Then
						intRet = -14
					Else
						Return -4   'マスタ結合エラー
					End If
				End If
			End If
		End If

		' The supplier itself is read last, so gobjSIIRE holds its record for the tax, rounding,
		' total-amount and payment fields used further down; a code set earlier may be replaced by
		' -12 here.
		gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}

		gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
		gobjSIIRE.mudtSIIRE(0).mintCD = intSire_Key

		blnRet = gobjSIIRE.fnc仕入先_get()
		If blnRet = False Then
			If gblnErrOK = True Then
				intRet = -12
			Else
				Return -2   'マスタ結合エラー
			End If
		Else
			intTax_Comp = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
			intTax_Kubn = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
			' These rounding modes are global and are also read by fncAdd返品バラ, which depends on
			' this lookup having run.
			gintRound仕入_原価 = gobjSIIRE.mudtSIIRE(0).mintDKEI_COMP
			gintRound仕入_売価 = gobjSIIRE.mudtSIIRE(0).mintUKEI_COMP
			' With gint帳合先Type 1 the route supplier in the key is the supplier master's own,
			' replacing the row's value.
			If gint帳合先Type = 1 Then
				intCYOUAI = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
			End If
		End If

		'M[掛返区分]
		If udtSYOHN.mintSIRTAX = 9 Then
			'部門マスタセット区分
			gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}

			gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
			gobjBUMON.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON

			blnRet = gobjBUMON.fnc部門_get()
			If blnRet = False Then
				If gblnErrOK = True Then
					intRet = -13
				Else
					Return -3   'マスタ結合エラー
				End If
			End If
			' Class 9 means the department master decides the tax class.
			udtSYOHN.mintSIRTAX = gobjBUMON.mudtBUMON(0).mintSIRTAX
		End If
		'仕入先マスタ
		'相手算定方法区分
		If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And udtSYOHN.mintSIRTAX <> 2 Then
			'総額の場合
			udtSYOHN.mintSIRTAX = 1
		End If

		'key T データ作成
		mudtKey.intS_DATE = gintPC処理日
		' Store and slip number are assigned from strings by implicit conversion, so those row
		' fields must be numeric.
		mudtKey.intTENPO = strRowData(1)   '店舗
		mudtKey.intKUBN = intKubn
		mudtKey.intSIIRE = intSire_Key
		' The row date is prefixed with 20 to form the slip date; with gint返品DDATE 1 a fixed
		' far-future date is used instead.
		mudtKey.intDDATE = CInt("20" & strRowData(6))   '伝票日付
		If gint返品DDATE = 1 Then
			mudtKey.intDDATE = 20991231
		End If

		mudtKey.intDENP = strRowData(3)   '伝票番号
		mudtKey.intCYOUAI = intCYOUAI
		' Slip numbers of 0 or 1 are replaced by the next value from the slip sequence.
		If mudtKey.intDENP <= 1 Then
			'採番
			gobjCommDB.pfcGetSirtzSEQ_999()
			mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
		End If

		'M データ作成
		gobjSITZ.mlngTANTO = strRowData(8)   '担当者

		' The line number is the position this line will take in mlstM, counting from 1.
		udtM.intLine = mlstM.Count + 1
		udtM.intMKUBN = udtSYOHN.mintSETKUB
		udtM.intBGYO = 0
		udtM.lngTANTO = gobjSITZ.mlngTANTO
		udtM.intMAKER = udtSYOHN.mintMAKER
		udtM.intBUMON = udtSYOHN.mintBUMON
		udtM.lngJAN = udtSYOHN.mlngCD
		udtM.intTOKUBAI = 0
		udtM.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU
		udtM.intITAK = udtSYOHN.mintITAK
		udtM.intTAXKUBN = udtSYOHN.mintSIRTAX
		'数量
		udtM.decKOSU = CDec(strRowData(5))
		'単価-掛率等で
		udtM.decDKIN = udtSYOHN.mdecDKIN
		udtM.decDKINS = udtSYOHN.mdecDKINS
		udtM.decUKIN = udtSYOHN.mdecUKIN
		udtM.decUKINS = udtSYOHN.mdecUKINS

		' For classes 0 and 1, a row cost replaces the master's tax-exclusive cost and the
		' inclusive one is derived. A row selling price is taken as tax-inclusive with the
		' exclusive one derived, but with gintHT売価税種別 1 it is taken as tax-exclusive. Classes
		' other than 0, 1 and 2 leave the N prices unassigned.
		Select Case udtM.intTAXKUBN
			Case 0   '外税
				If 0 < decDKIN Then
					udtM.decDKIN = decDKIN
					' Cost conversions use the rate for the slip date, while selling-price
					' conversions use the processing date.
					udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
				End If
				If 0 < decUKIN Then
					udtM.decUKINS = decUKIN
					udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
					' 9)単価 : ０時現在の売価単価を採用し、追加した商品の売価単価には適用しない 対応
					If gintHT売価税種別 = 1 Then
						udtM.decUKIN = decUKIN
						udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
					End If
				End If
				' Exclusive lines carry tax-exclusive prices into the N fields that feed the N
				' amounts.
				udtM.decDKINN = udtM.decDKIN
				udtM.decUKINN = udtM.decUKIN

			Case 1   '内税
				If 0 < decDKIN Then
					udtM.decDKIN = decDKIN
					udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
				End If
				If 0 < decUKIN Then
					udtM.decUKINS = decUKIN
					udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
					' 9)単価 : ０時現在の売価単価を採用し、追加した商品の売価単価には適用しない 対応
					If gintHT売価税種別 = 1 Then
						udtM.decUKIN = decUKIN
						udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
					End If
				End If
				' Inclusive lines carry tax-inclusive prices into the N fields.
				udtM.decDKINN = udtM.decDKINS
				udtM.decUKINN = udtM.decUKINS

			Case 2   '非課税
				If 0 < decDKIN Then
					udtM.decDKIN = decDKIN
				End If
				' Non-taxable lines use one value for both exclusive and inclusive prices.
				udtM.decDKINS = udtM.decDKIN
				If 0 < decUKIN Then
					udtM.decUKINS = decUKIN
					udtM.decUKIN = udtM.decUKINS
				End If
				udtM.decDKINN = udtM.decDKINS
				udtM.decUKINN = udtM.decUKINS
		End Select

		'伝票金額計算
		udtM.decDKEIN = fncRound(udtM.decDKINN * udtM.decKOSU, 0, gintRound仕入_原価)
		udtM.decUKEIN = fncRound(udtM.decUKINN * udtM.decKOSU, 0, gintRound仕入_売価)

		udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
		udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
		udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
		udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)
		udtM.intZKOSIN = 0
		udtM.intchkDelete = 0
		If intErrField = 0 And intRet = 0 Then
			udtM.intERR = 0
		Else
			udtM.intERR = 99999999
		End If

		udtM.strHINBAN = udtSYOHN.mstrHINBAN
		udtM.intCOLONO = udtSYOHN.mintCOLONO
		udtM.intSIZENO = udtSYOHN.mintSIZENO
		udtM.intKISETU = udtSYOHN.mintKISETU
		' Cost-based K amounts mirror the D amounts.
		udtM.decKKEI = udtM.decDKEI
		udtM.decKKEIS = udtM.decDKEIS
		udtM.decKKEIN = udtM.decDKEIN
		udtM.decPKEIN = 0
		If gblnColorNameType = True Then
			udtM.strCOLONAME = udtSYOHN.mstrCOLOR
		Else     'コードに紐づくマスタから取得
			' When names are not taken from the product record, they come from the code tables and
			' are cut to 10 bytes.
			udtM.strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO)
			udtM.strCOLONAME = fncTrimByteSize(udtM.strCOLONAME, 10)
		End If

		If gblnSizeNameType = True Then
			udtM.strSIZENAME = udtSYOHN.mstrSSIZE
		Else     'コードに紐づくマスタから取得
			udtM.strSIZENAME = fncGetNM_MyTable(gdtbSIZE, udtSYOHN.mintSIZENO)
			udtM.strSIZENAME = fncTrimByteSize(udtM.strSIZENAME, 10)
		End If

		udtM.intHDenp = 0
		udtM.intJAN_Flag = 0
		udtM.intHINBAN_Flag = 0
		'20120208 日付ずれ対応 RESV_品番分類 START
		udtM.intTAG_Flag = 0

		' 20170831 564 スピードテスト対応 START
		udtM.intNDATE = 0
		udtM.lngJan_Old = 0
		udtM.decZKOSU_Old = 0
		udtM.decZDKEI_Old = 0
		udtM.decZUKEI_Old = 0
		' 20170831 564 スピードテスト対応 END

		udtM.intHINBAN_N = udtSYOHN.mintHINBAN_N
		udtM.intCOLOR_N = udtSYOHN.mintCOLOR_N

		' Tax numbers and rates are taken for the slip date.
		udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
		udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
		udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
		udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

		' Set products with no error and nonzero quantity are expanded into components. A negative
		' result flags the line with -11 when errors are allowed and -1 otherwise; a result of 0
		' turns the line into an ordinary item.
		If udtSYOHN.mintSETKUB = 1 Then

			If udtM.intERR = 0 Then
				If udtM.decKOSU <> 0 Then
					intBara = fncAdd返品バラ(udtM, udtSYOHN)
					If intBara < 0 Then
						udtM.intERR = 99999999
						intRet = If(gblnErrOK, -11, -1)
					End If
					If intBara = 0 Then
						'セット商品には、セットの明細を追加し、セットの明細がなかったときは、上のセット商品の明細をバラに変換し、セット商品を削除し、バラ商品は登録する（上のIF文内）、となっているので0件の場合はバラ商品とみなし、区分を変更する
						udtM.intMKUBN = 0
					End If
				End If
			End If
		End If

		' A failed set expansion without gblnErrOK drops both the line and its record number;
		' otherwise the record number is kept even when a zero-quantity line is not stored.
		If intBara >= 0 Or gblnErrOK Then
			If Not udtM.decKOSU = 0 Then
				'明細追加 
				mlstM.Add(udtM)
			End If
			mlstRecNum.Add(glngNowRecNum)
		End If

		'仕入先集計
		If udtM.intERR = 0 And Not udtM.decKOSU = 0 Then
			' Only error-free, nonzero lines count toward slip totals; flagged lines are stored
			' but not totalled.
			subAdd仕入合計(udtM, udtSYOHN, intTax_Comp, intTax_Kubn)
		End If

		' Returns 0 or the last code set above.
		fncAdd返品明細Mate2 = intRet
	End Function

	''' <summary>
	''' Appends one mlstBara entry per set-master row of the set product and returns the row count,
	''' or the non-positive value from fncGetAll. Reads the rounding modes and slip date set by
	''' fncAdd返品明細Mate2 for the parent line.
	''' </summary>
	Private Function fncAdd返品バラ(ByVal udtM As clsSITZ.ClsSITZ.Data_M, _
								  ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer

		' Is True and never changed, so each component row is added whether or not its product
		' lookup succeeds.
		Dim blnErrOK As Boolean = True
		Dim blnRet As Boolean

		Dim udtBara As New clsSITZ.ClsSITZ.Data_M

		Dim intLoop As Integer = 0
		Dim intCount As Integer = 0
		Dim strName As String = ""
		Dim intTrimSize As Integer = 10 'バラ商品の色名・サイズ名のバイト数

		With gobjSETMF
			.mintKaisya = udtSYOHN.mintKAISYA
			.mintTenpo = udtSYOHN.mintTENPO
			.mlngCd = udtSYOHN.mlngCD
			' With gintSyohnTenpoLock 1 the set master is read with store 0 rather than the
			' product's store.
			If gintSyohnTenpoLock = 1 Then
				.mintTenpo = 0   '商品マスタロック単位が企業
			End If
		End With

		intCount = gobjSETMF.fncGetAll
		If intCount <= 0 Then    'DBエラー
			Return intCount
		End If

		' Set master rows are read from index 1 up to the count.
		For intLoop = 1 To intCount

			' The product buffer is cleared before each read so fields of the previous component
			' do not carry over.
			gobjSYOHN.sub商品_Clear_All()

			'商品マスタ読込み
			gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintIni会社
			gobjSYOHN.mudtSYOHN(0).mintTENPO = udtSYOHN.mintTENPO
			gobjSYOHN.mudtSYOHN(0).mlngCD = gobjSETMF.mudtSETMF(intLoop).mlngJAN

			blnRet = gobjSYOHN.fnc商品_get
			If blnRet = True Or blnErrOK Then

				udtBara.intLine = udtM.intLine
				udtBara.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
				udtBara.intBGYO = gobjSETMF.mudtSETMF(intLoop).mintGYO
				udtBara.lngTANTO = udtM.lngTANTO
				udtBara.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
				udtBara.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
				udtBara.lngJAN = gobjSETMF.mudtSETMF(intLoop).mlngJAN
				udtBara.intTOKUBAI = 0

				udtBara.intHAHOU = udtM.intHAHOU
				udtBara.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
				udtBara.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
				' Component quantity is the per-set quantity times the returned set quantity; 2
				' per set and 3 sets give 6.
				udtBara.decKOSU = gobjSETMF.mudtSETMF(intLoop).mdecKOSU * udtM.decKOSU '個数
				' Unit prices come from the set master, not from the component's product record.
				udtBara.decDKIN = gobjSETMF.mudtSETMF(intLoop).mdecDKIN
				udtBara.decDKINS = gobjSETMF.mudtSETMF(intLoop).mdecDKINS
				udtBara.decUKIN = gobjSETMF.mudtSETMF(intLoop).mdecUKIN
				udtBara.decUKINS = gobjSETMF.mudtSETMF(intLoop).mdecUKINS

				udtBara.decDKEI = fncRound(udtBara.decDKIN * udtBara.decKOSU, 0, gintRound仕入_原価)
				udtBara.decDKEIS = fncRound(udtBara.decDKINS * udtBara.decKOSU, 0, gintRound仕入_原価)
				udtBara.decUKEI = fncRound(udtBara.decUKIN * udtBara.decKOSU, 0, gintRound仕入_売価)
				udtBara.decUKEIS = fncRound(udtBara.decUKINS * udtBara.decKOSU, 0, gintRound仕入_売価)

				udtBara.intZKOSIN = 0

				' Whether the N fields take tax-inclusive amounts depends on the parent set
				' product's tax class, not the component's.
				If udtSYOHN.mintSIRTAX = 1 Then
					udtBara.decDKINN = udtBara.decDKINS  '単価-内税込み
					udtBara.decUKINN = udtBara.decUKINS  '単価-内税込み
					udtBara.decDKEIN = udtBara.decDKEIS  '仕入-内税込み
					udtBara.decUKEIN = udtBara.decUKEIS  '売上-内税込み
				Else
					udtBara.decDKINN = udtBara.decDKIN  '単価-内税込み
					udtBara.decUKINN = udtBara.decUKIN  '単価-内税込み
					udtBara.decDKEIN = udtBara.decDKEI  '仕入-内税込み
					udtBara.decUKEIN = udtBara.decUKEI  '売上-内税込み
				End If

				udtBara.intchkDelete = 0

				' Class 9 components take the department's class; if that lookup fails they keep
				' 9.
				If udtBara.intTAXKUBN = 9 Then
					'部門マスタセット区分
					gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}

					gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
					gobjBUMON.mudtBUMON(0).mintCD = udtBara.intBUMON

					If gobjBUMON.fnc部門_get() = True Then
						udtBara.intTAXKUBN = gobjBUMON.mudtBUMON(0).mintSIRTAX
					End If
				End If

				udtBara.strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN
				udtBara.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
				udtBara.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO
				udtBara.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU

				udtBara.decKKEIN = udtBara.decDKEIN '掛計-内税込み
				udtBara.decPKEIN = 0  'P計-内税込み
				udtBara.decKKEI = udtBara.decDKEI  '仕入金額
				udtBara.decKKEIS = udtBara.decDKEIS  '仕入金額-税込み

				' 20170831 564 スピードテスト対応 START
				udtBara.intNDATE1 = 0
				' 20170831 564 スピードテスト対応 END

				udtBara.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
				udtBara.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
				udtBara.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
				udtBara.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
				udtBara.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
				udtBara.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
				udtBara.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
				udtBara.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2
				udtBara.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
				udtBara.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES
				udtBara.intMGyo = 0

				If gblnColorNameType = True Then
					udtBara.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
				Else     'コードに紐づくマスタから取得
					strName = fncGetNM_MyTable(gdtbCOLOR, udtBara.intCOLONO)
					udtBara.strCOLONAME = fncTrimByteSize(strName, intTrimSize)
				End If

				If gblnSizeNameType = True Then
					udtBara.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
				Else     'コードに紐づくマスタから取得
					strName = fncGetNM_MyTable(gdtbSIZE, udtBara.intSIZENO)
					udtBara.strSIZENAME = fncTrimByteSize(strName, intTrimSize)
				End If

				udtBara.strHINKUBNNM = fncGet品番区分名称(udtBara.intHINKUBN1, udtBara.intHINKUBN2)
				udtBara.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtBara.intKISETU)

				'20120208 日付ずれ対応 RESV_品番分類 START
				udtBara.strBUMONNM = ""
				' 20170831 564 スピードテスト対応 START
				udtBara.decTAGKOSU = 0
				' 20170831 564 スピードテスト対応 END
				udtBara.intTAG_Flag = 0
				'20120208 日付ずれ対応 RESV_品番分類 END

				udtBara.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
				udtBara.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N

				'M[品番名称]
				' 20170831 564 スピードテスト対応 START
				udtBara.intHINBAN_Flag = 0
				' 20170831 564 スピードテスト対応 END
				udtBara.strNAME = ""
				' The item name is looked up only when both maker and part number are present;
				' otherwise it stays blank.
				If udtBara.intMAKER <> 0 And Trim(udtBara.strHINBAN) <> "" Then
					gobjHinban.mintKAISYA = gintIni会社
					gobjHinban.mintMAKER = udtBara.intMAKER
					gobjHinban.mstrHINBAN = "" & udtBara.strHINBAN    '品番
					If gobjHinban.Fnc品番_Check = True Then
						udtBara.strNAME = "" & gobjHinban.mstrHINBAN_NM
					End If
				End If

				'M[JANフラグ]
				' 20170831 564 スピードテスト対応 START
				udtBara.intJAN_Flag = 0
				' 20170831 564 スピードテスト対応 END

				udtBara.intSIRTAX = udtBara.intTAXKUBN
				udtBara.intLABELNO = 0

				' 20170831 564 スピードテスト対応 START
				udtBara.intNDATE = 0
				udtBara.lngJan_Old = 0
				udtBara.decZKOSU_Old = 0
				udtBara.decZDKEI_Old = 0
				udtBara.decZUKEI_Old = 0
				' 20170831 564 スピードテスト対応 END

				udtBara.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
				' Rates use the slip date in mudtKey, set for the parent line.
				udtBara.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
				udtBara.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
				udtBara.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

				mlstBara.Add(udtBara)

			End If
		Next

		' Returns the set master row count.
		Return intCount

	End Function

	''' <summary>
	''' Writes the collected lines as one slip and resets the module state; returns whether the
	''' insert succeeded.
	''' </summary>
	Function fnc返品Mate2_1伝票_Insert() As Boolean

		Dim blnRet As Boolean = False
		Dim i As Integer

		'------------------------------------------------------------
		'訂正分
		'------------------------------------------------------------
		ReDim gobjSITZ.mudtM(mlstM.Count)
		ReDim gobjSITZ.mudtMB(mlstBara.Count)

		' Arrays have upper bound Count and are filled from index 1, so index 0 stays empty and
		' the max values below equal the line counts; 4 lines give Length 5 and Max 4.
		mlstM.CopyTo(gobjSITZ.mudtM, 1)
		mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

		' The slip number is taken again from the sequence when gintDataKeta is below 60 or the
		' number is at most gint自動伝票番号, even if one was assigned while adding lines.
		If gintDataKeta < 60 Or mudtKey.intDENP <= gint自動伝票番号 Then
			'採番
			gobjCommDB.pfcGetSirtzSEQ_999()
			mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
		End If

		gobjSITZ.mudtKey = mudtKey

		With gobjSITZ
			.mintTNMTNO = gintIni端末
			.mintKaisya = gintIni会社
			.mstrPGMID = gstrPGMID

			.mintM_udt_Max = gobjSITZ.mudtM.Length - 1
			.mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1

		End With

		' Up to three attempts, 5 seconds apart; on exit i holds the number of the last attempt, 1
		' to 3, which the log reports.
		For i = 1 To 3
			blnRet = gobjSITZ.FncSITZ_Insert_Syori()
			If blnRet = True Or i = 3 Then
				Exit For
			Else
				System.Threading.Thread.Sleep(5000)   '再書込み前に５秒待機
			End If
		Next

		If blnRet = True Then
			'訂正分
			fncReWriteFlg_C(mlstRecNum)

			'リスト追加
			glstKey_SITZ.Add(gobjSITZ.mudtKey)
		Else
			' On failure the detail-line count is added to the failure counter; record flags are
			' not rewritten and the key is not listed.
			gint書込失敗件数 = gint書込失敗件数 + gobjSITZ.mintM_udt_Max
		End If

		subPutLog("返品Mate2Insert Ret=" & blnRet.ToString & "  リトライ回数=" & i.ToString & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)

		'初期化
		subClearT()

		' State is cleared whether or not the write succeeded, so failed lines are not carried
		' into the next slip.
		subClear返品Mate2()

		fnc返品Mate2_1伝票_Insert = blnRet

	End Function

	''' <summary>
	''' Adds one line to the running slip totals in gobjSITZ.mudtT and recomputes the tax from all
	''' lines so far; the person and consignment fields take the latest line's values.
	''' </summary>
	Private Sub subAdd仕入合計(ByVal udtM As clsSITZ.ClsSITZ.Data_M, _
							 ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, _
							 ByVal intTAXCOMP As Integer, _
							 ByVal intTAXKUBN As Integer)

		Dim decTSYOHN As Decimal = 0

		With gobjSITZ
			.mudtT.lngTANTO = udtM.lngTANTO
			' Quantity and amount totals accumulate across calls until the T record is cleared.
			.mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU
			.mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI
			.mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS
			.mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN
			.mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI
			.mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS
			.mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN

			'課税仕入LOGIC-S
			Select Case udtSYOHN.mintSIRTAX
				' Classes other than 0, 1 and 2 add to no taxable bucket.
				Case 0   '外税
					.mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI
					.mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI
					' 課税対象額（税率別）を集計する
					Call SetPriceAtTaxRate(udtM, mudtRatePrice)
				Case 1   '内税
					.mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI
					.mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI
				Case 2   '非課税
					.mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI
					.mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI
			End Select
			' 合計税額を計算する
			decTSYOHN = Get合計税込額(mudtRatePrice, intTAXCOMP)

			.mudtT.decNEBIKI = 0
			.mudtT.decSORYO = 0
			' With supplier tax class 1 the tax is Get合計税込額 over all rate buckets minus the
			' exclusive taxable cost; otherwise it is 0. It is recomputed on each call, so the
			' value after the last line covers the whole slip.
			If intTAXKUBN = 1 Then
				.mudtT.decTAXKIN = decTSYOHN - .mudtT.decSZEI_TAISYO_D
			Else
				.mudtT.decTAXKIN = 0
			End If

			'課税仕入LOGIC-E

			.mudtT.intITAK = udtM.intITAK
			.mudtT.decSKEI = 0

			.mudtT.lngTEGATA = 0
			.mudtT.intTEDATE = 0
			.mudtT.decTESURYO = 0
			.mudtT.lngZAN = 0
			.mudtT.strMEMO = ""
			' Cost totals K mirror the D totals.
			.mudtT.decTKKEI = .mudtT.decTDKEI   '仕入金額-計
			.mudtT.decTKKEIS = .mudtT.decTDKEIS '仕入金額-計 -税込
			.mudtT.decTKKEIN = .mudtT.decTDKEIN '仕入金額-計 -内税込み
			.mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D '課対計入力
			.mudtT.decTPKEIN = 0                              '粗利益-内税込み計
			.mudtT.decTAXKKIN = .mudtT.decTAXKIN              'P税額入力
		End With

	End Sub

	''' <summary>
	''' Empties the line and record-number lists and zeroes the rate buckets; the key and T record
	''' are left as they are, and the next slip's first line sets the key anew.
	''' </summary>
	Sub subClear返品Mate2()


		If Not mlstM Is Nothing Then mlstM.Clear()
		If Not mlstBara Is Nothing Then mlstBara.Clear()
		If Not mlstRecNum Is Nothing Then mlstRecNum.Clear()

		For i As Integer = 0 To mudtRatePrice.Length - 1
			mudtRatePrice(i).decTaxRate = 0
			mudtRatePrice(i).decPrice = 0
		Next

	End Sub

End Module
