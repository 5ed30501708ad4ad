''' <summary>One test a job of JOBS.md, each through the program's start.</summary>
Public Class JobTests

    <Fact>
    Public Sub 仕入_伝票と明細とセットの部品()
        Dim ht As New HTRun
        ' Slip 501 gets three records, 502 one and 503 one with quantity 0; all five are expected
        ' to be marked and three slips written.
        Assert.Equal(0, ht.fncRun("仕入", HTRun.fncLine("21", "11", "3", strDKIN:="98.5"), HTRun.fncLine("21", "28", "2", strUKIN:="330"),
                                  HTRun.fncLine("21", "35", "3"), HTRun.fncLine("21", "66", "1", "502"), HTRun.fncLine("21", "11", "0", "503")))
        Assert.Equal("CCCCC", ht.fncFlags())
        Assert.Contains("書込伝票数=3", ht.strOut)
        ' TDKEI 2195 is 295 + 400 + 1500, the DKEI of the three main lines without the set parts;
        ' the TAXKUBN 0 lines give 295 + 1500 = 1795 and the TAXKUBN 1 line gives 400.
        Assert.Equal("1|2195|1795|400|0|179", ht.fncRow("SELECT KUBN, TDKEI, SZEI_TAISYO_D, UZEI_TAISYO_D, HZEI_TAISYO_D, TAXKIN FROM SITZT WHERE DENP = 501"))
        Assert.Equal("0|0|0|0|0|0", ht.fncRow("SELECT TDKEI, TKKEI, TKKEIS, TKKEIN, SZEI_TAISYO_K, TAXKKIN FROM SITZT WHERE DENP = 503"))
        Dim lst = ht.fncRows("SELECT GYO, BGYO, JAN, KOSU, DKIN, DKINS, UKIN, UKINS, DKEI, TAXKUBN FROM SITZM WHERE DENP = 501 ORDER BY GYO, BGYO")
        ' 3 × 98.5 = 295.5 is stored as 295; the set on GYO 3 adds parts BGYO 1 and 2 with
        ' quantities 6 and 3 and DKEI 6 × 100 = 600 and 3 × 50 = 150.
        Assert.Equal({"1|0|11|3|98.5|108|150|165|295|0", "2|0|28|2|200|216|305|330|400|1", "3|0|35|3|500|550|800|880|1500|0",
                      "3|1|42|6|100|110|150|165|600|0", "3|2|59|3|50|55|80|88|150|0"}, lst.Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub 仕入Mate2_商品マスタから名称とセット()
        Dim ht As New HTRun
        Assert.Equal(0, ht.fncRun("仕入Mate2", HTRun.fncLine("21", "11", "1", "7002"), HTRun.fncLine("21", "35", "1", "7002")))
        Assert.Equal("品番の名前|ダークグリ|Lエクスト|春夏|菓子|1|0", ht.fncRow("SELECT NAME, COLOR, SSIZE, KISETUNM, HINKUBNNM, HINBAN_Flag, HDenp FROM SITZM WHERE GYO = 1"))
        Assert.Equal("2|2|1", ht.fncRow("SELECT count(*), max(BGYO), min(BGYO) FROM SITZM WHERE GYO = 2 AND BGYO > 0"))
        ' The trailing | shows that the second part's NAME is an empty string, because
        ' group_concat skips NULL.
        Assert.Equal("品番の名前|", ht.fncRow("SELECT group_concat(NAME, '|') FROM (SELECT NAME FROM SITZM WHERE BGYO > 0 ORDER BY BGYO)"))
        Assert.Equal("CC", ht.fncFlags())
    End Sub

    <Fact>
    Public Sub 仕入Mate2_発注に対する入荷()
        Dim ht As New HTRun
        ' The first receipt of 1 against order slip 7001 brings SIKOSU to 3 and leaves SIENDDATE
        ' 0; the second, of 2, brings SIKOSU to 5 and sets today's date.
        Assert.Equal(0, ht.fncRun("仕入Mate2", HTRun.fncLine("21", "11", "1", "7001")))
        Assert.Equal("3|0", ht.fncRow("SELECT SIKOSU, SIENDDATE FROM HAC_M"))
        Assert.Equal(0, ht.fncRun("仕入Mate2", HTRun.fncLine("21", "11", "2", "7001")))
        Assert.Equal("5|" & Date.Today.ToString("yyyyMMdd"), ht.fncRow("SELECT SIKOSU, SIENDDATE FROM HAC_M"))
        Assert.Equal("20261201|10|100|7001|1|2|90|99|ダークグリ", ht.fncRow("SELECT HSDate, HTenpo, HSiire, HDenp, HGyo, HSIKosu, DKIN, DKINS, COLOR FROM SITZM WHERE KOSU = 2"))
    End Sub

    <Fact>
    Public Sub 返品_区分と伝票番号と伝票日付()
        Dim ht As New HTRun
        ht.dicIni("返品DDATE") = "1"
        ht.dicIni("自動伝票番号") = "500"
        ' Type 53 is expected as KUBN 12 and 51 as 2; slips 0 and 300 come out as 2 and 3 while
        ' 801 stays, all with DDATE 20991231.
        Assert.Equal(0, ht.fncRun("返品", HTRun.fncLine("53", "11", "1", "0"), HTRun.fncLine("51", "28", "1", "300"), HTRun.fncLine("51", "28", "1", "801")))
        Dim lst = ht.fncRows("SELECT KUBN, DENP, DDATE FROM SITZT ORDER BY DENP")
        Assert.Equal({"12|2|20991231", "2|3|20991231", "2|801|20991231"}, lst.Select(Function(r) String.Join("|", r)))
    End Sub

    <Fact>
    Public Sub 返品Mate2_伝票と部品()
        Dim ht As New HTRun
        Assert.Equal(0, ht.fncRun("返品Mate2", HTRun.fncLine("51", "28", "2", "901", strDKIN:="120"), HTRun.fncLine("51", "35", "1", "901")))
        ' TKOSU 3 counts the set record once (2 + 1), and DKEIN 258 is 2 × 129.
        Assert.Equal("2|901|3", ht.fncRow("SELECT KUBN, DENP, TKOSU FROM SITZT"))
        Assert.Equal("120|129|129|258|ダークグリ", ht.fncRow("SELECT DKIN, DKINS, DKINN, DKEIN, COLOR FROM SITZM WHERE GYO = 1"))
        Assert.Equal("品番の名前|", ht.fncRow("SELECT group_concat(NAME, '|') FROM (SELECT NAME FROM SITZM WHERE BGYO > 0 ORDER BY BGYO)"))
    End Sub

    <Fact>
    Public Sub 廃棄_移動伝票()
        Dim ht As New HTRun
        Assert.Equal(0, ht.fncRun("廃棄", "61,10,,,11,2,261215,,7,,,,,", "61,10,,,35,1,261215,,7,,,,,"))
        Assert.Equal("11|10|10|20261215|7", ht.fncRow("SELECT KUBN, TENPO, ATEN, DDATE, TANTO FROM IDOTZT"))
        Dim lst = ht.fncRows("SELECT Line, GYO, BGYO, JAN, KOSU, DKEI, BUMONNM, HINKUBNNM FROM IDOTZM ORDER BY Line, BGYO")
        ' Only the set parts carry BUMONNM and HINKUBNNM; the main lines leave them empty.
        Assert.Equal({"1|1|0|11|2|200||", "2|2|0|35|1|500||", "2|2|1|42|2|200|雑貨|サンプル製菓", "2|2|2|59|1|50|雑貨|サンプル製菓"},
                     lst.Select(Function(r) String.Join("|", r)))
        Assert.Equal("CC", ht.fncFlags())
        Assert.DoesNotContain("KUBN", ht.strOut)

        ht = New HTRun("ALTER TABLE SETMF RENAME TO SETMF_X;")
        ' With the set master gone the run returns 1, marks neither record and writes no slip, so
        ' the ordinary first record is dropped too.
        Assert.Equal(1, ht.fncRun("廃棄", "61,10,,,11,2,261215,,7,,,,,", "61,10,,,35,1,261215,,7,,,,,"))
        Assert.Equal("--|0", ht.fncFlags() & "|" & ht.fncRow("SELECT count(*) FROM IDOTZT"))
    End Sub

    <Fact>
    Public Sub 仕入モニタ_この回の伝票の明細だけ()
        Dim ht As New HTRun
        ht.dicIni("ErrOK") = "1"
        ht.fncRun("仕入", HTRun.fncLine("21", "11", "1", "501"))
        Assert.Equal(0, ht.fncRun("仕入", HTRun.fncLine("21", "35", "1", "502"), HTRun.fncLine("21", "999", "1", "502")))
        Dim strLines() As String = ht.strOut.Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("KUBN" & vbTab & "TENPO" & vbTab & "DDATE" & vbTab & "DENP", strLines(1))
        ' Fields 3, 7 and 9 of each tab-separated line after the header; only slip 502 is listed
        ' although the first run wrote 501, and the unknown JAN 999 shows a blank.
        Assert.Equal({"502|35|セット", "502|999| "}, strLines.Skip(2).Select(Function(s) String.Join("|", s.Split(vbTab(0)).Where(Function(v, i) i = 3 OrElse i = 7 OrElse i = 9))))
    End Sub

End Class
