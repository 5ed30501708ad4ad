' Converts input rows of purchase data into one purchase slip and writes it through the shared
' slip object gobjSITZ. Each call to fncAdd仕入明細 checks one row against the supplier,
' billing-partner and department masters, fills in prices and tax, queues a detail line, and, for
' a set product, queues its component lines. It also adds the line to the slip totals.
' Module-level lists and the key hold the slip being built until fnc仕入_1伝票_Insert copies them into
' gobjSITZ, inserts the slip, and clears the state for the next slip. MakeMonitorSiireSQL then
' builds a query that reads back the parent lines of the slips whose keys were inserted.
Option Explicit On

Imports clsSYOHN
Imports clsSYOHN.mclsSYOHN
Imports clsSITZ.ClsSITZ

''' <summary>
''' All state below is shared across calls and belongs to the slip currently being built, so rows of
''' different slips must not be mixed between two insert calls.
''' </summary>
Module mod仕入
#Region "変数"
    '// 現在処理中のＫＥＹ
    Private mudtKey As Data_Key

    '// 明細用
    Private mlstM As New List(Of Data_M)

    '// バラ用
    Private mlstBara As New List(Of Data_M)

    '//伝票計用
    Private mlstT As New List(Of Data_T)

    ''' <summary>
    ''' Input record numbers of the rows taken into this slip; after a successful insert,
    ''' fncReWriteFlg_C receives them to mark those rows as written.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)
#End Region

#Region "メソッド"
    '// 仕入合計に入れるため
    Private mudtRatePrice(4) As RatePrice
#Region " 仕入明細_追加 "

    ''' <summary>
    ''' 仕入明細_追加
    ''' </summary>
    ''' <param name="strRowData"></param>
    ''' <param name="udtSYOHN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncAdd仕入明細(strRowData() As String, udtSYOHN As mclsSYOHN.Data, intErrField As Integer) As Integer

        ' Returns 0 on success or a negative code: -2/-3/-4 mean a supplier, department or
        ' billing-partner lookup failed, and -1 means the set breakdown failed. When gblnErrOK is
        ' set, the codes become -12/-13/-14/-11 and processing continues with the line flagged, so
        ' a later failure overwrites an earlier code.
        Dim blnRet As Boolean

        '------単位変換-----------------------------------------------------------------------

        Dim udtM As Data_M = New Data_M
        ' Stays 0 for non-set products, which lets the line pass the "0 <= intBaraRet" check
        ' further down.
        Dim intBaraRet As Integer '--> バラの追加結果
        ' Trade type 1 by default; transaction code "23" in the first field switches it to 11.
        Dim intTorihiki As Integer = 1
        Dim intCYOUAI As Integer = 0
        Dim intSIIRE As Integer = 0
        Dim intTAXKUBN As Integer = 0
        Dim intTAXCOMP As Integer = 0
        Dim intERR As Integer = 0

        ' Row price fields that are not numeric leave these at zero, and zero means the product
        ' master prices are kept.
        Dim decDKIN_D As Decimal = Nothing
        Dim decUKIN_D As Decimal = Nothing

        '単価
        If IsNumeric(strRowData(11)) Then
            decDKIN_D = CDec(strRowData(11))
        End If
        '売価
        If IsNumeric(strRowData(12)) Then
            decUKIN_D = CDec(strRowData(12))
        End If

        '取引区分
        If strRowData(0) = "23" Then
            intTorihiki = 11
        End If

        '帳合先
        If Not String.IsNullOrWhiteSpace(strRowData(10)) Then
            intCYOUAI = CInt(strRowData(10))
        End If

        '仕入先 
        If Not String.IsNullOrWhiteSpace(strRowData(9)) Then
            intSIIRE = CInt(strRowData(9))
        End If

        '帳合先チェック

        If intSIIRE <> intCYOUAI Then
            ' Supplier and billing partner differ; a missing partner (0) or one absent from the
            ' supplier master counts as a billing-partner error.
            If intCYOUAI = 0 Then
                If gblnErrOK = True Then
                    intERR = -14
                Else
                    Return -4
                End If

            Else
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
                gobjSIIRE.mudtSIIRE(0).mintCD = intCYOUAI
                blnRet = gobjSIIRE.fnc仕入先_get()

                If blnRet = False Then
                    If gblnErrOK = True Then
                        intERR = -14
                    Else
                        Return -4
                    End If
                End If

            End If

        End If

        ' Below this setting, the supplier comes from the product master and replaces the one in
        ' the row.
        If gintDataKeta < 60 Then
            intSIIRE = udtSYOHN.mintSIIRE
        End If

        '仕入先
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
        gobjSIIRE.mudtSIIRE(0).mintCD = intSIIRE
        blnRet = gobjSIIRE.fnc仕入先_get()

        ' This lookup also loads the rounding modes used for every amount in this line and its set
        ' components.
        If blnRet = False Then
            If gblnErrOK = True Then
                intERR = -12
            Else
                Return -2
            End If
        Else
            ' Tax composition and tax class are taken from the supplier master and used by
            ' subAdd仕入合計 to compute the slip tax.
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            gintRound仕入_原価 = gobjSIIRE.mudtSIIRE(0).mintDKEI_COMP
            gintRound仕入_売価 = gobjSIIRE.mudtSIIRE(0).mintUKEI_COMP

            If gint帳合先Type = 1 Then
                ' With this setting, the billing partner always comes from the supplier master and
                ' replaces the row value.
                intCYOUAI = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If
        End If

        '仕入先消費税区分が９の場合、部門マスタから消費税区分をセットする。
        If udtSYOHN.mintSIRTAX = 9 Then

            gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
            gobjBUMON.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            blnRet = gobjBUMON.fnc部門_get()

            If blnRet = False Then
                'エラーなし処理
                If gblnErrOK = True Then
                    intERR = -13
                Else
                    Return -3
                End If

            End If
            ' When the department lookup fails under gblnErrOK, this reads whatever the department
            ' array holds after the failed call.
            udtSYOHN.mintSIRTAX = gobjBUMON.mudtBUMON(0).mintSIRTAX
        End If

        '仕入先消費税区分
        '優先区分 = 2:親計上優先（新規の場合帳合先 = 親計上）の場合 ただし、事業所Typeが1(法人)のみ
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And udtSYOHN.mintSIRTAX <> 2 Then
            udtSYOHN.mintSIRTAX = 1
        End If

        '伝票キー
        mudtKey.intS_DATE = gintPC処理日
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intTorihiki
        mudtKey.intSIIRE = intSIIRE
        ' Prefixes "20" to the date field, so a six-digit value becomes an eight-digit date
        ' integer. This date selects the cost tax rate.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        ' The slip number from the row can be replaced at insert time by a database sequence; see
        ' fnc仕入_1伝票_Insert.
        mudtKey.intDENP = CInt(strRowData(3))
        mudtKey.intCYOUAI = intCYOUAI

        'Head項目
        gobjSITZ.mlngTANTO = CLng(strRowData(8))

        '明細
        '新明細を設定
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
        udtM.decKOSU = CDec(strRowData(5))
        '=========================> Single版
        udtM.decDKIN = udtSYOHN.mdecDKIN
        udtM.decDKINS = udtSYOHN.mdecDKINS
        udtM.decUKIN = udtSYOHN.mdecUKIN
        udtM.decUKINS = udtSYOHN.mdecUKINS

        'クレンジング税抜単価、売価もわたってきたら上書き
        If udtM.intTAXKUBN = 0 Then
            '本体表示の場合

            '税込単価
            If decDKIN_D > 0 Then
                udtM.decDKIN = decDKIN_D
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            '税込売価
            If decUKIN_D > 0 Then
                udtM.decUKINS = decUKIN_D
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)

                If gintHT売価税種別 = 1 Then
                    udtM.decUKIN = decUKIN_D
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM.intTAXKUBN = 1 Then
            '税込表示の場合

            '税込単価
            If decDKIN_D > 0 Then
                udtM.decDKIN = decDKIN_D
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            '税込売価
            If decUKIN_D > 0 Then
                udtM.decUKINS = decUKIN_D
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                If gintHT売価税種別 = 1 Then
                    udtM.decUKIN = decUKIN_D
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM.intTAXKUBN = 2 Then
            '非課税の場合

            '原価単価
            If decDKIN_D > 0 Then
                ' Non-taxable lines carry the same value in the inclusive and exclusive fields.
                udtM.decDKINS = decDKIN_D
                udtM.decDKIN = decDKIN_D
            End If

            '売価単価
            If decUKIN_D > 0 Then
                udtM.decUKINS = decUKIN_D
                udtM.decUKIN = decUKIN_D
            End If
        End If
        ' Line amounts are unit price times quantity, rounded to whole units with the supplier's
        ' mode. For example, a unit cost of 100.5 times 3 gives 301.5 before rounding.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)

        udtM.intZKOSIN = 0

        ' The "N" fields hold the amounts shown for the line: inclusive for tax class 1, otherwise
        ' exclusive.
        If udtM.intTAXKUBN = 1 Then
            udtM.decDKINN = udtM.decDKINS
            udtM.decUKINN = udtM.decUKINS
            udtM.decDKEIN = udtM.decDKEIS
            udtM.decUKEIN = udtM.decUKEIS
        Else
            udtM.decDKINN = udtM.decDKIN
            udtM.decUKINN = udtM.decUKIN
            udtM.decDKEIN = udtM.decDKEI
            udtM.decUKEIN = udtM.decUKEI
        End If

        udtM.intchkDelete = 0

        ' 99999999 flags an error line; it is still stored when gblnErrOK allows it, but it is
        ' kept out of the slip totals.
        If intErrField = 0 And intERR = 0 Then udtM.intERR = 0 Else udtM.intERR = 99999999

        ''商品マスタの変更のため記録
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        '-----------------------------------------------------------------------------------
        '------------２－２ セット型の場合の処理　---------------------------------------

        '//   セット区分が１以外　バラを作成しない
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM.intERR = 0 AndAlso udtM.decKOSU <> 0 Then

            intBaraRet = fncAdd仕入バラ(udtM, udtSYOHN)

            If intBaraRet < 0 Then
                'バラ出力エラー
                udtM.intERR = 99999999
                ' A failed breakdown flags the line. Without gblnErrOK, intBaraRet < 0 also keeps
                ' the line out of the slip below.
                intERR = If(gblnErrOK, -11, -1)
            End If

            ' A set with no component rows in the set master is stored as an ordinary line (class
            ' 0).
            If intBaraRet = 0 Then
                udtM.intMKUBN = 0
            End If

        End If

        '//    明細０件以上の時
        '//    ERROR処理時は、登録せず
        If 0 <= intBaraRet Or gblnErrOK = True Then

            'レコードワークに追加
            'エラーのデータは捨てる
            'UPDATE対応で0件は捨てる 2015/10/15
            If udtM.decKOSU <> 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)

        End If
        '//   エラーのない時
        '//   数量が 0 でない時
        If (udtM.intERR = 0 And Not udtM.decKOSU = 0) Then
            ' Only error-free lines with a nonzero quantity reach the totals; set components are
            ' not added separately.
            Call subAdd仕入合計(udtM, udtSYOHN, intTAXCOMP, intTAXKUBN, mudtKey.intDDATE)

        End If
        '//正常処理
        Return intERR
    End Function


