''' <summary>
''' Collects disposal slip lines from imported rows and writes them as one movement slip. fncAdd廃棄明細
''' is called once per input row. It builds a detail line from the row and the product master
''' record, and expands set products into component lines through fncAdd廃棄バラ. The detail lines,
''' component lines and source record numbers are kept in three module-level lists. fnc廃棄_1伝票_Insert
''' then copies these lists into the shared gobjIDOTZ object under the header key from the latest
''' row, inserts them with retries, and clears the lists through subClear廃棄, so rows added
''' afterwards start a new slip.
''' </summary>
Module mod廃棄

    ''' <summary>
    ''' Slip header key, rewritten by every call to fncAdd廃棄明細, so the insert uses the values of the
    ''' last row added.
    ''' </summary>
    Dim mudtKey As clsIDOT.ClsIDOT.Data_Key

    ''' <summary>
    ''' Detail lines waiting for insert; their count plus one gives each new line its number.
    ''' </summary>
    Private mlstM As New Generic.List(Of clsIDOT.ClsIDOT.Data_M)
    ''' <summary>
    ''' Set component lines produced by fncAdd廃棄バラ, kept alongside mlstM and written in the same
    ''' slip.
    ''' </summary>
    Private mlstBara As New Generic.List(Of clsIDOT.ClsIDOT.Data_M)

    ''' <summary>
    ''' Source record numbers of accepted rows, handed on after a successful insert; rows whose
    ''' quantity is zero also land here even though they add no detail line.
    ''' </summary>
    Private mlstRecNum As New Generic.List(Of Long)

    ''' <summary>
    ''' Builds one disposal detail line from a split input row and its product record. Returns 0, or
    ''' the component count for an expanded set, or a negative code from the set lookup; the line
    ''' and record number are kept when the result is non-negative or gblnErrOK is set.
    ''' </summary>
    Public Function fncAdd廃棄明細(strRowData As String(), udtSYOHN As clsSYOHN.mclsSYOHN.Data, int行番号 As Integer, intErrField As Integer) As Integer

        Dim udtM As New clsIDOT.ClsIDOT.Data_M

        Dim intRet As Integer = 0
        Dim intDenpType As Integer = 11
        Dim intFRKUBN As Integer = 1
        Dim intSKUBN As Integer = 1
        Dim intZKOSIN As Integer = 0
        Dim intNDate As Integer = 0

        Dim intErrHaikibara As Integer = 0  '廃棄バラcheck Err

        Dim decHDkin As Decimal = 0     '廃棄単価
        Dim decHUkin As Decimal = 0     '廃棄売価

        ' Fields 11 and 12 hold an optional disposal cost and retail price; a blank or non-numeric
        ' value leaves 0, and the master prices set below are then kept.
        If IsNumeric(strRowData(11)) Then
            decHDkin = CDec(strRowData(11))
        End If
        If IsNumeric(strRowData(12)) Then
            decHUkin = CDec(strRowData(12))
        End If

        With mudtKey
            .intKAISYA = gintIni会社
            .intS_DATE = gintPC処理日
            ' Field 1 fills both the shop and the other-shop column of the key.
            .intTENPO = CInt(strRowData(1))
            .intATEN = CInt(strRowData(1))
            .intKUBN = intDenpType
            ' Field 6 is prefixed with "20" before conversion, so a six-digit value becomes an
            ' eight-digit number.
            .intDDATE = CInt("20" & strRowData(6))
            .intDENP = 0                    '★フォーマットから排除・・・ゼロをセット
            ' Field 8 is the person in charge, stored on the shared slip object as well as on each
            ' line.
            gobjIDOTZ.mlngTANTO = CLng(strRowData(8))
        End With
        '****************************************************************************************************
        With udtM
            ' Line numbers are 1-based and follow the order in which rows are accepted.
            .intLine = mlstM.Count + 1
            .intMKUBN = udtSYOHN.mintSETKUB
            .intGYO = int行番号
            .intBGYO = 0
            .lngTANTO = CLng(strRowData(8))
            .intSIIRE = udtSYOHN.mintSIIRE   'マスタ
            .intMAKER = udtSYOHN.mintMAKER  'マスタ
            .intBUMON = udtSYOHN.mintBUMON  'マスタ
            .intABUMON = udtSYOHN.mintBUMON  '部門設定
            .lngJAN = udtSYOHN.mlngCD       'マスタ
            .intITAK = udtSYOHN.mintITAK    'マスタ
            .intTAXKUBN = udtSYOHN.mintSIRTAX 'マスタ
            .decKOSU = CDec(strRowData(5))
            .decDKIN = udtSYOHN.mdecDKIN    'マスタ
            .decDKINS = udtSYOHN.mdecDKINS  'マスタ 
            .decUKIN = udtSYOHN.mdecUKIN    'マスタ
            .decUKINS = udtSYOHN.mdecUKINS    'マスタ

            ' A given cost price replaces the master's: for tax category 2 the exclusive and
            ' inclusive prices both take it unchanged; otherwise it is treated as tax-exclusive
            ' and the inclusive price is computed from it.
            If 0 < decHDkin Then
                If .intTAXKUBN = 2 Then
                    .decDKIN = decHDkin
                    .decDKINS = decHDkin
                Else
                    .decDKIN = decHDkin
                    .decDKINS = modMyTool.fncGet税込額(.decDKIN, gint端数処理, udtSYOHN, TaxNo.D, gintPC処理日)
                End If
            End If
            ' A given retail price is treated as tax-inclusive and the exclusive price is derived,
            ' unless gintHT売価税種別 is 1, in which case it is treated as exclusive and the inclusive
            ' price is derived; category 2 again uses it for both.
            If 0 < decHUkin Then
                'ログ★外部取込と動作変えてある
                If .intTAXKUBN = 2 Then
                    .decUKIN = decHUkin
                    .decUKINS = decHUkin
                Else
                    .decUKINS = decHUkin
                    .decUKIN = modMyTool.fncGet税抜額(.decUKINS, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                    If gintHT売価税種別 = 1 Then
                        .decUKIN = decHUkin
                        .decUKINS = modMyTool.fncGet税込額(.decUKIN, gint端数処理, udtSYOHN, TaxNo.No1, gintPC処理日)
                    End If
                End If
            End If

            ' Totals are unit price times quantity rounded to zero decimals in the configured
            ' mode; for example 120.5 × 3 = 361.5, which becomes 361 or 362 depending on that
            ' mode.
            .decDKEI = modMyTool.fncRound(.decDKIN * .decKOSU, 0, gintRound移動_原価)
            .decDKEIS = modMyTool.fncRound(.decDKINS * .decKOSU, 0, gintRound移動_原価)
            .decUKEI = modMyTool.fncRound(.decUKIN * .decKOSU, 0, gintRound移動_売価)
            .decUKEIS = modMyTool.fncRound(.decUKINS * .decKOSU, 0, gintRound移動_売価)


            .intFRKUBN = intFRKUBN
            .intSKUBN = intSKUBN
            .strMEMO = ""
            .intZKOSIN = intZKOSIN

            .intNDATE = intNDate

            .strHINBAN = udtSYOHN.mstrHINBAN
            .intCOLONO = udtSYOHN.mintCOLONO
            .intSIZENO = udtSYOHN.mintSIZENO
            .intKISETU = udtSYOHN.mintKISETU

            .intKIKAKCD1 = udtSYOHN.mintKIKAKCD1
            .intKIKAKCD2 = udtSYOHN.mintKIKAKCD2
            .intKIKAKCD3 = udtSYOHN.mintKIKAKCD3
            .intKIKAKCD4 = udtSYOHN.mintKIKAKCD4
            .intKIKAKCD5 = udtSYOHN.mintKIKAKCD5
            .intKIKAKCD6 = udtSYOHN.mintKIKAKCD6

            .intHINKUBN1 = udtSYOHN.mintHINKUBN1
            .intHINKUBN2 = udtSYOHN.mintHINKUBN2

            .intGENKA = udtSYOHN.mintGENKA
            .intPRES = udtSYOHN.mintPRES

            .strNAME = udtSYOHN.mstrNM

            ' Colour and size names come either from the product record or from a lookup table
            ' trimmed to 10 bytes, depending on the two name-type flags.
            If gblnColorNameType Then
                .strCOLONAME = udtSYOHN.mstrCOLOR
            Else
                .strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, udtSYOHN.mintCOLONO)
                .strCOLONAME = fncTrimByteSize(.strCOLONAME, 10)
            End If

            If gblnSizeNameType Then
                .strSIZENAME = udtSYOHN.mstrSSIZE
            Else
                .strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
                .strSIZENAME = fncTrimByteSize(.strSIZENAME, 10)
            End If

            '.strMAKERNM・・・ディスパッチにて取得
            '.strHINKUBNNM・・・ディスパッチにて取得


            .intSIRTAX = udtSYOHN.mintSIRTAX
            .intHINBAN_N = udtSYOHN.mintHINBAN_N
            .intCOLOR_N = udtSYOHN.mintCOLOR_N
            .intJAN_Out_Flag = 0
            .intJAN_In_Flag = 0

            ' Any field error marks the line with 99999999, which also prevents set expansion
            ' below.
            If intErrField = 0 And intErrHaikibara = 0 Then
                .intERR = 0
            Else
                .intERR = 99999999
            End If

            .intTAXNO = udtSYOHN.EffectiveTaxNo1
            .decTAXRATE = GetTaxRate(TaxNo.No1, udtSYOHN, gintPC処理日)

            '**** 上代消費税 ********
            .intTAXNO_D = udtSYOHN.EffectiveTaxNoD
            .decTAXRATE_D = GetTaxRate(TaxNo.D, udtSYOHN, gintPC処理日)
            '**** 上代消費税 ********
        End With

        ' Only error-free set products with a non-zero quantity are expanded; when the set master
        ' yields 0 components, intMKUBN is set to 0 so the line is kept as a plain item.
        If (udtSYOHN.mintSETKUB = 1) _
            AndAlso (udtM.intERR = 0) _
            AndAlso (udtM.decKOSU <> 0) Then
            intRet = fncAdd廃棄バラ(udtM, udtSYOHN)
            If intRet = 0 Then
                udtM.intMKUBN = 0
            End If
        End If

        ' A negative result from the set lookup drops the row unless gblnErrOK lets errors
        ' through.
        If 0 <= intRet Or gblnErrOK Then
            ' Zero-quantity lines are not stored, yet their record number is still recorded.
            If udtM.decKOSU <> 0 Then
                mlstM.Add(udtM)
            End If
            mlstRecNum.Add(glngNowRecNum)
        End If

        Return intRet

    End Function


    ''' <summary>
    ''' Expands a set product into component lines appended to mlstBara. Returns the set master's
    ''' component count, or its non-positive code unchanged when nothing is found.
    ''' </summary>
    Private Function fncAdd廃棄バラ(udtM As clsIDOT.ClsIDOT.Data_M, udtSYOHN As clsSYOHN.mclsSYOHN.Data) As Integer

        Dim blnOK As Boolean = True
        Dim blnRet As Boolean
        Dim intCount As Integer
        Dim intCode As Integer
        Dim udtMB As New clsIDOT.ClsIDOT.Data_M

        intCount = 0
        With gobjSETMF
            .mintKaisya = udtSYOHN.mintKAISYA
            .mintTenpo = udtSYOHN.mintTENPO
            .mlngCd = udtSYOHN.mlngCD
            ' With shop lock 1, the set master is read with shop 0 instead of the product's shop.
            If gintSyohnTenpoLock = 1 Then
                .mintTenpo = 0
            End If
        End With

        intCode = gobjSETMF.fncGetAll()
        If intCode <= 0 Then Return intCode

        ' Set master entries are read from index 1 up to the count; each pass clears and reloads
        ' the shared product slot gobjSYOHN.mudtSYOHN(0), overwriting whatever it held.
        For intCount = 1 To intCode
            Call gobjSYOHN.sub商品_Clear_All()
            With gobjSYOHN.mudtSYOHN(0)
                .mintKAISYA = gintIni会社
                .mintTENPO = udtSYOHN.mintTENPO
                .mlngCD = gobjSETMF.mudtSETMF(intCount).mlngJAN
            End With
            blnRet = gobjSYOHN.fnc商品_get()

            If blnRet Or blnOK Then
                With udtMB
                    ' Component lines reuse the parent's line and row numbers and are told apart
                    ' by intBGYO, the row taken from the set master.
                    .intLine = udtM.intLine
                    .intMKUBN = gobjSYOHN.mudtSYOHN(0).mintSETKUB
                    .intGYO = udtM.intGYO
                    .intBGYO = gobjSETMF.mudtSETMF(intCount).mintGYO
                    .lngTANTO = udtM.lngTANTO
                    .intSIIRE = gobjSYOHN.mudtSYOHN(0).mintSIIRE
                    .intMAKER = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    .intBUMON = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    .intABUMON = .intBUMON
                    .lngJAN = gobjSETMF.mudtSETMF(intCount).mlngJAN
                    .intITAK = gobjSYOHN.mudtSYOHN(0).mintITAK
                    .intTAXKUBN = gobjSYOHN.mudtSYOHN(0).mintSIRTAX

                    ' Component quantity is the set master quantity per set times the parent
                    ' quantity; 2 per set with 3 sets disposed gives 6.
                    .decKOSU = gobjSETMF.mudtSETMF(intCount).mdecKOSU * udtM.decKOSU
                    ' Component prices come from the set master, not from the component's own
                    ' product record.
                    .decDKIN = gobjSETMF.mudtSETMF(intCount).mdecDKIN
                    .decDKINS = gobjSETMF.mudtSETMF(intCount).mdecDKINS
                    .decUKIN = gobjSETMF.mudtSETMF(intCount).mdecUKIN
                    .decUKINS = gobjSETMF.mudtSETMF(intCount).mdecUKINS
                    .decDKEI = modMyTool.fncRound(.decDKIN * .decKOSU, 0, gintRound移動_原価)
                    .decDKEIS = modMyTool.fncRound(.decDKINS * .decKOSU, 0, gintRound移動_原価)
                    .decUKEI = modMyTool.fncRound(.decUKIN * .decKOSU, 0, gintRound移動_売価)
                    .decUKEIS = modMyTool.fncRound(.decUKINS * .decKOSU, 0, gintRound移動_売価)

                    .intFRKUBN = udtM.intFRKUBN
                    .intSKUBN = udtM.intSKUBN
                    .strMEMO = udtM.strMEMO
                    .intZKOSIN = udtM.intZKOSIN

                    .intNDATE = udtM.intNDATE

                    ' Tax category 9 is replaced by the department's supplier tax category when
                    ' the department record is found; otherwise 9 remains.
                    If .intTAXKUBN = 9 Then
                        '★バラの部門のSIRTAXを採用（伝票日付時点）　明細と同じ動作
                        ReDim gobjBUMON.mudtBUMON(0)
                        gobjBUMON.mudtBUMON(0).mintKAISYA = gintIni会社
                        gobjBUMON.mudtBUMON(0).mintCD = .intBUMON
                        If gobjBUMON.fnc部門_get() Then
                            .intTAXKUBN = gobjBUMON.mudtBUMON(0).mintSIRTAX
                        End If
                    End If

                    .strHINBAN = gobjSYOHN.mudtSYOHN(0).mstrHINBAN
                    .intCOLONO = gobjSYOHN.mudtSYOHN(0).mintCOLONO
                    .intSIZENO = gobjSYOHN.mudtSYOHN(0).mintSIZENO

                    .intKISETU = gobjSYOHN.mudtSYOHN(0).mintKISETU
                    '.strKISETUNM・・・後にのせる

                    .intKIKAKCD1 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD1
                    .intKIKAKCD2 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD2
                    .intKIKAKCD3 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD3
                    .intKIKAKCD4 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD4
                    .intKIKAKCD5 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD5
                    .intKIKAKCD6 = gobjSYOHN.mudtSYOHN(0).mintKIKAKCD6
                    .intHINKUBN1 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN1
                    .intHINKUBN2 = gobjSYOHN.mudtSYOHN(0).mintHINKUBN2

                    .intGENKA = gobjSYOHN.mudtSYOHN(0).mintGENKA
                    .intPRES = gobjSYOHN.mudtSYOHN(0).mintPRES

                    .strNAME = gobjSYOHN.mudtSYOHN(0).mstrNM

                    If gblnColorNameType Then
                        .strCOLONAME = gobjSYOHN.mudtSYOHN(0).mstrCOLOR
                    Else
                        .strCOLONAME = fncGetNM_MyTable(gdtbCOLOR, gobjSYOHN.mudtSYOHN(0).mintCOLONO)
                        .strCOLONAME = fncTrimByteSize(.strCOLONAME, 10)
                    End If

                    If gblnSizeNameType Then
                        .strSIZENAME = gobjSYOHN.mudtSYOHN(0).mstrSSIZE
                    Else
                        .strSIZENAME = fncGetNM_MyTable(gdtbSIZE, gobjSYOHN.mudtSYOHN(0).mintSIZENO)
                        .strSIZENAME = fncTrimByteSize(.strSIZENAME, 10)
                    End If

                    .intSIRTAX = gobjSYOHN.mudtSYOHN(0).mintSIRTAX
                    .intHINBAN_N = gobjSYOHN.mudtSYOHN(0).mintHINBAN_N
                    .intCOLOR_N = gobjSYOHN.mudtSYOHN(0).mintCOLOR_N

                    '部門名称
                    gobjBUMON.mintKaisya = gintIni会社
                    gobjBUMON.mintCd = gobjSYOHN.mudtSYOHN(0).mintBUMON
                    ' Department and maker names are looked up for each component and default to a
                    ' single space when not found; the maker name is stored in strHINKUBNNM.
                    If gobjBUMON.fncBumon_Check() Then
                        .strBUMONNM = gobjBUMON.mstrBumon_Name
                    Else
                        .strBUMONNM = " "
                    End If

                    .strKISETUNM = fncGetNM_MyTable(gdtb季節, .intKISETU)

                    'メーカー名称
                    gobjMaker.mintKaisya = gintIni会社
                    gobjMaker.mintCd = gobjSYOHN.mudtSYOHN(0).mintMAKER
                    If gobjMaker.fncMaker_Check() Then
                        .strHINKUBNNM = gobjMaker.mstrMaker_Name
                    Else
                        .strHINKUBNNM = " "
                    End If

                    .intJAN_Out_Flag = 0
                    .intJAN_In_Flag = 0

                    .intTAXNO = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNo1
                    .decTAXRATE = GetTaxRate(TaxNo.No1, gobjSYOHN.mudtSYOHN(0), gintPC処理日)

                    '**** 上代消費税 ********
                    .intTAXNO_D = gobjSYOHN.mudtSYOHN(0).EffectiveTaxNoD
                    .decTAXRATE_D = GetTaxRate(TaxNo.D, gobjSYOHN.mudtSYOHN(0), gintPC処理日)
                    '**** 上代消費税 ********
                End With
                mlstBara.Add(udtMB)
            End If
        Next


        Return intCode

    End Function

    ''' <summary>
    ''' Writes all collected lines and component lines as one slip through gobjIDOTZ and returns
    ''' whether the insert succeeded.
    ''' </summary>
    Public Function fnc廃棄_1伝票_Insert() As Boolean
        Dim blnRet As Boolean
        Dim intCount As Integer
        'ひとつの伝票にまとめる
        ReDim gobjIDOTZ.mudtM(mlstM.Count)
        ReDim gobjIDOTZ.mudtMB(mlstBara.Count)

        mlstM.CopyTo(gobjIDOTZ.mudtM, 1)
        mlstBara.CopyTo(gobjIDOTZ.mudtMB, 1)

        gobjIDOTZ.mudtKey = mudtKey

        With gobjIDOTZ
            .mintTNMTNO = gintIni端末
            .mintKaisya = gintIni会社
            .mstrPGMID = gstrPGMID
            .mintM_udt_Max = gobjIDOTZ.mudtM.Length - 1
            .mintMB_udt_Max = gobjIDOTZ.mudtMB.Length - 1
        End With

        ' Tries the insert up to three times with a five-second pause between tries; intCount ends
        ' as the number of tries made, which is logged below.
        intCount = 1
        Do
            blnRet = gobjIDOTZ.FncIdotz_Insert_Syori()

            If blnRet Or intCount = 3 Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(5000)
            intCount += 1
        Loop While intCount <= 3

        ' On success the kept record numbers are passed to fncReWriteFlg_C; on failure the number
        ' of detail lines is added to gint書込失敗件数.
        If blnRet Then
            fncReWriteFlg_C(mlstRecNum)
        Else
            gint書込失敗件数 += gobjIDOTZ.mintM_udt_Max
        End If

        subPutLog("廃棄Insert Ret=" & blnRet.ToString & "  リトライ回数=" & intCount.ToString & _
                  "  明細件数=" & gobjIDOTZ.mintM_udt_Max.ToString & _
                  "  バラ件数=" & gobjIDOTZ.mintMB_udt_Max.ToString)

        ' Lists are cleared whether or not the insert succeeded, so lines from a failed insert are
        ' not carried into the next call.
        Call subClear廃棄()

        Return blnRet

    End Function

    ''' <summary>
    ''' Linear scan that returns True as soon as a collected detail line has the given JAN code, and
    ''' False when mlstM is empty or has no match.
    ''' </summary>
    Private Function fncCheckSameJAN(lngJAN As Long) As Boolean

        Dim c As Integer

        For c = 0 To mlstM.Count - 1

            If lngJAN = mlstM(c).lngJAN Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Empties all three lists so the next row starts a new slip; each Clear is guarded by a
    ''' Nothing check.
    ''' </summary>
    Public Sub subClear廃棄()

        If mlstM IsNot Nothing Then
            mlstM.Clear()
        End If

        If mlstBara IsNot Nothing Then
            mlstBara.Clear()
        End If

        If mlstRecNum IsNot Nothing Then
            mlstRecNum.Clear()
        End If

    End Sub


End Module
