''' <summary>
''' 設定(H0601HT.ini)、共通オブジェクト、税率の計算と起動(Sub Main)。
''' </summary>
Module modH0601MT

    Public Const gstrPGMID As String = "H0601HT"

    Public gintIni会社 As Integer
    Public gintIni端末 As Integer
    Public gintPC処理日 As Integer
    Public gblnErrOK As Boolean
    Public gintDataKeta As Integer
    Public gint帳合先Type As Integer
    Public gint端数処理 As Integer
    Public gintHT売価税種別 As Integer
    Public gint返品DDATE As Integer
    Public gint自動伝票番号 As Integer
    Public gintSyohnTenpoLock As Integer
    Public gblnColorNameType As Boolean
    Public gblnSizeNameType As Boolean
    Public gintRound仕入_原価 As Integer
    Public gintRound仕入_売価 As Integer
    Public gintRound移動_原価 As Integer
    Public gintRound移動_売価 As Integer
    Public gint書込失敗件数 As Integer
    Public gstrLogFile As String = ""

    Public gobjSIIRE As New clsSIIRE.mclsSIIRE
    Public gobjBUMON As New clsBUMON.mclsBUMON
    Public gobjSITZ As New clsSITZ.ClsSITZ
    Public gobjSETMF As New clsSETMF.mclsSETMF
    Public gobjSYOHN As New clsSYOHN.mclsSYOHN
    Public gobjCommDB As New clsCommDB.mclsCommDB
    Public gobjHinban As New clsHINBAN.mclsHINBAN
    Public gobjMaker As New clsMAKER.mclsMAKER
    Public gobjIDOTZ As New clsIDOT.ClsIDOT

    Public Enum TaxNo
        No1
        D
    End Enum

    Public Structure RatePrice
        Public decTaxRate As Decimal
        Public decPrice As Decimal
    End Structure

    Public Function Main(args As String()) As Integer
        ' The ini file is looked up in the executable's own folder, not the working directory;
        ' fncMain takes the path as a parameter so another file can be supplied.
        Return fncMain(args, IO.Path.Combine(AppContext.BaseDirectory, "H0601HT.ini"))
    End Function

    Public Function fncMain(args As String(), strIniFile As String) As Integer
        ' Exit code 2 means bad arguments: fewer than two, a first argument outside gstr処理区分, or
        ' (next check) a missing HT file; the database is not touched in these cases.
        If args.Length < 2 OrElse Not modToDB.gstr処理区分.Contains(args(0)) Then
            Console.WriteLine("使い方: H0601HT <" & String.Join("|", modToDB.gstr処理区分) & "> <HTファイル>")
            Return 2
        End If
        If Not IO.File.Exists(args(1)) Then
            Console.WriteLine("HTファイルがありません: " & args(1))
            Return 2
        End If
        ' Order matters: the ini supplies the connection string subLoadMyTable needs, and the
        ' failure count and key list are reset before fncToDB fills them.
        subReadIni(strIniFile)
        gint書込失敗件数 = 0
        glstKey_SITZ.Clear()
        subLoadMyTable()
        Return fncToDB(args(0), args(1))
    End Function

    Public Sub subReadIni(strIniFile As String)
        Dim dic As New Dictionary(Of String, String)
        Dim blnSection As Boolean = False
        For Each strLine As String In IO.File.ReadAllLines(strIniFile)
            strLine = strLine.Trim()
            ' Only key=value lines under a [H0601HT] header are kept; any other header switches
            ' collection off until [H0601HT] appears again.
            If strLine.StartsWith("[") Then
                blnSection = (strLine = "[H0601HT]")
            ElseIf blnSection AndAlso strLine.Contains("=") Then
                ' The key is the text before the first "=", the value the rest, both trimmed; a
                ' repeated key keeps its last value.
                dic(strLine.Substring(0, strLine.IndexOf("=")).Trim()) = strLine.Substring(strLine.IndexOf("=") + 1).Trim()
            End If
        Next
        ' Missing keys give 0; Val reads the leading number, so "12abc" gives 12 and "abc" gives
        ' 0, and CInt then rounds any fraction.
        Dim fncInt = Function(strKey As String) If(dic.ContainsKey(strKey), CInt(Val(dic(strKey))), 0)
        gintIni会社 = fncInt("会社")
        gintIni端末 = fncInt("端末")
        gblnErrOK = fncInt("ErrOK") <> 0
        gintDataKeta = fncInt("DataKeta")
        gint帳合先Type = fncInt("帳合先Type")
        gint端数処理 = fncInt("端数処理")
        gintHT売価税種別 = fncInt("HT売価税種別")
        gint返品DDATE = fncInt("返品DDATE")
        gint自動伝票番号 = fncInt("自動伝票番号")
        gintSyohnTenpoLock = fncInt("SyohnTenpoLock")
        gblnColorNameType = fncInt("ColorNameType") <> 0
        gblnSizeNameType = fncInt("SizeNameType") <> 0
        gintRound移動_原価 = fncInt("Round移動_原価")
        gintRound移動_売価 = fncInt("Round移動_売価")
        gstrLogFile = If(dic.ContainsKey("LogFile"), dic("LogFile"), "")
        clsCommDB.mclsCommDB.mstrConnectionString = If(dic.ContainsKey("ConnectionString"), dic("ConnectionString"), "")
        ' Today's date as an eight-digit yyyyMMdd integer, used as the slip key's S_DATE.
        gintPC処理日 = CInt(Date.Today.ToString("yyyyMMdd"))
    End Sub

    ''' <summary>
    ''' 商品の税番号(No1:売価 EffectiveTaxNo1, D:原価 EffectiveTaxNoD)の、日付時点の税率(%)。ない時は0。
    ''' </summary>
    Public Function GetTaxRate(udtTaxNo As TaxNo, udtSYOHN As clsSYOHN.mclsSYOHN.Data, intDate As Integer) As Decimal
        Dim intTaxNo As Integer = If(udtTaxNo = TaxNo.No1, udtSYOHN.EffectiveTaxNo1, udtSYOHN.EffectiveTaxNoD)
        Dim decRate As Decimal = 0
        Dim intSDate As Integer = -1
        For Each row As DataRow In gdtbTAX.Rows
            ' Among TAX rows for this tax number, keeps the one with the latest SDATE not after
            ' intDate: with rows starting at A (rate 5) and a later B (rate 8), a date between
            ' them gives 5, and a date before A leaves 0.
            If CInt(row("TAXNO")) = intTaxNo AndAlso CInt(row("SDATE")) <= intDate AndAlso CInt(row("SDATE")) > intSDate Then
                intSDate = CInt(row("SDATE"))
                decRate = CDec(row("RATE"))
            End If
        Next
        Return decRate
    End Function

    Public Sub SetPriceAtTaxRate(udtM As clsSITZ.ClsSITZ.Data_M, udtRatePrice() As RatePrice)
        ' Reuses the bucket already holding this line's cost tax rate, otherwise the first unused
        ' bucket (rate 0 and price 0).
        Dim intIx As Integer = Array.FindIndex(udtRatePrice, Function(r) r.decTaxRate = udtM.decTAXRATE_D)
        If intIx < 0 Then intIx = Array.FindIndex(udtRatePrice, Function(r) r.decTaxRate = 0 AndAlso r.decPrice = 0)
        ' When every bucket holds another rate, the line's amount is left out of the rate totals.
        If intIx < 0 Then Return
        udtRatePrice(intIx).decTaxRate = udtM.decTAXRATE_D
        udtRatePrice(intIx).decPrice += udtM.decDKEI
    End Sub

    Public Function Get合計税込額(udtRatePrice() As RatePrice, intTAXCOMP As Integer) As Decimal
        Dim decRet As Decimal = 0
        For Each udt As RatePrice In udtRatePrice
            ' Each bucket is rounded on its own before summing: 1000 at 10% gives 1100, 505 at 8%
            ' gives 545.4, truncated to 545 with intTAXCOMP 0, total 1645; empty buckets add 0.
            decRet += fncRound(udt.decPrice * (100 + udt.decTaxRate) / 100, 0, intTAXCOMP)
        Next
        Return decRet
    End Function

    Public Sub subPutLog(strText As String)
        ' An empty LogFile setting turns logging off; otherwise each entry is appended with a
        ' timestamp prefix.
        If gstrLogFile = "" Then Return
        IO.File.AppendAllText(gstrLogFile, Date.Now.ToString("yyyy/MM/dd HH:mm:ss ") & strText & Environment.NewLine)
    End Sub

End Module