#End Region
#Region " 仕入バラ_追加 "

    ''' <summary>
    ''' 仕入バラ_追加
    ''' </summary>
    ''' <param name="udtM"></param>
    ''' <param name="udtSYOHN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncAdd仕入バラ(udtM As Data_M, udtSYOHN As mclsSYOHN.Data) As Integer
        ' blnAdd is always True, so a component is added even when its product lookup fails.
        Dim blnAdd As Boolean = True
        ' Reads every component of the set product from the set master and queues one component
        ' line for each. Returns the component count, or the value fncGetAll returned when it is
        ' zero or less.
        Dim blnRet As Boolean
        Dim udtBara As Data_M = New Data_M

        Dim intI_Bara As Integer = 0  '//ＩＮＤＥＸ
        Dim intMaxLine_Bara As Integer = 0    '//バラの件数

        ' セット区分マスタを参照するためにセットキーを作成する
        With gobjSETMF

            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD

            ' Under the product store lock, set definitions are read under store 0 instead of the
            ' product's store.
            If gintSyohnTenpoLock = 1 Then .mintTenpo = 0

        End With

        'セットの種類の数だけ繰り返す
        intMaxLine_Bara = gobjSETMF.fncGetAll()

        '取得件数
        If intMaxLine_Bara <= 0 Then
            Return intMaxLine_Bara
        End If

        ' Set master rows are addressed from index 1 up to the count returned.
        For intI_Bara = 1 To intMaxLine_Bara

            ' 商品マスタの検索
            gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintIni会社
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intI_Bara).mlngJAN
            End With

            blnRet = gobjSYOHN.fnc商品_get()

            If blnRet Or blnAdd Then

                ' A component shares its parent's line number and is told apart by the set master
                ' row number, so the parent keeps row number 0.
                udtBara.intLine = udtM.intLine
                udtBara.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                udtBara.intBGYO = gobjSETMF.mudtSETMF(intI_Bara).mintGYO
                udtBara.lngTANTO = udtM.lngTANTO
                udtBara.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                udtBara.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                udtBara.lngJAN = gobjSETMF.mudtSETMF(intI_Bara).mlngJAN
                udtBara.intTOKUBAI = 0
                udtBara.intHAHOU = udtM.intHAHOU
                udtBara.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                udtBara.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                ' Component quantity is the per-set quantity times the parent quantity; for
                ' example, 2 per set and 3 sets give 6.
                udtBara.decKOSU = gobjSETMF.mudtSETMF(intI_Bara).mdecKOSU * udtM.decKOSU
                ' Component prices come from the set master, not the component's own product
                ' record.
                udtBara.decDKIN = gobjSETMF.mudtSETMF(intI_Bara).mdecDKIN
                udtBara.decDKINS = gobjSETMF.mudtSETMF(intI_Bara).mdecDKINS
                udtBara.decUKIN = gobjSETMF.mudtSETMF(intI_Bara).mdecUKIN
                udtBara.decUKINS = gobjSETMF.mudtSETMF(intI_Bara).mdecUKINS
                udtBara.decDKEI = fncRound(udtBara.decDKIN * udtBara.decKOSU, 0, gintRound仕入_原価)
                udtBara.decDKEIS = fncRound(udtBara.decDKINS * udtBara.decKOSU, 0, gintRound仕入_原価)
                udtBara.decUKEI = fncRound(udtBara.decUKIN * udtBara.decKOSU, 0, gintRound仕入_売価)
                udtBara.decUKEIS = fncRound(udtBara.decUKINS * udtBara.decKOSU, 0, gintRound仕入_売価)

                udtBara.intZKOSIN = 0
                ' The shown-amount choice follows the parent product's tax class, not the
                ' component's.
                If udtSYOHN.mintSIRTAX = 1 Then
                    udtBara.decDKINN = udtBara.decDKINS
                    udtBara.decUKINN = udtBara.decUKINS
                    udtBara.decDKEIN = udtBara.decDKEIS
                    udtBara.decUKEIN = udtBara.decUKEIS

                Else
                    udtBara.decDKINN = udtBara.decDKIN
                    udtBara.decUKINN = udtBara.decUKIN
                    udtBara.decDKEIN = udtBara.decDKEI
                    udtBara.decUKEIN = udtBara.decUKEI
                End If

                udtBara.intchkDelete = 0

                '仕入先消費税区分が９の場合、部門マスタから消費税区分をセットする。
                If udtBara.intTAXKUBN = 9 Then
                    gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                    gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
                    gobjBUMON.mudtBUMON(0).mintCD = udtBara.intBUMON
                    If gobjBUMON.fnc部門_get Then
                        udtBara.intTAXKUBN = gobjBUMON.mudtBUMON(0).mintSIRTAX
                    End If
                End If

                udtBara.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                udtBara.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtBara.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtBara.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                mlstBara.Add(udtBara)

            End If

        Next
        ' 正常終了
        Return intMaxLine_Bara

    End Function
#End Region

#Region " 仕入_1伝票_Insert "

    ''' <summary>
    ''' 仕入_1伝票_Insert
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnc仕入_1伝票_Insert() As Boolean
        ' Copies the queued lines into gobjSITZ and inserts the slip, trying up to three times. It
        ' then marks the source records or counts the failed lines, logs the result, and always
        ' clears the totals and queues.
        Dim blnRet As Boolean = False

        '作成した一伝票をINSERT
        '1 伝票のみ

        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)

        ' The arrays are one longer than the lists and filled from index 1, so index 0 stays empty
        ' and the maximum index equals the number of lines.
        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

        '具体化対応   2016/08/16 
        '仕入MAX伝票2000枚対応   2012/8/28 
        If gintDataKeta < 60 Then
            ' Below this setting, the slip number is replaced by the next value of a database
            ' sequence before the key is copied.
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
        End If

        gobjSITZ.mudtKey = mudtKey

        With gobjSITZ
            .mintTNMTNO = gintIni端末
            .mintKaisya = gintIni会社     'PC企業

            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1

        End With

        Dim intRetryCount As Integer
        ' Waits 5 seconds between failed attempts. After the loop, intRetryCount is the attempt
        ' that succeeded, or 3 if all failed.
        For intRetryCount = 1 To 3 '3回トライする

            blnRet = gobjSITZ.FncSITZ_Insert_Syori()

            If blnRet Or intRetryCount = 3 Then Exit For

            System.Threading.Thread.Sleep(5 * 1000)

        Next

        If blnRet Then
            '書込済処理
            fncReWriteFlg_C(mlstRecNum)
            ' Only keys of slips that were inserted are kept, for MakeMonitorSiireSQL.
            glstKey_SITZ.Add(gobjSITZ.mudtKey)
        Else
            ' Failure counts the detail lines of the slip, not one per slip.
            gint書込失敗件数 = gint書込失敗件数 + gobjSITZ.mintM_udt_Max
        End If

        Call subPutLog("仕入Insert Ret=" & blnRet.ToString() _
                        & "  リトライ回数=" & intRetryCount.ToString() _
                        & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString() _
                        & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString())

        'INSERT後処理
        subClearT()
        subClear仕入()

        Return blnRet
    End Function
#End Region
#Region " 仕入合計_追加 "

    ''' <summary>
    ''' 仕入合計_追加
    ''' </summary>
    ''' <param name="udtM"></param>
    ''' <param name="udtSYOHN"></param>
    ''' <remarks></remarks>
    Private Sub subAdd仕入合計(udtM As Data_M, udtSYOHN As mclsSYOHN.Data, intTAXCOMP As Integer, intTAXKUBN As Integer, intDDate As Integer)

        ' Adds one line to the running slip totals in gobjSITZ.mudtT. Tax amounts are recomputed
        ' from the running totals on each call, so after the last line they describe the whole
        ' slip.
        Dim decTAXKIN As Decimal

        decTAXKIN = 0

        With gobjSITZ.mudtT
            'ヘッダエリア

            .lngTANTO = udtM.lngTANTO
            .decTKOSU = .decTKOSU + udtM.decKOSU

            .decTDKEI = .decTDKEI + udtM.decDKEI
            .decTDKEIS = .decTDKEIS + udtM.decDKEIS
            .decTDKEIN = .decTDKEIN + udtM.decDKEIN

            .decTUKEI = .decTUKEI + udtM.decUKEI
            .decTUKEIS = .decTUKEIS + udtM.decUKEIS
            .decTUKEIN = .decTUKEIN + udtM.decUKEIN

            ' The bucket is chosen by the product's tax class: 0 taxable exclusive, 1 inclusive, 2
            ' non-taxable. Only class 0 amounts are spread over the tax-rate buckets used for the
            ' tax total.
            Select Case udtSYOHN.mintSIRTAX
                Case 0
                    .decSZEI_TAISYO_D = .decSZEI_TAISYO_D + udtM.decDKEI
                    .decSZEI_TAISYO_U = .decSZEI_TAISYO_U + udtM.decUKEI
                    Call SetPriceAtTaxRate(udtM, mudtRatePrice)
                Case 1
                    .decUZEI_TAISYO_D = .decUZEI_TAISYO_D + udtM.decDKEI
                    .decUZEI_TAISYO_U = .decUZEI_TAISYO_U + udtM.decUKEI
                Case 2
                    .decHZEI_TAISYO_D = .decHZEI_TAISYO_D + udtM.decDKEI
                    .decHZEI_TAISYO_U = .decHZEI_TAISYO_U + udtM.decUKEI
            End Select

            ' The tax is the tax-inclusive total of the rate buckets minus their exclusive base.
            ' For example, a total of 110 against a base of 100 gives a tax of 10; it is set only
            ' for suppliers with tax class 1.
            decTAXKIN = Get合計税込額(mudtRatePrice, intTAXCOMP)
            .decNEBIKI = 0
            .decSORYO = 0
            If intTAXKUBN = 1 Then
                .decTAXKIN = decTAXKIN - .decSZEI_TAISYO_D
            Else
                .decTAXKIN = 0
            End If


            .intITAK = udtM.intITAK

            'フッタエリア
            .decSKEI = 0
            .lngTEGATA = 0
            .intTEDATE = 0
            .decTESURYO = 0
            .lngZAN = 0
            .strMEMO = ""

            '伝票計レコード用項目

            .decTKKEI = .decTDKEI
            ' The "K" totals repeat the cost totals on each call, so they always match the latest
            ' line.
            .decTKKEIS = .decTDKEIS
            .decTKKEIN = .decTDKEIN

            .decSZEI_TAISYO_K = .decSZEI_TAISYO_D
            .decTPKEIN = 0
            .decTAXKKIN = .decTAXKIN

        End With
    End Sub
#End Region

#Region " 仕入伝票計_クリア "

    ''' <summary>
    ''' 仕入伝票計_クリア
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub subClearT()
        ' Resets the slip totals between slips; it must run before the next slip's first line so
        ' totals do not carry over.
        With gobjSITZ.mudtT
            .intGYO = 0
            .lngTANTO = 0
            .decTKOSU = 0

            .decTDKEI = 0
            .decTDKEIS = 0
            .decTDKEIN = 0

            .decTUKEI = 0
            .decTUKEIS = 0
            .decTUKEIN = 0

            .decSZEI_TAISYO_D = 0
            .decSZEI_TAISYO_U = 0
            .decUZEI_TAISYO_D = 0
            .decUZEI_TAISYO_U = 0
            .decHZEI_TAISYO_D = 0
            .decHZEI_TAISYO_U = 0

            .decNEBIKI = 0
            .decSORYO = 0
            .decTAXKIN = 0

            .intITAK = 0
            .decSKEI = 0
            .lngTEGATA = 0
            .intTEDATE = 0
            .decTESURYO = 0
            .lngZAN = 0
            .strMEMO = " "

            .decTKKEI = 0
            .decTKKEIS = 0
            .decTKKEIN = 0
            .decSZEI_TAISYO_K = 0
            .decTAXKKIN = 0

        End With
    End Sub
#End Region

#Region " 仕入_クリア "

    ''' <summary>
    ''' 仕入_クリア
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub subClear仕入()
        ' Empties the line, component and record-number queues and zeroes the rate buckets. The
        ' current key and glstKey_SITZ are kept.
        Dim intLp As Integer
        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If

        If mlstBara IsNot Nothing Then
            mlstBara.Clear()
        End If

        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If

        ' Both rate and price are zeroed so the next slip's first line starts the buckets afresh.
        For intLp = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(intLp).decTaxRate = 0
            mudtRatePrice(intLp).decPrice = 0
        Next
    End Sub

#End Region

#End Region
#Region "クエリー"
    ''' <summary>
    ''' Keys of every slip inserted so far; nothing in this module clears it.
    ''' </summary>
    Public glstKey_SITZ As New List(Of Data_Key)
    ''' <summary>
    ''' Builds a query for the parent lines (row number 0) of the given slips, with product name and
    ''' cost from SYOHN through an outer join, and slip memo and totals from SITZT. Each key field
    ''' becomes its own IN list, so any combination of the listed values matches, not only the exact
    ''' key tuples. Only slips with deletion date 0 or 99999999 are read. Under the store lock,
    ''' products are matched at store 0.
    ''' </summary>
    Public Function MakeMonitorSiireSQL(lstKey As List(Of Data_Key)) As String

        Dim strRet As String = ""
        Dim intS_DATE(lstKey.Count - 1) As Integer
        Dim intTENPO(lstKey.Count - 1) As Integer
        Dim intSIIRE(lstKey.Count - 1) As Integer
        Dim intDDATE(lstKey.Count - 1) As Integer
        Dim intSEQ(lstKey.Count - 1) As Integer

        For i As Integer = 0 To lstKey.Count - 1

            intS_DATE(i) = lstKey(i).intS_DATE
            intTENPO(i) = lstKey(i).intTENPO
            intSIIRE(i) = lstKey(i).intSIIRE
            intDDATE(i) = lstKey(i).intDDATE
            intSEQ(i) = lstKey(i).intSEQ
        Next

        strRet += " SELECT "
        strRet += "  coalesce(A.KUBN    ,0 ) AS KUBN   "
        strRet += " ,coalesce(A.TENPO   ,0 ) AS TENPO  "
        strRet += " ,coalesce(A.DDATE   ,0 ) AS DDATE  "
        strRet += " ,coalesce(A.DENP    ,0 ) AS DENP   "
        strRet += " ,coalesce(G.MEMO  ,' ' ) AS MEMO "
        strRet += " ,coalesce(A.GYO     ,0 ) AS GYO    "
        strRet += " ,coalesce(A.TANTO   ,0 ) AS TANTO  "
        strRet += " ,coalesce(A.JAN     ,0 ) AS JAN    "
        strRet += " ,coalesce(A.BUMON   ,0 ) AS BUMON  "
        strRet += " ,coalesce(B.NM     ,' ') AS JAN_NM "
        strRet += " ,coalesce(B.DKIN   ,0  ) AS JAN_DKIN "
        strRet += " ,coalesce(A.KOSU   ,0 ) AS KOSU   "
        strRet += " ,coalesce(A.DKINN  ,0 ) AS DKINN  "
        strRet += " ,coalesce(A.UKINN  ,0 ) AS UKINN  "
        strRet += " ,coalesce(A.DKEIN  ,0 ) AS DKEIN  "
        strRet += " ,coalesce(A.UKEIN  ,0 ) AS UKEIN  "
        strRet += " ,coalesce(A.DKIN   ,0 ) AS DKIN "
        strRet += " ,coalesce(A.UKINS  ,0 ) AS UKINS "
        strRet += " ,coalesce(A.SEQ    ,0 ) AS SEQ "
        strRet += " ,coalesce(A.S_DATE ,0 ) AS S_DATE  "
        strRet += " ,coalesce(A.KOSTIME ,0) AS KOSTIME "
        strRet += " ,coalesce(A.MAKER ,0 )  AS MAKER   "
        strRet += " ,coalesce(A.SIIRE ,0 )  AS SIIRE "
        strRet += " ,coalesce(A.ITAK  ,0 )  AS ITAK  "
        strRet += " ,coalesce(A.TAXKUBN ,0 ) AS TAXKUBN "
        strRet += " ,coalesce(A.DELDATE ,0 ) AS DELDATE "
        strRet += " ,coalesce(A.CYOUAI  ,0 ) AS CYOUAI "
        strRet += "  ,coalesce(A.HINBAN ,' ') as HINBAN "
        strRet += "  ,coalesce(A.COLONO  ,0 ) as COLONO "
        strRet += "  ,coalesce(A.SIZENO  ,0 ) as SIZENO "
        strRet += "  ,coalesce(A.KISETU  ,0 ) as KISETU "
        strRet += "  ,coalesce(A.COLOR , ' ') as COLOR  "
        strRet += "  ,coalesce(A.SSIZE , ' ') as SSIZE  "
        strRet += "  ,coalesce(G.SORYO  ,0 ) AS UNSOU "
        strRet += "  ,coalesce(G.TDKEIN ,0 ) AS TDKEIN  "
        strRet += "  ,coalesce(G.NEBIKI ,0 ) AS GNEBI "
        strRet += "  ,coalesce(G.MEMO ,' ' ) AS G_MEMO "
        strRet += " FROM SITZM A, SYOHN B, SITZT G"
        strRet += " WHERE "
        strRet += "      A.KAISYA  = G.KAISYA "
        strRet += "  AND A.S_DATE  = G.S_DATE "
        strRet += "  AND A.TENPO  = G.TENPO "
        strRet += "  AND A.KUBN  = G.KUBN "
        strRet += "  AND A.SIIRE  = G.SIIRE "
        strRet += "  AND A.SEQ  = G.SEQ "
        strRet += "  AND A.DDATE  = G.DDATE "
        strRet += "  AND A.DENP  = G.DENP "
        strRet += "  AND A.BGYO = 0 "

        strRet += "  AND G.KAISYA = " & gintIni会社.ToString()
        strRet += "  AND (G.DELDATE = 0 OR G.DELDATE = 99999999)"

        strRet += "  AND G.S_DATE in ( " & String.Join(",", intS_DATE) & " )"
        strRet += "  AND G.TENPO in ( " & String.Join(",", intTENPO) & " )"
        strRet += "  AND G.SIIRE in ( " & String.Join(",", intSIIRE) & " )"
        strRet += "  AND G.DDATE in ( " & String.Join(",", intDDATE) & " )"
        strRet += "  AND G.SEQ  in ( " & String.Join(",", intSEQ) & " )"

        strRet += "  AND A.KAISYA = B.KAISYA(+)"
        If gintSyohnTenpoLock = 1 Then
            strRet += "  AND 0 = B.TENPO(+)"
        Else
            strRet += "  AND A.TENPO  = B.TENPO(+)"
        End If
        strRet += "  AND A.JAN    = B.CD(+)"

        strRet += " ORDER BY A.TENPO, A.S_DATE, A.SEQ, A.GYO "

        Return strRet
    End Function
#End Region

End Module
