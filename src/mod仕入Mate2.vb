' Builds one purchase slip in memory from rows of a Mate2 import file, then writes it through
' gobjSITZ in one insert. Each row goes through one of two add methods. fncAdd仕入明細Mate2商品ﾏｽﾀ takes
' its item values from a product-master record; fncAdd仕入明細Mate2 takes them from an order object.
' Both look up the supplier, work out unit prices and extended amounts, and append the detail to
' mlstM and the source record number to mlstRecNum. They also add the amounts into gobjSITZ.mudtT
' and the tax-rate buckets, and set products are broken into component rows in mlstBara. Every add
' call rewrites the slip key, so the last row's key is the one fnc仕入Mate2_1伝票_Insert writes; that
' call also clears the module state for the next slip.
Imports clsHACY
Imports clsSITZ
Imports clsSYOHN


Module mod仕入Mate2

    ''' <summary>
    ''' Slip key for the current slip. Every add call overwrites it from its own row, so the values
    ''' of the last row added are what gets inserted; the slip number is replaced from a sequence
    ''' when gintDataKeta is below 60.
    ''' </summary>
    Private mudtKey As clsSITZ.ClsSITZ.Data_Key

    ''' <summary>
    ''' Detail rows of the current slip in the order added. A new row's intLine is this list's count
    ''' plus one, and fncCheckSameHINBAN scans it for earlier rows with the same item number.
    ''' </summary>
    Private mlstM As New List(Of clsSITZ.ClsSITZ.Data_M)
    ''' <summary>
    ''' Component rows produced by fncAdd仕入バラ2 for set products. Each carries the intLine of its
    ''' parent detail so the two can be matched.
    ''' </summary>
    Private mlstBara As New List(Of clsSITZ.ClsSITZ.Data_M)
    Private mlstT As New List(Of clsSITZ.ClsSITZ.Data_T)
    ''' <summary>
    ''' Import record numbers (glngNowRecNum) of every row accepted for this slip, including rows
    ''' whose zero quantity left no detail. After a successful insert they are passed to
    ''' fncReWriteFlg_C.
    ''' </summary>
    Private mlstRecNum As New List(Of Long)

    ''' <summary> 消費税の種類毎の値段、合計 </summary>
    Private mudtRatePrice(4) As RatePrice

    '''<summary>
    '''仕入明細テーブル(Mate2)にインサート(商品マスタ取得)
    '''</summary>
    '''<param name="strRowData">Mate2読込データ</param>
    '''<param name="udtSYOHN">商品マスタ項目</param>
    '''<returns>0:正常終了、-2:仕入先マスタエラー、-3:部門マスタエラー、
    '''            -4:帳合先の仕入先マスタエラー</returns>
    '''<remarks>
    '''</remarks>
    Function fncAdd仕入明細Mate2商品ﾏｽﾀ(ByVal strRowData() As String, _
                ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data, _
                  ByVal intErrField As Integer) As Integer

        ' Return codes work as follows. With gblnErrOK false, the first supplier or department
        ' failure returns -4, -2 or -3 at once. With gblnErrOK true the row continues, is marked
        ' in error, and -14, -12, -13 or -11 comes back, a later failure overwriting an earlier
        ' code. A set decomposition failure with gblnErrOK false gives -1 and drops the row.
        Dim blnFind As Boolean
        Dim strWork As String
        Dim intTorihiki As Integer

        Dim udtM1 As clsSITZ.ClsSITZ.Data_M
        Dim intReturnCD As Integer
        Dim intB As Integer
        Dim intTAXCOMP As Integer
        Dim intTAXKUBN As Integer
        Dim intTrimSize As Integer
        Dim intMOTOSIRE As Integer
        Dim intFileSIRE As Integer
        Dim dec原単価 As Decimal
        Dim dec売単価 As Decimal

        udtM1 = New clsSITZ.ClsSITZ.Data_M
        intB = 0          'リピートカウンタ
        intTorihiki = 1
        intReturnCD = 0
        intTAXCOMP = 0
        intTAXKUBN = 0
        ' Color and size names taken from the lookup tables are cut to this many bytes by
        ' fncTrimByteSize.
        intTrimSize = 10

        intMOTOSIRE = 0
        intReturnCD = 0

        ' File unit prices start at 0. A blank or non-numeric column 11 or 12 leaves 0, which the
        ' price block below treats as keeping the master price.
        dec原単価 = 0
        dec売単価 = 0      '13.04.08
        If IsNumeric(strRowData(11)) = True Then
            dec原単価 = CDec(strRowData(11))      '原単価
        End If
        If IsNumeric(strRowData(12)) = True Then
            dec売単価 = CDec(strRowData(12))      '売単価 13.04.08
        End If


        ' A column 0 value of "23" gives transaction type 11; every other code keeps type 1.
        If strRowData(0) = "23" Then
            intTorihiki = 11     '商品券の場合、１１
        End If

        '帳合先取得 データより 2012.06.05
        If Not (String.IsNullOrWhiteSpace(strRowData(10))) Then
            ' A blank column 10 leaves the chouai code at 0. CInt raises an error on non-numeric
            ' text, so a malformed column stops the call.
            intFileSIRE = CInt(strRowData(10))  '帳合先コード 2012.07.06
        End If

        If Not (String.IsNullOrWhiteSpace(strRowData(9))) Then
            intMOTOSIRE = CInt(strRowData(9))   '原仕入先コード
        End If

        '元帳合とファイルデータの帳合は違うか
        If intMOTOSIRE <> intFileSIRE Then
            If intFileSIRE = 0 Then             'データの帳合が0はいけない。
                'ファイルデータの帳合がエラーになった場合、
                'ユーザー選択に合わせる
                If gblnErrOK Then
                    intReturnCD = -14           '繰上無しの場合入力フォームに戻る
                Else                            '繰上ありの場合この行で処理打ち切り
                    Return (-4)                 '仕入先マスタエラー
                End If
            Else
                'データの帳合が０ではない。
                'レコードにある帳合で再度仕入先を取得する。
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                ' The lookup reads its key from element 0 of a freshly created one-element array,
                ' and the code below reads the found record from that same element.
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
                gobjSIIRE.mudtSIIRE(0).mintCD = intFileSIRE
                blnFind = gobjSIIRE.fnc仕入先_get()
                '仕入先がいるか
                If blnFind = False Then

                    If gblnErrOK Then
                        intReturnCD = -14           '繰上無しの場合入力フォームに戻る
                    Else
                        Return (-4)                 '仕入先マスタエラー
                    End If
                End If
            End If
        End If

        ' When gintDataKeta is below 60, the product master's supplier replaces column 9. The tax,
        ' rounding and key values below then come from that supplier, not from the file.
        If gintDataKeta < 60 Then
            intMOTOSIRE = udtSYOHN.mintSIIRE
        End If

        'SITZ_M 用のデータをセットする
        '  まず、仕入先マスタを読み込んでから始める
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
        gobjSIIRE.mudtSIIRE(0).mintCD = intMOTOSIRE

        blnFind = gobjSIIRE.fnc仕入先_get()

        ' A missing supplier leaves the rounding globals at whatever an earlier row set, and
        ' leaves intTAXCOMP and intTAXKUBN at 0 for the totals.
        If blnFind = False Then
            If gblnErrOK Then
                intReturnCD = -12           '繰上無しの場合入力フォームに戻る
            Else
                Return (-2)                 '仕入先マスタエラー
            End If
        Else
            ' The supplier's rounding modes go into globals read by fncRound below and again in
            ' fncAdd仕入バラ2, so this lookup has to come before any amount is computed.
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            gintRound仕入_原価 = gobjSIIRE.mudtSIIRE(0).mintDKEI_COMP
            gintRound仕入_売価 = gobjSIIRE.mudtSIIRE(0).mintUKEI_COMP

            ' With gint帳合先Type = 1, the chouai code stored in the key comes from the supplier
            ' master instead of column 10.
            If gint帳合先Type = 1 Then
                intFileSIRE = gobjSIIRE.mudtSIIRE(0).mintCYOUAI
            End If
        End If

        ' Tax class 9 is resolved through the department master. The department's class overwrites
        ' udtSYOHN.mintSIRTAX, which is the value later handed to the totals.
        If udtSYOHN.mintSIRTAX = 9 Then
            '部門マスタより処理区分取得
            gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
            gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
            gobjBUMON.mudtBUMON(0).mintCD = udtSYOHN.mintBUMON
            blnFind = gobjBUMON.fnc部門_get()

            If blnFind = False Then
                If gblnErrOK Then
                    intReturnCD = -13           '繰上無しの場合入力フォームに戻る
                Else
                    Return (-3)                 '部門マスタエラー
                End If
            End If

            udtSYOHN.mintSIRTAX = gobjBUMON.mudtBUMON(0).mintSIRTAX
        End If

        ' Suppliers with mintSOUGAKU = 1 turn every class except 2 into 1. For example, class 0
        ' becomes 1 and class 2 stays 2.
        If gobjSIIRE.mudtSIIRE(0).mintSOUGAKU = 1 And udtSYOHN.mintSIRTAX <> 2 Then
            udtSYOHN.mintSIRTAX = 1
        End If


        ' The key is rebuilt from every row. Column 6 holds a two-digit-year date; prefixing "20"
        ' turns a six-digit value into an eight-digit yyyymmdd number. That number serves as the
        ' delivery date and as the date for tax rates.
        With mudtKey
            .intS_DATE = gintPC処理日
            .intTENPO = CInt(strRowData(1))
            .intKUBN = intTorihiki
            .intSIIRE = intMOTOSIRE
            .intDDATE = CInt("20" & strRowData(6))
            .intDENP = CInt(strRowData(3))
            .intCYOUAI = intFileSIRE
        End With

        ' The staff code from column 8 is kept on gobjSITZ and copied into the detail. CLng raises
        ' an error on non-numeric text.
        gobjSITZ.mlngTANTO = CLng(strRowData(8))

        '仕入明細用のデータセット
        udtM1.intLine = mlstM.Count + 1                 'ＳＥＱ（今の所それらしいのは・・・）
        udtM1.intMKUBN = 0                              '明細区分
        udtM1.intGYO = 0                                '行
        udtM1.intBGYO = 0                               '内マスタの行（締上区分に関連）
        udtM1.lngTANTO = gobjSITZ.mlngTANTO             '担当者               
        udtM1.intMAKER = udtSYOHN.mintMAKER             'ﾒｰｶｰ
        udtM1.intBUMON = udtSYOHN.mintBUMON             '部門
        udtM1.lngJAN = udtSYOHN.mlngCD                  'ＪＡＮ
        udtM1.intTOKUBAI = 0     
        udtM1.intHAHOU = gobjSIIRE.mudtSIIRE(0).mintHAHOU ' 運賃配布区分(前月以前のデータ用)
        udtM1.intITAK = udtSYOHN.mintITAK               '委託区分(前月以前のデータ用)
        udtM1.intTAXKUBN = udtSYOHN.mintSIRTAX          '課税区分
        ' CDec raises an error on a blank or non-numeric column 5, so an invalid quantity stops
        ' this call with an exception.
        udtM1.decKOSU = CDec(strRowData(5))    ' 宅 数量(セットを分解した場合は数量/セット)

        udtM1.decDKIN = udtSYOHN.mdecDKIN               '売価金額（処理日付け tokuM）
        udtM1.decDKINS = udtSYOHN.mdecDKINS             '  同上（税込金額）
        udtM1.decUKIN = udtSYOHN.mdecUKIN               '原単価金額（処理日付け tokuM）
        udtM1.decUKINS = udtSYOHN.mdecUKINS             '  同上（税込金額）

        '-------------------------------------------------------------'09/06/17 類似打ち出し変更
        If udtM1.intTAXKUBN = 0 Then
            If dec原単価 > 0 Then
                udtM1.decDKIN = dec原単価
                udtM1.decDKINS = fncGet税込額(udtM1.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKINS = dec売単価
                udtM1.decUKIN = fncGet税抜額(udtM1.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                If gintHT売価税種別 = 1 Then
                    udtM1.decUKIN = dec売単価
                    udtM1.decUKINS = fncGet税込額(udtM1.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM1.intTAXKUBN = 1 Then

            If dec原単価 > 0 Then
                udtM1.decDKIN = dec原単価
                udtM1.decDKINS = fncGet税込額(udtM1.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKINS = dec売単価
                udtM1.decUKIN = fncGet税抜額(udtM1.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                If gintHT売価税種別 = 1 Then
                    udtM1.decUKIN = dec売単価
                    udtM1.decUKINS = fncGet税込額(udtM1.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
                End If
            End If
        ElseIf udtM1.intTAXKUBN = 2 Then

            If dec原単価 > 0 Then
                udtM1.decDKINS = dec原単価
                udtM1.decDKIN = dec原単価
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKINS = dec売単価
                udtM1.decUKIN = dec売単価
            End If
        End If
        '-------------------------------------------------------------

        udtM1.decDKEI = fncRound(udtM1.decDKIN * udtM1.decKOSU, 0, gintRound仕入_原価)     '原単価合計
        udtM1.decDKEIS = fncRound(udtM1.decDKINS * udtM1.decKOSU, 0, gintRound仕入_原価)   '  同上（税込金額）
        udtM1.decUKEI = fncRound(udtM1.decUKIN * udtM1.decKOSU, 0, gintRound仕入_売価)     '売価合計
        udtM1.decUKEIS = fncRound(udtM1.decUKINS * udtM1.decKOSU, 0, gintRound仕入_売価)   '  同上（税込金額）
        udtM1.intZKOSIN = 0

        '--no9 
        If udtM1.intTAXKUBN = 1 Then

            udtM1.decDKINN = udtM1.decDKINS
            udtM1.decUKINN = udtM1.decUKINS
            udtM1.decDKEIN = udtM1.decDKEIS
            udtM1.decUKEIN = udtM1.decUKEIS
        Else

            udtM1.decDKINN = udtM1.decDKIN
            udtM1.decUKINN = udtM1.decUKIN
            udtM1.decDKEIN = udtM1.decDKEI
            udtM1.decUKEIN = udtM1.decUKEI
        End If

        udtM1.intchkDelete = 0
        ' A field error reported by the caller, or any master failure tolerated above, marks the
        ' row with 99999999. Such rows are still stored, but they skip set decomposition and the
        ' slip totals.
        If (intErrField = 0) And (intReturnCD = 0) Then
            udtM1.intERR = 0
        Else
            udtM1.intERR = 99999999
        End If

        ' Concatenating with "" turns a Nothing string into an empty one, so later Trim and
        ' comparisons get a string.
        udtM1.strHINBAN = "" & udtSYOHN.mstrHINBAN                  '品番
        udtM1.intCOLONO = udtSYOHN.mintCOLONO                       '色コード
        udtM1.intSIZENO = udtSYOHN.mintSIZENO                       'サイズコード
        udtM1.intKISETU = udtSYOHN.mintKISETU                       '季節     
        udtM1.decKKEIN = udtM1.decDKEIN
        udtM1.decPKEIN = 0
        ' The K totals mirror the cost totals computed above.
        udtM1.decKKEI = udtM1.decDKEI                               '売価合計(課税)
        udtM1.decKKEIS = udtM1.decDKEIS                             '  同上（税込金額）
        udtM1.intNDATE1 = 0
        udtM1.intKIKAKCD1 = udtSYOHN.mintKIKAKCD1     '企画コード１
        udtM1.intKIKAKCD2 = udtSYOHN.mintKIKAKCD2     '   同上２
        udtM1.intKIKAKCD3 = udtSYOHN.mintKIKAKCD3     '   同上３
        udtM1.intKIKAKCD4 = udtSYOHN.mintKIKAKCD4     '   同上４
        udtM1.intKIKAKCD5 = udtSYOHN.mintKIKAKCD5     '   同上５
        udtM1.intKIKAKCD6 = udtSYOHN.mintKIKAKCD6     '   同上６

        udtM1.intHINKUBN1 = udtSYOHN.mintHINKUBN1     '品区分１
        udtM1.intHINKUBN2 = udtSYOHN.mintHINKUBN2     '品区分２
        udtM1.intGENKA = udtSYOHN.mintGENKA           '原価フラグ
        udtM1.intPRES = udtSYOHN.mintPRES             '現送フラグ
        udtM1.intMGyo = 0

        ' gblnColorNameType chooses between the name stored on the product record and the color
        ' table name, trimmed to intTrimSize bytes; the size name below follows the same rule.
        If gblnColorNameType = True Then
            '色名称（商品マスタ登録名称）
            udtM1.strCOLONAME = "" & udtSYOHN.mstrCOLOR
        Else
            strWork = fncGetNM_MyTable(gdtbCOLOR, udtM1.intCOLONO)
            udtM1.strCOLONAME = fncTrimByteSize(strWork, intTrimSize)
        End If

        If gblnSizeNameType = True Then
            'サイズ名称（商品マスタ登録名称）
            udtM1.strSIZENAME = "" & udtSYOHN.mstrSSIZE
        Else
            strWork = fncGetNM_MyTable(gdtbSIZE, udtM1.intSIZENO)
            udtM1.strSIZENAME = fncTrimByteSize(strWork, intTrimSize)
        End If

        udtM1.strHINKUBNNM = fncGet品番区分名称(udtM1.intHINKUBN1, udtM1.intHINKUBN2)
        udtM1.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM1.intKISETU)

        udtM1.strBUMONNM = "" '部門名称 
        udtM1.decTAGKOSU = 0
        udtM1.intTAG_Flag = 0
        udtM1.intHINBAN_N = udtSYOHN.mintHINBAN_N
        udtM1.intCOLOR_N = udtSYOHN.mintCOLOR_N
        udtM1.intHINBAN_Flag = 0

        '品番マスタ 商品名設定
        If udtM1.intMAKER <> 0 And _
           Trim(udtM1.strHINBAN) <> "" Then

            ' The item-number master is consulted only when both maker and item number are set.
            ' Otherwise strNAME stays at its default and intHINBAN_Flag stays 0.
            gobjHinban.mintKAISYA = gintIni会社
            gobjHinban.mintMAKER = udtM1.intMAKER
            gobjHinban.mstrHINBAN = "" & udtM1.strHINBAN
            blnFind = gobjHinban.Fnc品番_Check

            If blnFind = True Then
                '品番マスタにデータあり
                udtM1.strNAME = "" & gobjHinban.mstrHINBAN_NM

                'インサートしようとしている品番のレコードが既にあるか確認する
                If fncCheckSameHINBAN(udtM1.strHINBAN) = False Then
                    ' Flag 1 (found in the master) or 2 (not found) is set only on the first row
                    ' of the slip with that item number. Later rows with the same number keep 0,
                    ' because fncCheckSameHINBAN finds the earlier row in mlstM.
                    udtM1.intHINBAN_Flag = 1
                End If

            Else
                '品番マスタに該当データなし
                udtM1.strNAME = fncTrimByteSize("" & udtSYOHN.mstrNM, 30)

                'インサートしようとしている品番のレコードが既にあるか確認する
                If fncCheckSameHINBAN(udtM1.strHINBAN) = False Then
                    udtM1.intHINBAN_Flag = 2
                End If
            End If
        End If


        ' intSIRTAX copies the final tax class after the department and supplier adjustments.
        udtM1.intSIRTAX = udtM1.intTAXKUBN      ' 課税区分(前月以前のデータ用)
        udtM1.intLABELNO = 0                    '取消ラベル番号(前月以前のデータ用)
        udtM1.intNDATE = 0                      '値下年月日(前月以前のデータ用)
        udtM1.lngJan_Old = 0
        udtM1.decZKOSU_Old = 0
        udtM1.decZDKEI_Old = 0
        udtM1.decZUKEI_Old = 0
        ' Tax numbers and rates are taken from the product record at the delivery date, while the
        ' retail conversions above use the processing date.
        udtM1.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM1.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM1.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM1.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)

        'セットを分解する場合
        If udtSYOHN.mintSETKUB = 1 AndAlso udtM1.intERR = 0 AndAlso udtM1.decKOSU <> 0 Then
            ' Only error-free rows with a nonzero quantity are decomposed. Component rows go to
            ' mlstBara, and the parent row itself is still kept in mlstM and added to the totals.
            intB = fncAdd仕入バラ2(udtM1, udtSYOHN)
            ' A negative count from the set master marks the row in error. With gblnErrOK false,
            ' the condition below then drops the row entirely and -1 is returned.
            If intB < 0 Then
                udtM1.intERR = 99999999
                intReturnCD = If(gblnErrOK, -11, -1)

            End If

            ' When the set master has no components, the parent stays an ordinary detail with
            ' intMKUBN 0.
            If intB = 0 Then
                udtM1.intMKUBN = 0     'バラ分解になかった場合、セットの明細を残す
            End If
        End If

        ' A row is kept when decomposition did not fail or errors are tolerated. Its record number
        ' is stored even when the quantity is 0 and no detail is added, so that import record is
        ' still flagged after a successful insert.
        If intB >= 0 Or gblnErrOK Then 'バラ分解にエラーはないか、エラー無視するか

            If udtM1.decKOSU <> 0 Then 'セットを分解した結果数量0なら追加しない

                mlstM.Add(udtM1)
            End If

            'ワークに通し№を格納
            mlstRecNum.Add(glngNowRecNum)

        End If


        'セットを分解した場合、データは格納しないのでT更新もしない
        If udtM1.intERR = 0 And udtM1.decKOSU <> 0 Then
            ' Only error-free rows with a quantity add to the totals. The class passed in is
            ' udtSYOHN.mintSIRTAX as adjusted by the department and supplier rules above.
            subAdd仕入合計Mate2(udtM1, udtSYOHN.mintSIRTAX, intTAXCOMP, intTAXKUBN)
        End If

        Return intReturnCD

    End Function


    '''<summary>
    '''仕入明細テーブル(Mate2)にインサート
    '''</summary>
    Function fncAdd仕入明細Mate2(ByVal strRowData() As String, _
                ByVal objHACYU As clsHACY.ClsHACY, _
                  ByVal intErrField As Integer) As Integer


        ' Follows the same flow as fncAdd仕入明細Mate2商品ﾏｽﾀ, but item values come from the order line
        ' and order key, and the row is linked back to that order line. There is no department
        ' lookup and no set decomposition, so only 0, -2, -4, -12 or -14 is returned.
        Dim blnFind As Boolean
        Dim strWork As String
        Dim intTorihiki As Integer

        Dim udtM As clsHACY.ClsHACY.Data_M

        Dim udtM1 As clsSITZ.ClsSITZ.Data_M
        Dim intReturnCD As Integer
        Dim intB As Integer
        Dim intTAXCOMP As Integer
        Dim intTAXKUBN As Integer
        Dim intTrimSize As Integer
        Dim intMOTOSIRE As Integer
        Dim intFileSIRE As Integer
        Dim dec原単価 As Decimal
        Dim dec売単価 As Decimal

        udtM1 = New clsSITZ.ClsSITZ.Data_M
        intB = 0          'リピートカウンタ
        intTorihiki = 1
        intReturnCD = 0
        intTAXCOMP = 0
        intTAXKUBN = 0
        intTrimSize = 10

        ' Only element 1 of the order's detail array is read; it supplies maker, department,
        ' prices, tax class and the other item attributes.
        udtM = objHACYU.mudtM(1)

        intMOTOSIRE = 0
        intReturnCD = 0

        dec原単価 = 0
        dec売単価 = 0      '13.04.08
        If IsNumeric(strRowData(11)) = True Then
            dec原単価 = CDec(strRowData(11))      '原単価
        End If
        If IsNumeric(strRowData(12)) = True Then
            dec売単価 = CDec(strRowData(12))      '売単価 13.04.08
        End If


        If strRowData(0) = "23" Then
            intTorihiki = 11     '商品券の場合、１１
        End If

        '帳合先取得 データより 2012.06.05
        If Not (String.IsNullOrWhiteSpace(strRowData(10))) Then
            intFileSIRE = CInt(strRowData(10))  '帳合先コード 2012.07.06
        End If

        If Not (String.IsNullOrWhiteSpace(strRowData(9))) Then
            intMOTOSIRE = CInt(strRowData(9))   '原仕入先コード
        End If

        '元帳合とファイルデータの帳合は違うか
        If intMOTOSIRE <> intFileSIRE Then
            If intFileSIRE = 0 Then             'データの帳合が0はいけない。
                'ファイルデータの帳合がエラーになった場合、
                'ユーザー選択に合わせる
                If gblnErrOK Then
                    intReturnCD = -14           '繰上無しの場合入力フォームに戻る
                Else                            '繰上ありの場合この行で処理打ち切り
                    Return (-4)                 '仕入先マスタエラー
                End If
            Else
                'データの帳合が０ではない。
                'レコードにある帳合で再度仕入先を取得する。
                gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
                gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
                gobjSIIRE.mudtSIIRE(0).mintCD = intFileSIRE
                blnFind = gobjSIIRE.fnc仕入先_get()
                '仕入先がいるか
                If blnFind = False Then

                    If gblnErrOK Then
                        intReturnCD = -14           '繰上無しの場合入力フォームに戻る
                    Else
                        Return (-4)                 '仕入先マスタエラー
                    End If
                End If
            End If
        End If

        'odbc追加
        If gintDataKeta < 60 Then
            ' When gintDataKeta is below 60, the order's supplier replaces column 9.
            intMOTOSIRE = objHACYU.mudtKey.intSIIRE
        End If

        'SITZ_M 用のデータをセットする
        '  まず、仕入先マスタを読み込んでから始める
        gobjSIIRE.mudtSIIRE = New clsSIIRE.mclsSIIRE.Data(0) {}
        gobjSIIRE.mudtSIIRE(0).mintKAISYA = gintIni会社
        gobjSIIRE.mudtSIIRE(0).mintCD = intMOTOSIRE

        blnFind = gobjSIIRE.fnc仕入先_get()

        If blnFind = False Then
            If gblnErrOK Then
                intReturnCD = -12           '繰上無しの場合入力フォームに戻る
            Else
                Return (-2)                 '仕入先マスタエラー
            End If
        Else
            intTAXCOMP = gobjSIIRE.mudtSIIRE(0).mintTAXCOMP
            intTAXKUBN = gobjSIIRE.mudtSIIRE(0).mintTAXKUBN
            gintRound仕入_原価 = gobjSIIRE.mudtSIIRE(0).mintDKEI_COMP
            gintRound仕入_売価 = gobjSIIRE.mudtSIIRE(0).mintUKEI_COMP
        End If


        '商品マスタ変数宣言
        Dim udtSYOHN As New clsSYOHN.mclsSYOHN.Data

        ' A product record with no master read is used only to carry the order line's tax numbers
        ' into fncGet税込額, fncGet税抜額 and GetTaxRate.
        udtSYOHN.EffectiveTaxNo1 = udtM.intTAXNO      '税No1
        udtSYOHN.EffectiveTaxNoD = udtM.intTAXNO_D    '税NoD

        With mudtKey
            .intS_DATE = gintPC処理日
            .intTENPO = CInt(strRowData(1))
            .intKUBN = intTorihiki
            .intSIIRE = intMOTOSIRE
            .intDDATE = CInt("20" & strRowData(6))
            .intDENP = CInt(strRowData(3))
            .intCYOUAI = intFileSIRE
        End With

        gobjSITZ.mlngTANTO = CLng(strRowData(8))

        '仕入明細用のデータセット
        udtM1.intLine = mlstM.Count + 1                 'ＳＥＱ（今の所それらしいのは・・・）
        udtM1.intMKUBN = 0                              '明細区分
        udtM1.intGYO = 0                                '行
        udtM1.intBGYO = 0                               '内マスタの行（締上区分に関連）
        udtM1.lngTANTO = gobjSITZ.mlngTANTO             '担当者               
        udtM1.intMAKER = udtM.intMAKER                  'ﾒｰｶｰ
        udtM1.intBUMON = udtM.intBUMON                  '部門
        ' The JAN comes from column 4 of the file, not from the order line. CLng raises an error
        ' on non-numeric text.
        udtM1.lngJAN = CLng(strRowData(4))              'ＪＡＮ
        udtM1.intTOKUBAI = udtM.intTOKUBAI              '特売フラグ
        udtM1.intHAHOU = udtM.intHAHOU                  ' 運賃配布区分
        udtM1.intITAK = udtM.intITAK                    '委託区分
        udtM1.intTAXKUBN = udtM.intTAXKUBN              '課税区分
        udtM1.decKOSU = CDec(strRowData(5))             ' 宅　　数量 
        udtM1.decDKIN = udtM.decDKIN                    '売価金額（処理日付け tokuM）
        udtM1.decDKINS = udtM.decDKINS                  '  同上（税込金額）
        udtM1.decUKIN = udtM.decUKIN                    '原単価金額（処理日付け tokuM）
        udtM1.decUKINS = udtM.decUKINS                  '  同上（税込金額）


        '-------------------------------------------------------------'09/06/17 類似打ち出し変更
        If udtM1.intTAXKUBN = 0 Then
            If dec原単価 > 0 Then
                udtM1.decDKIN = dec原単価
                udtM1.decDKINS = fncGet税込額(udtM1.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKIN = dec売単価
                udtM1.decUKINS = fncGet税込額(udtM1.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
            End If
        ElseIf udtM1.intTAXKUBN = 1 Then

            If dec原単価 > 0 Then
                udtM1.decDKIN = dec原単価
                udtM1.decDKINS = fncGet税込額(udtM1.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, mudtKey.intDDATE)
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKINS = dec売単価
                udtM1.decUKIN = fncGet税抜額(udtM1.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, mudtKey.intS_DATE)
            End If
        ElseIf udtM1.intTAXKUBN = 2 Then
            If dec原単価 > 0 Then
                udtM1.decDKINS = dec原単価
                udtM1.decDKIN = dec原単価
            End If

            If dec売単価 > 0 Then '13.04.08
                udtM1.decUKINS = dec売単価
                udtM1.decUKIN = dec売単価
            End If
        End If
        '-------------------------------------------------------------

        udtM1.decDKEI = fncRound(udtM1.decDKIN * udtM1.decKOSU, 0, gintRound仕入_原価)     '原単価合計
        udtM1.decDKEIS = fncRound(udtM1.decDKINS * udtM1.decKOSU, 0, gintRound仕入_原価)   '  同上（税込金額）
        udtM1.decUKEI = fncRound(udtM1.decUKIN * udtM1.decKOSU, 0, gintRound仕入_売価)     '売価合計
        udtM1.decUKEIS = fncRound(udtM1.decUKINS * udtM1.decKOSU, 0, gintRound仕入_売価)   '  同上（税込金額）
        udtM1.intZKOSIN = 0

        '--no9 
        If udtM1.intTAXKUBN = 1 Then
            udtM1.decDKINN = udtM1.decDKINS
            udtM1.decUKINN = udtM1.decUKINS
            udtM1.decDKEIN = udtM1.decDKEIS
            udtM1.decUKEIN = udtM1.decUKEIS
        Else
            '--no9 
            udtM1.decDKINN = udtM1.decDKIN
            udtM1.decUKINN = udtM1.decUKIN
            udtM1.decDKEIN = udtM1.decDKEI
            udtM1.decUKEIN = udtM1.decUKEI
        End If

        udtM1.intchkDelete = 0
        If (intErrField = 0) And (intReturnCD = 0) Then
            udtM1.intERR = 0
        Else
            udtM1.intERR = 99999999
        End If

        ' These fields link the row to the order: the order key fields plus the order line number,
        ' then this receipt's processing date, quantity and slip number. CInt rounds a fractional
        ' quantity to the nearest integer, with halves going to the even value.
        udtM1.intHSDate = objHACYU.mudtKey.intS_DATE                        '発注処理日 
        udtM1.intHTenpo = objHACYU.mudtKey.intTENPO                         '発注店舗
        udtM1.intHSiire = objHACYU.mudtKey.intSIIRE                         '発注仕入先 
        udtM1.intHDenp = objHACYU.mudtKey.intDENP                           '発注伝票№
        udtM1.intHGyo = udtM.intGYO                                         '発注行 HAC_M.GYO
        udtM1.intHSIDate = mudtKey.intS_DATE                                '仕入処理日
        udtM1.intHSIKosu = CInt(udtM1.decKOSU)                              '仕入数量
        udtM1.intHSIDenp = mudtKey.intDENP                                  '仕入伝票番号

        udtM1.strHINBAN = "" & udtM.strHINBAN                               '品番
        udtM1.intCOLONO = udtM.intCOLONO                                    '色コード
        udtM1.intSIZENO = udtM.intSIZENO                                    'サイズコード
        udtM1.intKISETU = udtM.intKISETU                                    '季節     
        udtM1.decKKEIN = udtM1.decDKEIN
        udtM1.decPKEIN = 0
        udtM1.decKKEI = udtM1.decDKEI                                       '売価合計(課税)
        udtM1.decKKEIS = udtM1.decDKEIS                                     '  同上（税込金額）

        '会計発注用 HAC_M.SIKOSU 
        If udtM.decKOSU <= udtM1.intHSIKosu + CInt(udtM.decSIKOSU) Then
            udtM1.intHSIENDDate = udtM1.intHSIDate
        Else
            udtM1.intHSIENDDate = 0
        End If

        udtM1.intNDATE1 = udtM.intNDATE1              '変更日 HAC_M.NDATE1
        udtM1.intKIKAKCD1 = udtM.intKIKAKCD1          '企画コード１
        udtM1.intKIKAKCD2 = udtM.intKIKAKCD2          '   同上２
        udtM1.intKIKAKCD3 = udtM.intKIKAKCD3          '   同上３
        udtM1.intKIKAKCD4 = udtM.intKIKAKCD4          '   同上４
        udtM1.intKIKAKCD5 = udtM.intKIKAKCD5          '   同上５
        udtM1.intKIKAKCD6 = udtM.intKIKAKCD6          '   同上６

        udtM1.intHINKUBN1 = udtM.intHINKUBN1          '品区分１
        udtM1.intHINKUBN2 = udtM.intHINKUBN2          '品区分２
        udtM1.intGENKA = udtM.intGENKA                '原価フラグ
        udtM1.intPRES = udtM.intPRES                  '現送フラグ
        udtM1.intMGyo = udtM.intMGYO     ' HAC_M.MGYO

        If gblnColorNameType = True Then
            '色名称（発注データ名称）
            udtM1.strCOLONAME = "" & udtM.strCOLONAME
        Else
            strWork = fncGetNM_MyTable(gdtbCOLOR, udtM1.intCOLONO)
            udtM1.strCOLONAME = fncTrimByteSize(strWork, intTrimSize)
        End If

        If gblnSizeNameType = True Then
            'サイズ名称（発注データ名称）
            udtM1.strSIZENAME = "" & udtM.strSIZENAME
        Else
            strWork = fncGetNM_MyTable(gdtbSIZE, udtM1.intSIZENO)
            udtM1.strSIZENAME = fncTrimByteSize(strWork, intTrimSize)
        End If

        udtM1.strHINKUBNNM = fncGet品番区分名称(udtM1.intHINKUBN1, udtM1.intHINKUBN2)
        udtM1.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM1.intKISETU)
        ' The department name is filled here through fncGetBumonNMForTag, from the department and
        ' the first planning code; the other two paths leave it empty.
        udtM1.strBUMONNM = fncGetBumonNMForTag(udtM1.intBUMON, udtM1.intKIKAKCD1)

        udtM1.decTAGKOSU = 0
        udtM1.intTAG_Flag = 0
        udtM1.intHINBAN_Flag = 0

        gobjHinban.mintKAISYA = gintIni会社
        gobjHinban.mintMAKER = udtM1.intMAKER
        gobjHinban.mstrHINBAN = "" & udtM1.strHINBAN
        ' The name starts empty. It is filled from the item-number master when found, otherwise
        ' possibly from the product master below.
        udtM1.strNAME = ""
        '品番マスタ 商品名設定
        If udtM1.intMAKER <> 0 And _
           Trim(gobjHinban.mstrHINBAN) <> "" Then

            blnFind = gobjHinban.Fnc品番_Check
            If blnFind = True Then
                '品番マスタにデータあり
                udtM1.strNAME = "" & gobjHinban.mstrHINBAN_NM

                'インサートしようとしている品番のレコードが既にあるか確認する
                If fncCheckSameHINBAN(udtM1.strHINBAN) = False Then
                    udtM1.intHINBAN_Flag = 1
                End If

            Else
                '品番マスタに該当データなし
                'サービスに入っているのにマスタにないのはエラー

                'インサートしようとしている品番のレコードが既にあるか確認する
                If fncCheckSameHINBAN(udtM1.strHINBAN) = False Then
                    ' When the item number is not in its master, no name is set here. Flag 2 on
                    ' the first row with this number lets the product-master step below supply the
                    ' name.
                    udtM1.intHINBAN_Flag = 2
                End If
            End If
        End If

        '商品マスタ用値設定
        gobjSYOHN.mintKaisya = gintIni会社
        ' The product master is checked by company, store and JAN. Its name replaces strNAME only
        ' when intHINBAN_Flag is 2, so a name taken from the item-number master stays. A JAN
        ' missing from the product master sets intJAN_Flag to 2.
        gobjSYOHN.mintTenpo = mudtKey.intTENPO
        gobjSYOHN.mlngCd = udtM1.lngJAN

        blnFind = gobjSYOHN.fncSyohn_Check

        If blnFind = True Then
            '商品マスタにデータあり

            '新システムでは商品名、商品名２に統合したため上書きとする 2011.06.10
            If udtM1.intHINBAN_Flag = 2 Then
                '品番マスタ(メーカー,品番)の商品名がある場合はそちらを優先したためここで上書きしない
                '2012.01.24
                udtM1.strNAME = "" & gobjSYOHN.mstrSyohn_Name
            End If
        Else
            '商品マスタにデータなし
            udtM1.intJAN_Flag = 2
        End If

        ' intSIRTAX copies the order line's tax class unchanged, since this path does no supplier
        ' or department adjustment of the class.
        udtM1.intSIRTAX = udtM1.intTAXKUBN      ' 課税区分
        udtM1.intLABELNO = 0                    '取消ラベル番号
        udtM1.intNDATE = udtM.intNDATE          '値下年月日
        udtM1.lngJan_Old = 0
        udtM1.decZKOSU_Old = 0
        udtM1.decZDKEI_Old = 0
        udtM1.decZUKEI_Old = 0
        udtM1.intTAXNO = udtSYOHN.EffectiveTaxNo1
        udtM1.decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, mudtKey.intDDATE)
        udtM1.intTAXNO_D = udtSYOHN.EffectiveTaxNoD
        udtM1.decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, mudtKey.intDDATE)


        ' The record number is stored for every accepted row, including one with zero quantity
        ' that adds no detail.
        If intB >= 0 Or gblnErrOK Then 'バラ分解にエラーはないか、エラー無視するか
            If udtM1.decKOSU <> 0 Then 'セットを分解した結果数量0なら追加しない
                mlstM.Add(udtM1)
            End If
            'ワークに通し№を格納
            mlstRecNum.Add(glngNowRecNum)
        End If

        '合計部分の集計
        If udtM1.intERR = 0 And udtM1.decKOSU <> 0 Then
            ' The totals use the order line's tax class, while the tax computation mode and tax
            ' class come from the supplier read above.
            subAdd仕入合計Mate2(udtM1, udtM.intTAXKUBN, intTAXCOMP, intTAXKUBN)
        End If

        Return intReturnCD

    End Function


    '''<summary>
    '''仕入バラテーブル(Mate2)にインサート
    '''</summary>
    Private Function fncAdd仕入バラ2(ByVal udtM As clsSITZ.ClsSITZ.Data_M, _
                                    ByVal udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer
        ' Expands a set product into component rows in mlstBara. It returns the set-master count
        ' unchanged: 0 when there is no set definition, a negative value from fncGetAll, otherwise
        ' the number of components. blnErrOK is set True and never changed, so a component missing
        ' from the product master still produces a row built from the cleared product record.
        Dim blnErrOK As Boolean = True
        Dim blnFind As Boolean
        Dim intCnt_Set As Integer
        Dim intRecCount As Integer
        Dim udtM1 As clsSITZ.ClsSITZ.Data_M

        Dim strWork As String
        Dim intTrimSize As Integer

        udtM1 = New clsSITZ.ClsSITZ.Data_M

        intCnt_Set = 0
        intRecCount = 0
        strWork = "" '部門セットの名称設定用
        intTrimSize = 10

        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            ' With gintSyohnTenpoLock = 1, set definitions are read with store 0 instead of the
            ' product's store.
            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If

        End With

        'SETMF取得
        intRecCount = gobjSETMF.fncGetAll

        ' A count of 0 or less returns before any row is built, and the caller decides what 0 or a
        ' negative count means.
        If intRecCount <= 0 Then    'セットなし
            Return (intRecCount)
        End If


        '登録データ作成
        For intCnt_Set = 1 To intRecCount


            '商品マスタ 
            gobjSYOHN.sub商品_Clear_All()   '初期化
            ' mudtSETMF is read from index 1 up to the count. The product buffer is cleared before
            ' each lookup so a failed search cannot leave the previous component's values behind.
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintIni会社
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intCnt_Set).mlngJAN
            End With

            blnFind = gobjSYOHN.fnc商品_get()
            '
            If blnFind = True Or blnErrOK = True Then
                '商品がいなくてもテーブルは作る
                '商品マスタからのデータ設定
                udtM1.intLine = udtM.intLine
                ' Component rows share the parent's intLine; intMKUBN takes the component's own
                ' set flag from the product master.
                udtM1.intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB         '明細区分

                udtM1.intBGYO = gobjSETMF.mudtSETMF(intCnt_Set).mintGYO    '内マスタの行（締上区分に関連）
                udtM1.lngTANTO = udtM.lngTANTO                             '担当者               
                udtM1.intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER          'ﾒｰｶｰ
                udtM1.intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON          '部門
                udtM1.lngJAN = gobjSETMF.mudtSETMF(intCnt_Set).mlngJAN     'ＪＡＮ
                udtM1.intTOKUBAI = 0
                udtM1.intHAHOU = udtM.intHAHOU                             ' 運賃配布区分(前月以前のデータ用)
                udtM1.intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK            '委託区分(前月以前のデータ用)
                udtM1.intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX       '課税区分
                ' Component quantity = quantity per set × parent quantity; for example, 2 per set
                ' and 3 sets give 6. Unit prices come from the set-master row, not the product
                ' master, and are rounded with the supplier modes the caller loaded.
                udtM1.decKOSU = gobjSETMF.mudtSETMF(intCnt_Set).mdecKOSU * udtM.decKOSU ' 宅　　数量値
                udtM1.decDKIN = gobjSETMF.mudtSETMF(intCnt_Set).mdecDKIN   '売価金額（処理日付け tokuM）
                udtM1.decDKINS = gobjSETMF.mudtSETMF(intCnt_Set).mdecDKINS '  同上（税込金額）
                udtM1.decUKIN = gobjSETMF.mudtSETMF(intCnt_Set).mdecUKIN   '原単価金額（処理日付け tokuM）
                udtM1.decUKINS = gobjSETMF.mudtSETMF(intCnt_Set).mdecUKINS '  同上（税込金額）
                udtM1.decDKEI = fncRound(udtM1.decDKIN * udtM1.decKOSU, 0, gintRound仕入_原価)     '原単価合計
                udtM1.decDKEIS = fncRound(udtM1.decDKINS * udtM1.decKOSU, 0, gintRound仕入_原価)   '  同上（税込金額）
                udtM1.decUKEI = fncRound(udtM1.decUKIN * udtM1.decKOSU, 0, gintRound仕入_売価)     '売価合計
                udtM1.decUKEIS = fncRound(udtM1.decUKINS * udtM1.decKOSU, 0, gintRound仕入_売価)   '  同上（税込金額）
                udtM1.intZKOSIN = 0

                '--no9 
                '--課税区分が1の時　原価、売価額に金額を入れる No9
                If udtSYOHN.mintSIRTAX = 1 Then
                    udtM1.decDKINN = udtM1.decDKINS
                    udtM1.decUKINN = udtM1.decUKINS
                    udtM1.decDKEIN = udtM1.decDKEIS
                    udtM1.decUKEIN = udtM1.decUKEIS
                Else
                    '--no9 
                    udtM1.decDKINN = udtM1.decDKIN
                    udtM1.decUKINN = udtM1.decUKIN
                    udtM1.decDKEIN = udtM1.decDKEI
                    udtM1.decUKEIN = udtM1.decUKEI
                End If

                udtM1.intchkDelete = 0
                ' Class 9 is replaced by the department's class when the department is found. When
                ' it is not found, the component keeps 9.
                If udtM1.intTAXKUBN = 9 Then
                    '部門マスタより処理区分取得
                    gobjBUMON.mudtBUMON = New clsBUMON.mclsBUMON.Data(0) {}
                    gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
                    gobjBUMON.mudtBUMON(0).mintCD = udtM1.intBUMON

                    blnFind = gobjBUMON.fnc部門_get()
                    If blnFind = True Then
                        udtM1.intTAXKUBN = gobjBUMON.mudtBUMON(0).mintSIRTAX
                    End If
                End If

                udtM1.strHINBAN = "" & gobjSYOHN.mudtSYOHN(0).mstrHINBAN                '品番
                udtM1.intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO                     '色コード
                udtM1.intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO                     'サイズコード
                udtM1.intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU                     '季節     
                udtM1.decKKEIN = udtM1.decDKEIN
                udtM1.decPKEIN = 0
                udtM1.decKKEI = udtM1.decDKEI                                           '売価合計(課税)
                udtM1.decKKEIS = udtM1.decDKEIS                                         '  同上（税込金額）

                udtM1.intNDATE1 = 0                                                     '変更日（２００４．０４追加）
                udtM1.intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1         '企画コード１
                udtM1.intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2         '   同上２
                udtM1.intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3         '   同上３
                udtM1.intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4         '   同上４
                udtM1.intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5         '   同上５
                udtM1.intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6         '   同上６
                udtM1.intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1         '品区分１
                udtM1.intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2         '品区分２
                udtM1.intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA               '原価フラグ
                udtM1.intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES                  '現送フラグ
                udtM1.intMGyo = 0

                If gblnColorNameType = True Then
                    '色名称（商品マスタ登録名称）
                    udtM1.strCOLONAME = "" & gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                Else
                    strWork = fncGetNM_MyTable(gdtbCOLOR, udtM1.intCOLONO)
                    udtM1.strCOLONAME = fncTrimByteSize(strWork, intTrimSize)
                End If

                If gblnSizeNameType = True Then
                    'サイズ名称（商品マスタ登録名称）
                    udtM1.strSIZENAME = "" & gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                Else
                    strWork = fncGetNM_MyTable(gdtbSIZE, udtM1.intSIZENO)
                    udtM1.strSIZENAME = fncTrimByteSize(strWork, intTrimSize)
                End If

                udtM1.strHINKUBNNM = fncGet品番区分名称(udtM1.intHINKUBN1, udtM1.intHINKUBN2)
                udtM1.strKISETUNM = fncGetNM_MyTable(gdtb季節, udtM1.intKISETU)

                udtM1.strBUMONNM = "" '部門名称 
                udtM1.decTAGKOSU = 0
                udtM1.intTAG_Flag = 0
                udtM1.intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                udtM1.intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N
                udtM1.intHINBAN_Flag = 0

                ' The name comes from the item-number master only; component rows get no duplicate
                ' check and no item-number or JAN flag beyond 0.
                udtM1.strNAME = ""
                '品番マスタ 商品名設定
                If udtM1.intMAKER <> 0 And _
                   Trim(udtM1.strHINBAN) <> "" Then

                    gobjHinban.mintKAISYA = gintIni会社
                    gobjHinban.mintMAKER = udtM1.intMAKER
                    gobjHinban.mstrHINBAN = "" & udtM1.strHINBAN

                    blnFind = gobjHinban.Fnc品番_Check()

                    If blnFind = True Then
                        '品番マスタにデータあり
                        udtM1.strNAME = "" & gobjHinban.mstrHINBAN_NM

                    End If
                End If

                udtM1.intJAN_Flag = 0

                udtM1.intSIRTAX = udtM1.intTAXKUBN                                      ' 課税区分(前月以前のデータ用)
                udtM1.intLABELNO = 0                                                    '取消ラベル番号(前月以前のデータ用)
                udtM1.intNDATE = 0                                                      '値下年月日(前月以前のデータ用)
                udtM1.lngJan_Old = 0
                udtM1.decZKOSU_Old = 0
                udtM1.decZDKEI_Old = 0
                udtM1.decZUKEI_Old = 0
                udtM1.intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                ' Rates use the slip's delivery date in mudtKey, which the calling add method set
                ' from the current row before decomposing.
                udtM1.decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)
                udtM1.intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                udtM1.decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), mudtKey.intDDATE)

                ' Components are not added to the slip totals; those amounts come only from the
                ' parent row in mlstM.
                mlstBara.Add(udtM1)
            End If

        Next

        Return (intRecCount)

    End Function

    ''' <summary>
    ''' SITZ_M,SITZ_MBを作成する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnc仕入Mate2_1伝票_Insert() As Boolean
        ' Writes the slip collected by the add methods. Whatever the outcome, the lists and rate
        ' buckets are cleared at the end, so a failed slip's rows are not carried into the next
        ' call.
        Dim blnFind As Boolean = False
        Dim intRetryCount As Integer

        ' The arrays are sized Count+1 and filled from index 1, leaving element 0 at its default.
        ' For example, 3 details give mudtM(0..3) and mintM_udt_Max 3.
        ReDim gobjSITZ.mudtM(mlstM.Count)                           '明細(SITZ_M)
        ReDim gobjSITZ.mudtMB(mlstBara.Count)                       'バラデータ



        mlstM.CopyTo(gobjSITZ.mudtM, 1)
        mlstBara.CopyTo(gobjSITZ.mudtMB, 1)

        'odbc追加
        If gintDataKeta < 60 Then
            ' When gintDataKeta is below 60, the slip number from the file is replaced by the next
            ' value from the common sequence.
            gobjCommDB.pfcGetSirtzSEQ_999()
            mudtKey.intDENP = gobjCommDB.mintSirtzSEQ_999
        End If

        ' This key comes from the last row added, with the slip number possibly just replaced
        ' above.
        gobjSITZ.mudtKey = mudtKey

        '仕入作成
        With gobjSITZ
            .mintTNMTNO = gintIni端末
            .mintKaisya = gintIni会社
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjSITZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjSITZ.mudtMB.Length - 1

        End With

        ' Makes up to three insert attempts with a five-second pause between them; there is no
        ' pause after the third attempt.
        For intRetryCount = 1 To 3
            blnFind = gobjSITZ.FncSITZ_Insert_Syori        '売上、売上バラ２、売上履歴テーブル処理をまとめてみる
            If blnFind = True Or intRetryCount = 3 Then Exit For
            '-部分障害対応 
            '--速度が低下している場合、処理が終わらないことがある為
            System.Threading.Thread.Sleep(5000)

        Next

        ' On success, the source records are flagged C and the key is kept in glstKey_SITZ. On
        ' failure, the number of detail rows is added to the write-failure counter.
        If blnFind = True Then
            fncReWriteFlg_C(mlstRecNum)                          'Cに更新
            glstKey_SITZ.Add(gobjSITZ.mudtKey)
        Else
            gint書込失敗件数 = gint書込失敗件数 + gobjSITZ.mintM_udt_Max
        End If

        ' intRetryCount in the log is the attempt on which the loop ended.
        subPutLog("仕入Mate2Insert Ret=" & blnFind.ToString & _
                  "  リトライ回数=" & intRetryCount.ToString & _
                  "  明細件数=" & gobjSITZ.mintM_udt_Max.ToString & _
                  "  バラ件数=" & gobjSITZ.mintMB_udt_Max.ToString)
        '配列・リスト等のクリア
        subClearT()
        ' subClear仕入Mate2 resets this module's lists and buckets, and subClearT is called
        ' alongside it before returning.
        subClear仕入Mate2()

        Return blnFind

    End Function
    ''' <summary>
    ''' Adds one detail row to the running slip totals in gobjSITZ.mudtT. Quantity and amounts
    ''' accumulate, and the tax class decides which taxable base grows. Class 0 rows also go into
    ''' mudtRatePrice so tax can be worked out per rate. The tax amount and the reset fields are
    ''' rewritten on every call, so after the last row they reflect the whole slip.
    ''' </summary>
    Private Sub subAdd仕入合計Mate2(ByVal udtM As clsSITZ.ClsSITZ.Data_M, _
                             ByVal intSIRTAX As Integer, _
                             ByVal intTAXCOMP As Integer, _
                             ByVal intTAXKUBN As Integer)

        Dim decWork As Decimal = 0

        With gobjSITZ
            ' The staff code is overwritten by each row, so the last row's value stays on the
            ' totals.
            .mudtT.lngTANTO = udtM.lngTANTO                                       '担当者               
            .mudtT.decTKOSU = .mudtT.decTKOSU + udtM.decKOSU                      '宅数
            .mudtT.decTDKEI = .mudtT.decTDKEI + udtM.decDKEI                      'ト原単価計
            .mudtT.decTDKEIS = .mudtT.decTDKEIS + udtM.decDKEIS                   '  同上（税込金額）
            .mudtT.decTDKEIN = .mudtT.decTDKEIN + udtM.decDKEIN                   '  同上（本体金額）
            .mudtT.decTUKEI = .mudtT.decTUKEI + udtM.decUKEI                      'ト売価計
            .mudtT.decTUKEIS = .mudtT.decTUKEIS + udtM.decUKEIS                   '  同上（税込金額）
            .mudtT.decTUKEIN = .mudtT.decTUKEIN + udtM.decUKEIN                   '  同上（本体金額）
            ' Classes other than 0, 1 and 2, such as an unresolved 9 from a component path, still
            ' count in the overall totals but in no taxable base.
            Select Case intSIRTAX
                Case 0 '課税
                    .mudtT.decSZEI_TAISYO_D = .mudtT.decSZEI_TAISYO_D + udtM.decDKEI       '課税対象額(原単価
                    .mudtT.decSZEI_TAISYO_U = .mudtT.decSZEI_TAISYO_U + udtM.decUKEI

                    SetPriceAtTaxRate(udtM, mudtRatePrice)                          '09.04.18 消費税が異なる場合の計算に対応
                Case 1          '非課税
                    .mudtT.decUZEI_TAISYO_D = .mudtT.decUZEI_TAISYO_D + udtM.decDKEI       '非課税（内税）課税対象額(原単価）
                    .mudtT.decUZEI_TAISYO_U = .mudtT.decUZEI_TAISYO_U + udtM.decUKEI       '非課税（内税）課税対象額(売単価）
                Case 2          '非課税
                    .mudtT.decHZEI_TAISYO_D = .mudtT.decHZEI_TAISYO_D + udtM.decDKEI     '非課税（外税）課税対象額(原単価）
                    .mudtT.decHZEI_TAISYO_U = .mudtT.decHZEI_TAISYO_U + udtM.decUKEI     '非課税（外税）課税対象額(売単価）
            End Select

            ' Get合計税込額 works on the whole rate-bucket table with the supplier's tax computation
            ' mode, so its result covers every class 0 row added so far.
            decWork = Get合計税込額(mudtRatePrice, intTAXCOMP)

            ' Discount, shipping, billing and memo fields are set to zero or empty on every call,
            ' so nothing left in mudtT from earlier use survives in them.
            .mudtT.decNEBIKI = 0   '値引額             0にしないとデータ残る
            .mudtT.decSORYO = 0    '送料               0にしないとデータ残る

            ' With supplier tax class 1, the tax amount is that result minus the taxable cost
            ' base; for example, 1080 − 1000 gives 80. Any other class gives 0.
            If intTAXKUBN = 1 Then
                .mudtT.decTAXKIN = decWork - .mudtT.decSZEI_TAISYO_D     '消費税課税額      0にしないとデータ残る
            Else
                .mudtT.decTAXKIN = 0                                  '消費税課税額      0にしないとデータ残る
            End If

            .mudtT.intITAK = udtM.intITAK      '委託区分          
            .mudtT.decSKEI = 0                 '請求計            0にしないとデータ残る
            .mudtT.lngTEGATA = 0               '手形金額          0にしないとデータ残る
            .mudtT.intTEDATE = 0               '手形期日          0にしないとデータ残る
            .mudtT.decTESURYO = 0              '手数料            0にしないとデータ残る
            .mudtT.lngZAN = 0                  '差額              0にしないとデータ残る
            .mudtT.strMEMO = ""                'メモ              0にしないとデータ残る
            ' The K totals and the K tax fields copy the cost-side totals as they stand after this
            ' row.
            .mudtT.decTKKEI = .mudtT.decTDKEI
            .mudtT.decTKKEIS = .mudtT.decTDKEIS
            .mudtT.decTKKEIN = .mudtT.decTDKEIN
            .mudtT.decSZEI_TAISYO_K = .mudtT.decSZEI_TAISYO_D
            .mudtT.decTPKEIN = 0
            .mudtT.decTAXKKIN = .mudtT.decTAXKIN

        End With

    End Sub
    'インサートしようとしている品番のレコードが既にあるか確認する
    Private Function fncCheckSameHINBAN(ByVal strHINBAN As String) As Boolean

        ' Scans only the details kept so far in mlstM; component rows in mlstBara are not checked.
        ' The first match returns True.
        Dim i As Integer

        For i = 0 To mlstM.Count - 1
            If strHINBAN = mlstM(i).strHINBAN Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Resets the per-slip state: the three lists and every rate bucket. mudtKey is not reset,
    ''' because the next row's add call rewrites it.
    ''' </summary>
    Sub subClear仕入Mate2()
        Dim i As Integer

        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If

        If mlstBara IsNot Nothing Then
            mlstBara.Clear()
        End If

        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If

        ' All five buckets (indices 0 to 4) are zeroed so amounts from the previous slip do not
        ' enter the next slip's tax total.
        For i = 0 To mudtRatePrice.Length - 1
            mudtRatePrice(i).decTaxRate = 0
            mudtRatePrice(i).decPrice = 0
        Next
    End Sub

End Module
