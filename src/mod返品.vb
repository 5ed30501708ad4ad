' Builds purchase-return slips from imported row data. fncAdd返品明細 is called once per source row:
' it checks the supplier, adjustment-partner and department codes against the masters, prices the
' line, expands set items into component rows, and adds lines, record numbers and slip totals to
' module state and gobjSITZ. fnc返品_1伝票_Insert then writes everything gathered since the last
' insert as one slip and clears that state. mudtKey is rewritten by every row, so the slip carries
' the key of the last row added. All rows of a slip must be added before the insert is called.
Option Strict On
Option Explicit On

Module mod返品
    ''' <summary>
    ''' Slip key rebuilt by every call of fncAdd返品明細; fncAdd返品バラ reads its delivery date for tax
    ''' rates, and the insert uses whatever the last row left here.
    ''' </summary>
    Private mudtKey As clsSITZ.ClsSITZ.Data_Key
    ''' <summary>
    ''' Parent lines of the current slip in order; only rows with nonzero quantity land here, so
    ''' Count + 1 yields contiguous 1-based line numbers.
    ''' </summary>
    Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)        '追加 Insert実行単位
    ''' <summary>
    ''' Component rows produced from set items; each carries its parent's line number.
    ''' </summary>
    Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)       '追加 Insert実行単位
    Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)        '追加 Insert実行単位
    ''' <summary>
    ''' Record numbers of every accepted source row, including zero-quantity rows that never reach
    ''' mlstM, handed to fncReWriteFlg_C only after a successful insert.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)                     '追加 Insert実行単位
    ''' <summary>
    ''' Five per-tax-rate slots (indices 0 to 4) that collect inner-tax amounts for Get合計税込額; zeroed
    ''' by subClear返品.
    ''' </summary>
    Private mudtRatePrice(4) As RatePrice          '追加 Insert実行単位
    ''' <summary>
    ''' Returns 0 when clean, and -11 to -14 when a check failed but gblnErrOK lets the row through.
    ''' Returns -1 (the set master could not be read) to -4 when processing must stop; the row is
    ''' then not stored.
    ''' </summary>
    Public Function fncAdd返品明細(ByVal strRowData() As String, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, ByVal intErrField As Integer) As Integer
        Dim udtM As New clsSITZ.ClsSITZ.Data_M
        Dim intSIIRE As Integer = 0  '仕入先コードchk用
        Dim intHENKUBN As Integer = 2     '返品区分
        Dim decDKIN As Decimal      'データの原価単価保持用
        Dim decUKIN As Decimal      'データの売価単価保持用
        Dim intTAXCOMP As Integer   '仕入先マスタの税額計算方法
        Dim intTAXKUBN As Integer   '仕入先マスタの外税区分
        Dim blnExist As Boolean     'マスタ存在フラグ
        Dim intCYOUAI As Integer    '調整相手先コード
        Dim errchk As Integer = 0   'エラーチェック用
        Dim intReturn As Integer

        intCYOUAI = 0
        intTAXCOMP = 0
        intTAXKUBN = 0
        intReturn = 0
        decDKIN = 0
        decUKIN = 0
        ' Fields 11 and 12 are optional unit cost and selling price; blank or non-numeric text
        ' leaves 0, which later means the product master price is kept.
        If IsNumeric(strRowData(11)) Then decDKIN = CDec(strRowData(11))
        If IsNumeric(strRowData(12)) Then decUKIN = CDec(strRowData(12))
        intSIIRE = 0

        '返品区分Upd
        If strRowData(0) = "53" Then intHENKUBN = 12

        ' With record layouts under 60 the supplier defaults to the product master's; a nonblank
        ' field 9 overrides it in either layout.
        If gintDataKeta < 60 Then
            intSIIRE = udtSYOHN.mintSIIRE
        End If

        ' A nonblank field 10 is the adjustment-partner code; blank leaves 0, which triggers the
        ' supplier-master lookup below.
        If Not String.IsNullOrWhiteSpace(strRowData(10)) Then
            '調整相手先コードに値がある場合
            intCYOUAI = CInt(strRowData(10))
        End If


        '仕入先情報取得
        If Not String.IsNullOrWhiteSpace(strRowData(9)) Then
            intSIIRE = CInt(strRowData(9))
        End If

        '仕入先名称取得
        If intCYOUAI = 0 Then
            '調整相手先コードが未セットの時、仕入先を仕入先マスタから探す
            gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
            ' With no partner code in the data, the supplier's own master record supplies it; a
            ' missing supplier is a warning (-14) under gblnErrOK, otherwise processing stops with
            ' -4.
            gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
            gobjSIIRE.mudtSIIRE(0).mintCD = intSIIRE
            blnExist = gobjSIIRE.fnc仕入先_get()
            If Not blnExist Then
                '存在しない時
                If gblnErrOK Then
                    errchk = -14 '警告
                Else
                    '強制中止
                    Return -4
                End If
            Else
                intCYOUAI = gobjSIIRE.mudtSIIRE(0).mintCYOUAI    'データ内 調整相手先コードセット
            End If
        End If
        ' A partner different from the supplier must itself exist as a supplier, and a partner of
        ' 0 here means the master gave none; both failures follow the same -14 / -4 rule. Example:
        ' supplier 100 with partner 200 looks up 200, while supplier 100 with partner 100 skips
        ' this block.
        If intSIIRE <> intCYOUAI Then '仕入先コードと調整相手先コードが同一ではない
            '調整相手先コードが、画面上の開いている仕入先と違っていた時
            If intCYOUAI = 0 Then
                If gblnErrOK Then
                    errchk = -14 '調整相手先コードがおかしい警告
                Else
                    Return -4
                End If
            Else
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
                gobjSIIRE.mudtSIIRE(0).mintCD = intCYOUAI
                blnExist = gobjSIIRE.fnc仕入先_get()
                If Not blnExist Then
                    '存在しない時
                    If gblnErrOK Then
                        errchk = -14 '警告
                    Else
                        '強制中止
                        Return -4
                    End If
                End If
            End If
        End If

        ' Final read of the data's supplier, leaving gobjSIIRE.mudtSIIRE(0) holding it for the
        ' SOUGAKU check and intHAHOU below. Each warning overwrites the previous one, so the last
        ' failing check decides the returned code.
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
        gobjSIIRE.mudtSIIRE(0).mintCD = intSIIRE       'データから有る仕入先コードをセット
        blnExist = gobjSIIRE.fnc仕入先_get()
        If Not blnExist Then
            '存在しない時
            If gblnErrOK Then
                errchk = -12 '警告
            Else
                '強制中止
                Return -2
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP '仕入先マスタの税額計算方法をセット
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN '仕入先マスタの外税区分をセット

            ' Rounding modes for cost and selling extended amounts come from this supplier and
            ' stay in globals, so fncAdd返品バラ rounds component rows the same way.
            gintRound仕入_原価 = gobjSIIRE.mudtSIIRE(0).mintDKEI_COMP
            gintRound仕入_売価 = gobjSIIRE.mudtSIIRE(0).mintUKEI_COMP

            ' When partner linkage is on (type 1), the supplier master's partner code replaces
            ' whatever the data or earlier lookups set.
            If gint帳合先Type = 1 Then      '新    '帳合先Type(0:連動なし / 1:帳合先連動)
                intCYOUAI = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If
        End If


        '課税区分　部門マスタよりセットに変更
        If udtSYOHN.mintSIRTAX = 9 Then      '納品時の上書き起票では消費税区分を適用しない
            '部門マスタの読込み
            gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            ' Tax class 9 on the product defers to its department; a missing department warns with
            ' -13 or stops with -3.
            gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
            gobjBUMON.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            blnExist = gobjBUMON.fnc部門_get()
            If Not blnExist Then
                If gblnErrOK Then
                    '存在しない時
                    errchk = -13 '警告
                Else
                    '強制中止
                    Return -3
                End If
            End If
            ' The department's class replaces the product's on this local copy, which the pricing,
            ' N-amount choice and totals below all use.
            udtSYOHN.mintSIRTAX = gobjBUMON.mudtBUMON(0).mintSIRTAX
        End If
        ' Suppliers with SOUGAKU = 1 turn any class except non-taxable (2) into outer tax (1).
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And udtSYOHN.mintSIRTAX <> 2 Then
            udtSYOHN.mintSIRTAX = 1
        End If

        '伝票情報セット
        mudtKey.intS_DATE = gintPC処理日    '処理日
        ' Fields 1, 3 and 8 (store, slip number, person in charge) must hold numeric text for CInt
        ' and CLng.
        mudtKey.intTENPO = CInt(strRowData(1))
        mudtKey.intKUBN = intHENKUBN
        mudtKey.intSIIRE = intSIIRE
        ' Field 6 holds a six-digit date with a two-digit year; prefixing "20" makes an
        ' eight-digit integer, e.g. text yymmdd becomes 20yymmdd. When gint返品DDATE = 1 the data's
        ' date is replaced by a fixed far-future value.
        mudtKey.intDDATE = CInt("20" & strRowData(6))
        If gint返品DDATE = 1 Then '95:07:25 ADD START --------------------------------->
            mudtKey.intDDATE = 20991231     '95:07:17 ADD
        End If '95:07:25 ADD END ------------------------------------------------------>
        mudtKey.intDENP = CInt(strRowData(3))       '伝票番号
        mudtKey.intCYOUAI = intCYOUAI                   '調整相手先コード (データにあれば:調整相手先コード)
        ' Slip numbers of 1 or less draw a fresh number from the sequence; the insert may replace
        ' it again.
        If mudtKey.intDENP <= 1 Then
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
        End If

        '担当者
        gobjSITZ.mlngTANTO = CLng(strRowData(8))


        '明細項目セット
        '単価・金額を初期化
        '------------------------------

        '行NoをセットしINSERT
        udtM.intLine = mlstM.Count + 1
        ' The product's set flag is copied; it is reset to 0 after expansion if the set master
        ' lists no components.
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
        ' Master prices are the starting point; the input values from fields 11 and 12 override
        ' them below only when positive.
        udtM.decDKIN = udtSYOHN.mdecDKIN
        udtM.decDKINS = udtSYOHN.mdecDKINS
        udtM.decUKIN = udtSYOHN.mdecUKIN
        udtM.decUKINS = udtSYOHN.mdecUKINS
        '単価・金額をセット
        '------------------------------

        '入力された値が優先
        If udtM.intTAXKUBN = 0 Then
            ' Inner (0) and outer (1) classes are handled identically: an input cost is
            ' tax-excluded, and its included value is derived at the delivery-date rate. An input
            ' selling price is taken as tax-included, and its excluded value is derived at the
            ' processing-date rate, unless gintHT売価税種別 = 1 treats it as tax-excluded instead.
            If 0 < decDKIN Then
                udtM.decDKIN = decDKIN
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If
            If 0 < decUKIN Then
                udtM.decUKINS = decUKIN
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                If gintHT売価税種別 = 1 Then
                    udtM.decUKIN = decUKIN
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM.intTAXKUBN = 1 Then
            If 0 < decDKIN Then
                udtM.decDKIN = decDKIN
                udtM.decDKINS = fncGet税込額(udtM.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If
            If 0 < decUKIN Then
                udtM.decUKINS = decUKIN
                udtM.decUKIN = fncGet税抜額(udtM.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                If gintHT売価税種別 = 1 Then
                    udtM.decUKIN = decUKIN
                    udtM.decUKINS = fncGet税込額(udtM.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM.intTAXKUBN = 2 Then
            ' Non-taxable lines use the input value for both excluded and included prices.
            If 0 < decDKIN Then udtM.decDKINS = decDKIN : udtM.decDKIN = decDKIN
            If 0 < decUKIN Then udtM.decUKINS = decUKIN : udtM.decUKIN = decUKIN
        End If

        ' Extended amounts are unit price times quantity rounded to 0 decimals with the supplier's
        ' mode, e.g. 33.3 × 3 = 99.9 becomes 99 or 100 depending on that mode.
        udtM.decDKEI = fncRound(udtM.decDKIN * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decDKEIS = fncRound(udtM.decDKINS * udtM.decKOSU, 0, gintRound仕入_原価)
        udtM.decUKEI = fncRound(udtM.decUKIN * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.decUKEIS = fncRound(udtM.decUKINS * udtM.decKOSU, 0, gintRound仕入_売価)
        udtM.intZKOSIN = 0      '-- 非課税のみ手入力の可能性あり

        ' The N amounts follow the tax class: outer tax copies the tax-included figures, inner and
        ' non-taxable copy the excluded ones.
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
        ' A field error from the caller or any warning so far marks the line with 99999999; such
        ' lines are still stored but skip set expansion and slip totals.
        If intErrField = 0 And errchk = 0 Then
            udtM.intERR = 0
        Else
            udtM.intERR = 99999999
        End If
        ' Tax numbers and rates are taken at the delivery date in mudtKey.
        udtM.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)


        'バラデータの追加
        If udtSYOHN.mintSETKUB = 1 AndAlso
            udtM.intERR = 0 AndAlso
            udtM.decKOSU <> 0 Then
            ' Expansion runs only for clean set items with nonzero quantity. A negative result
            ' marks the line as an error (-11 warning or -1 stop). A result of 0 means no
            ' components, so the line becomes an ordinary item. A positive count keeps the set
            ' flag, with the components in mlstBara.
            intReturn = fncAdd返品バラ(udtM, udtSYOHN)
            If intReturn < 0 Then
                udtM.intERR = 99999999
                errchk = If(gblnErrOK, -11, -1)  'セットマスタ読込みエラー
            End If
            If intReturn = 0 Then
                udtM.intMKUBN = 0
            End If
        End If

        '作成されたデータの件数が0でなければ追加 , バラデータ読込みが強制終了出ない時  0:セットではない 1,2,3
        If 0 <= intReturn Or gblnErrOK Then
            '数量0の明細行は削除
            If udtM.decKOSU <> 0 Then
                ' Zero-quantity rows stay out of the slip, but their record number is still
                ' listed, so their flag is rewritten with the rest.
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If
        '伝票合計(エラーが無くて数量が0じゃない時)
        If udtM.intERR = 0 And udtM.decKOSU <> 0 Then
            subAdd仕入合計(udtM, udtSYOHN, intTAXCOMP, intTAXKUBN)
        End If

        '戻り値　設定
        Return errchk
    End Function

    ''' <summary>
    ''' Reads the set master for the parent product and appends one component row to mlstBara per
    ''' entry. It returns the entry count from fncGetAll, held in the function name itself; 0 or
    ''' less returns at once with nothing added.
    ''' </summary>
    Private Function fncAdd返品バラ(ByVal udtM As clsSITZ.ClsSITZ.Data_M, udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer
        Dim udtB As New clsSITZ.ClsSITZ.Data_M                    'セットマスタデータバッファ
        Dim blnAdd As Boolean = True        'バラデータ追加フラグ
        Dim blnExist As Boolean             '商品マスタ読込み用フラグ
        Dim ix_set As Integer = 0           'セットマスタIndex
        '親データを基にセットマスタを読込み････
        gobjSETMF.mintKaisya = udtSYOHN.mintKAISYA          '会社コード
        gobjSETMF.mintTenpo = udtSYOHN.mintTENPO
        gobjSETMF.mlngCd = udtSYOHN.mlngCD
        ' With gintSyohnTenpoLock = 1 the set master is read under store 0 rather than the
        ' product's store.
        If gintSyohnTenpoLock = 1 Then
            gobjSETMF.mintTenpo = 0  '店舗コード
        End If
        fncAdd返品バラ = gobjSETMF.fncGetAll()
        If fncAdd返品バラ <= 0 Then Exit Function
        ' Set master entries are indexed from 1 to the count.
        For ix_set = 1 To fncAdd返品バラ
            '商品マスタをセットマスタの商品コードを持って初期化あるいはキー違い読込み
            gobjSYOHN.sub商品_Clear_All()
            gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintIni会社                 '会社コード
            gobjSYOHN.mudtSYOHN(0).mintTENPO = udtSYOHN.mintTENPO    '店舗コード
            gobjSYOHN.mudtSYOHN(0).mlngCD = gobjSETMF.mudtSETMF(ix_set).mlngJAN        'JANコード
            blnExist = gobjSYOHN.fnc商品_get()
            ' blnAdd is always True, so every component is added whether or not its product
            ' exists; the fields read from gobjSYOHN then come from the record as sub商品_Clear_All
            ' left it.
            If blnExist Or blnAdd Then   '商品マスタの有無にかかわらずバラデータを追加
                '明細項目セット
                udtB.intLine = udtM.intLine                                   '行No ※商品一覧表示順No 現在の総行数+1
                udtB.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB          '区分 1:定価取引
                udtB.intBGYO = gobjSETMF.mudtSETMF(ix_set).mintGYO           '行
                udtB.lngTANTO = udtM.lngTANTO                                 '担当者コード
                udtB.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER           'メーカー 商品マスタ参照
                udtB.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON           '部門コード 商品マスタ参照
                udtB.lngJAN = gobjSETMF.mudtSETMF(ix_set).mlngJAN                 'JANコード
                udtB.intTOKUBAI = 0                                         '特売区分　0:通常　1:特売
                udtB.intHAHOU = udtM.intHAHOU        'プログラムIDによってR=2(返品) H（発生防時）=1　小売仕入予測=3
                udtB.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK             '委託区分　1:委託 → 2:常温　5:常温カゴ車
                udtB.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX      '仕入消費税区分：0:内税　1:外税  2:非課税
                ' Quantity scales with the parent, e.g. 2 per set on a line of 3 sets gives 6.
                udtB.decKOSU = gobjSETMF.mudtSETMF(ix_set).mdecKOSU * udtM.decKOSU              '個数(セットマスタの個数*明細個数)
                ' Unit prices come from the set master entry, not the component's product master.
                udtB.decDKIN = gobjSETMF.mudtSETMF(ix_set).mdecDKIN                              '定価単価
                udtB.decDKINS = gobjSETMF.mudtSETMF(ix_set).mdecDKINS                            '定価単価税込
                udtB.decUKIN = gobjSETMF.mudtSETMF(ix_set).mdecUKIN                           '売上単価
                udtB.decUKINS = gobjSETMF.mudtSETMF(ix_set).mdecUKINS                            '売上単価税込
                udtB.decDKEI = fncRound(udtB.decDKIN * udtB.decKOSU, 0, gintRound仕入_原価)   '定価計
                udtB.decDKEIS = fncRound(udtB.decDKINS * udtB.decKOSU, 0, gintRound仕入_原価)   '定価計
                udtB.decUKEI = fncRound(udtB.decUKIN * udtB.decKOSU, 0, gintRound仕入_売価)   '売上単価計
                udtB.decUKEIS = fncRound(udtB.decUKINS * udtB.decKOSU, 0, gintRound仕入_売価)   '売上単価計 
                udtB.intZKOSIN = 0                                              '-- 非課税のみ手入力の可能性有り
                ' The N-amount choice follows the parent product's class: inner tax copies
                ' excluded amounts, and any other class copies the tax-included ones.
                If udtSYOHN.mintSIRTAX = 0 Then         '内税が決まっている時は、
                    udtB.decDKINN = udtB.decDKIN      '定価額
                    udtB.decUKINN = udtB.decUKIN      '売上額
                    udtB.decDKEIN = udtB.decDKEI      '定価計
                    udtB.decUKEIN = udtB.decUKEI      '売上計
                Else
                    udtB.decDKINN = udtB.decDKINS      '定価額
                    udtB.decUKINN = udtB.decUKINS      '売上額
                    udtB.decDKEIN = udtB.decDKEIS      '定価計
                    udtB.decUKEIN = udtB.decUKEIS      '売上計
                End If
                udtB.intchkDelete = 0

                ' A component class of 9 defers to its department; if the department is missing,
                ' the 9 stays.
                If udtB.intTAXKUBN = 9 Then
                    gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                    gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
                    gobjBUMON.mudtBUMON(0).mintCD = udtB.intBUMON
                    If gobjBUMON.fnc部門_get() Then
                        udtB.intTAXKUBN = gobjBUMON.mudtBUMON(0).mintSIRTAX
                    End If
                End If

                udtB.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                ' Rates use the delivery date that fncAdd返品明細 placed in mudtKey before calling.
                udtB.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtB.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtB.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                '各バラデータリストに追加
                mlstBara.Add(udtB)
            End If
        Next

        Return fncAdd返品バラ
    End Function

    ''' <summary>
    ''' Writes all lines gathered since the last call as one slip, with retries, then always clears
    ''' the accumulated state; returns whether the write succeeded.
    ''' </summary>
    Public Function fnc返品_1伝票_Insert() As Boolean
        Dim blnRet As Boolean = False
        Dim ix As Integer

        'データセット
        ReDim gobjSITZ.mudtM(mlstM.Count)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)
        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

        ' Short layouts, or a slip number at or below gint自動伝票番号, always take a fresh number from
        ' the sequence.
        If gintDataKeta < 60 Or mudtKey.intDENP <= gint自動伝票番号 Then
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
        End If

        gobjSITZ.mudtKey = mudtKey

        With gobjSITZ
            .mintTNMTNO = gintIni端末               '端末番号
            .mintKaisya = gintIni会社
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1
        End With

        'インサート
        For ix = 1 To 3
            ' Up to three attempts with a 5-second pause between them; Exit For leaves ix at the
            ' attempt number (1 to 3), which the log reports.
            blnRet = gobjSITZ.FncSITZ_Insert_Syori()
            If blnRet Then
                Exit For
            ElseIf ix = 3 Then
                Exit For
            Else
                Threading.Thread.Sleep(5000)
            End If
        Next
        If blnRet Then
            ' Only a successful write rewrites the source records' flags and registers the key; a
            ' failure adds the slip's line count to gint書込失敗件数.
            fncReWriteFlg_C(mlstRecNum)
            glstKey_SITZ.Add(gobjSITZ.mudtKey)
        Else
            gint書込失敗件数 += gobjSITZ.mintM_udt_Max
        End If
        subPutLog("返品Insert Ret=" & blnRet.ToString & "  リトライ回数=" & ix.ToString _
                  & "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)
        'データクリア
        subClearT()
        ' Clearing happens on failure too, so the failed rows do not carry over into the next
        ' slip.
        subClear返品()

        Return blnRet
    End Function

    ''' <summary>
    ''' Adds one clean line to the running totals in gobjSITZ.mudtT and recomputes the tax and
    ''' derived fields on every call, so after the last line they reflect the whole slip.
    ''' </summary>
    Private Sub subAdd仕入合計(ByVal udtM As clsSITZ.ClsSITZ.Data_M, ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, ByVal intTAXCOMP As Integer, ByVal intTAXKUBN As Integer)
        Dim decTAX As Decimal
        decTAX = 0
        '伝票合計
        With gobjSITZ
            .mudtT.lngTANTO = udtM.lngTANTO
            .mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU
            .mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI
            .mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS
            .mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN
            .mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI
            .mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS
            .mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN
            ' The class here is the one fncAdd返品明細 may have replaced from the department or the
            ' supplier flag; only inner-tax lines feed mudtRatePrice.
            Select Case udtSYOHN.mintSIRTAX    '課税区分
                Case 0
                    '内税(税抜き分　内数) 
                    .mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI
                    SetPriceAtTaxRate(udtM, mudtRatePrice)
                Case 1
                    '外税
                    .mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI
                Case 2
                    '非課税
                    .mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI
                    .mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI
            End Select
            ' Get合計税込額 works over all inner-tax amounts gathered so far with the supplier's
            ' calculation method. When the supplier's outer-tax flag is 1, the tax amount is that
            ' result minus the inner-tax cost base.
            decTAX = Get合計税込額(mudtRatePrice, intTAXCOMP)
            .mudtT.decNEBIKI = 0              '値引き
            .mudtT.decSORYO = 0               '送料
            If intTAXKUBN = 1 Then
                .mudtT.decTAXKIN = decTAX - .mudtT.decSZEI_TAISYO_D
            Else
                .mudtT.decTAXKIN = 0            '消費税額
            End If

            ' Taken from the line most recently added.
            .mudtT.intITAK = udtM.intITAK     '委託の単独のなので変わらないはず
            .mudtT.decSKEI = 0                '請求額
            .mudtT.lngTEGATA = 0              '手形金額
            .mudtT.intTEDATE = 0              '手形期日
            .mudtT.decTESURYO = 0             '手形料
            .mudtT.lngZAN = 0                 '残金額
            .mudtT.strMEMO = ""               'メモ
            ' The K totals mirror the cost totals.
            .mudtT.decTKKEI = .mudtT.decTDKEI
            .mudtT.decTKKEIS = .mudtT.decTDKEIS
            .mudtT.decTKKEIN = .mudtT.decTDKEIN
            .mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D
            .mudtT.decTPKEIN = 0
            .mudtT.decTAXKKIN = .mudtT.decTAXKIN
        End With


    End Sub
    ''' <summary>
    ''' Empties the lists and zeroes all five rate slots so the next slip starts empty; mudtKey is
    ''' left as is and is rebuilt by the next row.
    ''' </summary>
    Public Sub subClear返品()
        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If
        If mlstBara IsNot Nothing Then
            mlstBara.Clear()
        End If
        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If
        For ix As Integer = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(ix).decTaxRate = 0
            mudtRatePrice(ix).decPrice = 0
        Next
    End Sub

End Module
