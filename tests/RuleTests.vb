''' <summary>The rules the jobs rest on (the last paragraph of JOBS.md).</summary>
Public Class RuleTests

    <Fact>
    Public Sub 処理区分違いとファイルなしは2で終わる()
        Dim ht As New HTRun
        ' An unknown kubun and a missing HT file both end with 2 and write no slip.
        Assert.Equal(2, ht.fncRun("売上", HTRun.fncLine("21", "11", "1")))
        Assert.Equal(2, modH0601MT.fncMain({"仕入", IO.Path.Combine(ht.strDir, "none.csv")}, IO.Path.Combine(ht.strDir, "t.ini")))
        Assert.Equal("0", ht.fncRow("SELECT count(*) FROM SITZT"))
    End Sub

    <Fact>
    Public Sub 再実行はC済のレコードを飛ばす()
        Dim ht As New HTRun
        ht.fncRun("仕入", HTRun.fncLine("21", "11", "1"), HTRun.fncLine("21", "28", "1", "502"))
        ' No lines are passed, so the HT file from the first run is read again; its records are
        ' all C, giving a read count of 0 and no new rows.
        Assert.Equal(0, ht.fncRun("仕入"))
        Assert.Contains("読込件数=0", ht.strOut)
        Assert.Equal("2|2", ht.fncRow("SELECT (SELECT count(*) FROM SITZT), (SELECT count(*) FROM SITZM)"))
    End Sub

    <Fact>
    Public Sub 項目エラーと未登録JANは除外_ErrOKなら未登録JANはエラー明細()
        ' Records 2 to 5 carry a five-digit date, a non-numeric store, a non-numeric chouai and
        ' the unknown JAN 999.
        Dim strLines() As String = {HTRun.fncLine("21", "11", "1"), HTRun.fncLine("21", "11", "1").Replace("261215", "26121"),
                                    "21,1X,,501,11,1,261215,,7,100,100,,,", HTRun.fncLine("21", "11", "1", strCYOUAI:="A"),
                                    HTRun.fncLine("21", "999", "2")}
        Dim ht As New HTRun
        Assert.Equal(0, ht.fncRun("仕入", strLines))
        Assert.Equal("C----", ht.fncFlags())
        Assert.Contains("除外件数=4", ht.strOut)
        Assert.Contains("レコード5", IO.File.ReadAllText(IO.Path.Combine(ht.strDir, "t.log")))

        ht = New HTRun
        ht.dicIni("ErrOK") = "1"
        Assert.Equal(0, ht.fncRun("仕入", strLines))
        ' With ErrOK only the unknown JAN is kept, as error line GYO 2; the other field errors
        ' stay excluded and unmarked.
        Assert.Equal("C---C", ht.fncFlags())
        Assert.Equal("999|2|99999999", ht.fncRow("SELECT JAN, KOSU, ERR FROM SITZM WHERE GYO = 2"))
        ' TKOSU stays 1, so the error line's quantity of 2 is not counted.
        Assert.Equal("1", ht.fncRow("SELECT TKOSU FROM SITZT"))
    End Sub

    ''' <summary>-3 and -1 (the set master not read) come inside the open slip; a missing supplier or chouai changes fields 9/10 and so opens its own.</summary>
    <Theory>
    <InlineData("仕入", "999", "999", "11", -2, "CC-", "500,501", "")>
    <InlineData("仕入", "100", "100", "73", -3, "C--", "500", "")>
    <InlineData("仕入", "100", "", "11", -4, "CC-", "500,501", "")>
    <InlineData("返品Mate2", "100", "100", "73", -3, "C--", "500", "")>
    <InlineData("仕入", "100", "100", "35", -1, "C--", "500", "ALTER TABLE SETMF RENAME TO SETMF_X;")>
    <InlineData("仕入Mate2", "100", "100", "35", -1, "C--", "500", "ALTER TABLE SETMF RENAME TO SETMF_X;")>
    <InlineData("返品", "100", "100", "35", -1, "C--", "500", "ALTER TABLE SETMF RENAME TO SETMF_X;")>
    <InlineData("返品Mate2", "100", "100", "35", -1, "C--", "500", "ALTER TABLE SETMF RENAME TO SETMF_X;")>
    Public Sub マスタなしは中止_開いた伝票は書かない_ErrOKならエラー明細(strKubun As String, strSIIRE As String, strCYOUAI As String, strJAN As String,
                                                       intRet As Integer, strFlags As String, strDENP As String, strSQL As String)
        ' Records 2 and 3 share slip 501; each row varies record 3's supplier, chouai and JAN to
        ' cause its stop code.
        Dim strLines() As String = {HTRun.fncLine("51", "11", "1", "500"), HTRun.fncLine("51", "28", "1"), HTRun.fncLine("51", strJAN, "1", "501", strSIIRE, strCYOUAI)}
        Dim ht As New HTRun(strSQL)
        Assert.Equal(1, ht.fncRun(strKubun, strLines))
        Assert.Contains("レコード3", ht.strOut)
        Assert.Contains("(" & intRet & ")", ht.strOut)
        Assert.Equal(strFlags, ht.fncFlags())
        ' For -3 and -1 only slip 500 is written, so record 2's slip 501 is dropped with the
        ' failing record; for -2 and -4 record 2's slip is written and marked.
        Assert.Equal(strDENP, ht.fncRow("SELECT group_concat(DENP) FROM (SELECT DENP FROM SITZT ORDER BY DENP)"))

        ht = New HTRun(strSQL)
        ht.dicIni("ErrOK") = "1"
        Assert.Equal(0, ht.fncRun(strKubun, strLines))
        Assert.Equal("CCC", ht.fncFlags())
        ' With ErrOK the failing record becomes the only ERR line and the run goes on to end with
        ' 0.
        Assert.Equal("99999999|" & strJAN, ht.fncRow("SELECT ERR, JAN FROM SITZM WHERE ERR <> 0"))
        Assert.Equal("2", ht.fncRow("SELECT count(*) FROM SITZM WHERE ERR = 0"))
    End Sub

    <Fact>
    Public Sub 課税区分0_1_2_9()
        Dim ht As New HTRun
        ht.fncRun("仕入", HTRun.fncLine("21", "11", "1"), HTRun.fncLine("21", "28", "1"), HTRun.fncLine("21", "80", "1"), HTRun.fncLine("21", "66", "1"))
        ' JANs 11, 28, 80 and 66 are expected to give TAXKUBN 0, 1, 2 and 2.
        Assert.Equal("0,1,2,2", ht.fncRow("SELECT group_concat(TAXKUBN) FROM (SELECT TAXKUBN FROM SITZM ORDER BY GYO)"))
        Assert.Equal("100|200|1300|10", ht.fncRow("SELECT SZEI_TAISYO_D, UZEI_TAISYO_D, HZEI_TAISYO_D, TAXKIN FROM SITZT"))
    End Sub

    <Fact>
    Public Sub 仕入先の総額と帳合先Typeと端数処理()
        Dim ht As New HTRun
        ht.dicIni("帳合先Type") = "1"
        ht.fncRun("仕入", HTRun.fncLine("21", "11", "3", "501", "100", "100", "98.5"), HTRun.fncLine("21", "11", "3", "502", "210", "210", "98.5"),
                  HTRun.fncLine("21", "11", "3", "503", "200", "200", "98.4"), HTRun.fncLine("21", "11", "3", "504", "210", "210", "98.4"))
        Dim lst = ht.fncRows("SELECT T.DENP, T.CYOUAI, M.TAXKUBN, M.DKEI FROM SITZT T JOIN SITZM M ON M.DENP = T.DENP ORDER BY T.DENP")
        ' Quantity 3 at 98.5 (295.5) gives 295 for supplier 100 and 296 for 210; at 98.4 (295.2)
        ' it gives 296 for supplier 200 and 295 for 210, and slip 503 is stored with chouai 210
        ' and TAXKUBN 1 although its record gave 200.
        Assert.Equal({"501|100|0|295", "502|210|0|296", "503|210|1|296", "504|210|0|295"}, lst.Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub DataKeta60未満は商品マスタの仕入先と採番()
        Dim ht As New HTRun
        ht.dicIni("DataKeta") = "59"
        ht.fncRun("仕入", HTRun.fncLine("21", "80", "1", "501"))
        ' Below 60 the slip takes supplier 200 from the product master instead of the record's
        ' 100, and slip number 1 instead of 501.
        Assert.Equal("200|1", ht.fncRow("SELECT SIIRE, DENP FROM SITZT"))
    End Sub

    <Fact>
    Public Sub 色とサイズの名称は商品マスタから()
        Dim ht As New HTRun
        ht.dicIni("ColorNameType") = "1"
        ht.dicIni("SizeNameType") = "1"
        ht.fncRun("返品Mate2", HTRun.fncLine("51", "11", "1"))
        ' The product master's names replace the ダークグリ and Lエクスト that other tests get for JAN 11
        ' without these keys.
        Assert.Equal("緑|LL", ht.fncRow("SELECT COLOR, SSIZE FROM SITZM"))
    End Sub

    <Fact>
    Public Sub 商品店舗ロックは店舗0の商品()
        Dim ht As New HTRun
        ht.dicIni("SyohnTenpoLock") = "1"
        Assert.Equal(0, ht.fncRun("仕入", HTRun.fncLine("21", "11", "1")))
        ' The monitor is expected to show 全店の外税, the name from the store-0 product row.
        Assert.Contains(vbTab & "全店の外税" & vbTab, ht.strOut)
    End Sub

    <Fact>
    Public Sub 書込失敗は件数に数えCにしない()
        Dim ht As New HTRun("CREATE TRIGGER tFail BEFORE INSERT ON SITZM BEGIN SELECT RAISE(ABORT, 'fail'); END;")
        ' The trigger aborts every SITZM insert, so the slip's header insert in the same
        ' transaction is rolled back.
        Assert.Equal(1, ht.fncRun("仕入", HTRun.fncLine("21", "11", "1"), HTRun.fncLine("21", "28", "1")))
        ' Both records count as write failures, and neither is marked C.
        Assert.Contains("書込失敗件数=2", ht.strOut)
        Assert.Equal("--", ht.fncFlags())
        Assert.Equal("0", ht.fncRow("SELECT count(*) FROM SITZT"))
    End Sub

End Class
