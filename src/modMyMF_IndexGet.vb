''' <summary>
''' 名称・税率テーブル(COLOR, SIZE, KISETU, HINKUBN, TAX)の読込みと名称取得。
''' </summary>
Module modMyMF_IndexGet

    Public gdtbCOLOR As New DataTable
    Public gdtbSIZE As New DataTable
    Public gdtb季節 As New DataTable
    Public gdtb品番区分 As New DataTable
    Public gdtbTAX As New DataTable

    ''' <summary>
    ''' Each call replaces the tables wholesale, so it needs the connection string set by subReadIni
    ''' first.
    ''' </summary>
    Public Sub subLoadMyTable()
        gdtbCOLOR = gobjCommDB.fncSelect("SELECT CD, NM FROM COLOR")
        gdtbSIZE = gobjCommDB.fncSelect("SELECT CD, NM FROM SIZE")
        gdtb季節 = gobjCommDB.fncSelect("SELECT CD, NM FROM KISETU")
        gdtb品番区分 = gobjCommDB.fncSelect("SELECT KUBN1, KUBN2, NM FROM HINKUBN")
        gdtbTAX = gobjCommDB.fncSelect("SELECT TAXNO, SDATE, RATE FROM TAX")
    End Sub

    Public Function fncGetNM_MyTable(dtbTable As DataTable, intCD As Integer) As String
        For Each row As DataRow In dtbTable.Rows
            ' The first row whose CD matches wins; an unknown code returns "".
            If CInt(row("CD")) = intCD Then Return CStr(row("NM"))
        Next
        Return ""
    End Function

    Public Function fncGet品番区分名称(intHINKUBN1 As Integer, intHINKUBN2 As Integer) As String
        For Each row As DataRow In gdtb品番区分.Rows
            ' Both KUBN1 and KUBN2 must match; no match gives "".
            If CInt(row("KUBN1")) = intHINKUBN1 AndAlso CInt(row("KUBN2")) = intHINKUBN2 Then Return CStr(row("NM"))
        Next
        Return ""
    End Function

    Public Function fncGetBumonNMForTag(intBUMON As Integer, intKIKAKCD1 As Integer) As String
        ' Works through the shared gobjBUMON, overwriting its company and code; a failed check
        ' gives "".
        gobjBUMON.mintKaisya = gintIni会社
        gobjBUMON.mintCd = intBUMON
        If gobjBUMON.fncBumon_Check() Then Return gobjBUMON.mstrBumon_Name
        Return ""
    End Function

End Module
