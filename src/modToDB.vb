''' <summary>
''' HTファイルを読み、伝票ごとに各処理区分の明細追加・1伝票Insertを呼ぶ。
''' </summary>
Module modToDB

    Public ReadOnly gstr処理区分 As String() = {"仕入", "仕入Mate2", "返品", "返品Mate2", "廃棄"}

    ''' <summary>
    ''' 1-based line number of the row being processed, read by the detail functions to remember
    ''' which rows went into a slip.
    ''' </summary>
    Public glngNowRecNum As Long

    Private mstrHTFile As String = ""
    Private mobjHACY As New clsHACY.ClsHACY

    Public Function fncMake1Line(strRowData() As String) As String
        Return String.Join(",", strRowData)
    End Function

    ''' <summary>書込済のレコードの項目13をCにしてHTファイルを保存する。</summary>
    Public Function fncReWriteFlg_C(lstRecNum As List(Of Long)) As Boolean
        Dim strLines() As String = IO.File.ReadAllLines(mstrHTFile)
        For Each lngRecNum As Long In lstRecNum
            ' Record numbers are 1-based line positions; the whole file is read and rewritten,
            ' fields are rejoined with commas, and short lines gain the padded empty fields.
            Dim strRowData() As String = fncSplit(strLines(CInt(lngRecNum) - 1))
            strRowData(13) = "C"
            strLines(CInt(lngRecNum) - 1) = fncMake1Line(strRowData)
        Next
        IO.File.WriteAllLines(mstrHTFile, strLines)
        Return True
    End Function

    Private Function fncSplit(strLine As String) As String()
        Dim lst As New List(Of String)(strLine.Split(","c))
        ' Pads to 14 fields so index 13, the written flag, always exists.
        While lst.Count < 14
            lst.Add("")
        End While
        Return lst.ToArray()
    End Function

    Private Function fncCheckRecord(strRowData() As String, strKubun As String) As Boolean
        ' Fields 1, 4, 5, 8 and 3 must be numeric; 廃棄 rows skip field 3.
        For Each intIx As Integer In {1, 4, 5, 8, 3}
            If intIx = 3 AndAlso strKubun = "廃棄" Then Continue For
            If Not IsNumeric(strRowData(intIx)) Then Return False
        Next
        ' Field 6 must be exactly six digits.
        If Not Regex.IsMatch(strRowData(6), "^\d{6}$") Then Return False
        For Each intIx As Integer In {9, 10}
            ' Fields 9 and 10 may be blank, but otherwise they must be numeric.
            If Not String.IsNullOrWhiteSpace(strRowData(intIx)) AndAlso Not IsNumeric(strRowData(intIx)) Then Return False
        Next
        Return True
    End Function

    Private Function fncInsert(strKubun As String) As Boolean
        Select Case strKubun
            Case "仕入" : Return fnc仕入_1伝票_Insert()
            Case "仕入Mate2" : Return fnc仕入Mate2_1伝票_Insert()
            Case "返品" : Return fnc返品_1伝票_Insert()
            Case "返品Mate2" : Return fnc返品Mate2_1伝票_Insert()
            ' Any unlisted value falls through to 廃棄; fncMain only lets gstr処理区分 values reach
            ' here.
            Case Else : Return fnc廃棄_1伝票_Insert()
        End Select
    End Function

    Private Sub subClear(strKubun As String)
        subClearT()
        Select Case strKubun
            Case "仕入" : subClear仕入()
            Case "仕入Mate2" : subClear仕入Mate2()
            Case "返品" : subClear返品()
            Case "返品Mate2" : subClear返品Mate2()
            Case Else : subClear廃棄()
        End Select
    End Sub

    ''' <summary>取込み。戻り値 0:全件正常 1:中止または書込失敗</summary>
    Public Function fncToDB(strKubun As String, strHTFile As String) As Integer
        Dim strLines() As String = IO.File.ReadAllLines(strHTFile)
        Dim strSlipKey As String = Nothing
        Dim int行番号 As Integer = 0
        Dim intRead As Integer = 0
        Dim intSkip As Integer = 0
        Dim intSlip As Integer = 0
        Dim blnStop As Boolean = False
        mstrHTFile = strHTFile

        For intRec As Integer = 1 To strLines.Length
            glngNowRecNum = intRec
            Dim strRowData() As String = fncSplit(strLines(intRec - 1))
            ' Rows already flagged C are skipped without being counted as read, so a rerun handles
            ' only the rows that were not written.
            If strRowData(13).Trim() = "C" Then Continue For
            intRead += 1
            If Not fncCheckRecord(strRowData, strKubun) Then
                subPutLog("項目エラー レコード" & intRec & ": " & strLines(intRec - 1))
                intSkip += 1
                Continue For
            End If

            Dim intErrField As Integer = 0
            Dim intRet As Integer
            ' For 仕入Mate2, order data found through mobjHACY replaces the product master lookup.
            Dim blnHACY As Boolean = strKubun = "仕入Mate2" AndAlso
                mobjHACY.fnc発注_get(gintIni会社, CInt(strRowData(1)), CInt(strRowData(3)), CLng(strRowData(4)))
            If Not blnHACY Then
                gobjSYOHN.sub商品_Clear_All()
                gobjSYOHN.mudtSYOHN(0).mintKAISYA = gintIni会社
                ' With SyohnTenpoLock = 1, products are read from store 0 whatever the row's
                ' store.
                gobjSYOHN.mudtSYOHN(0).mintTENPO = If(gintSyohnTenpoLock = 1, 0, CInt(strRowData(1)))
                gobjSYOHN.mudtSYOHN(0).mlngCD = CLng(strRowData(4))
                If Not gobjSYOHN.fnc商品_get() Then
                    ' A missing product skips the row unless ErrOK is on; in that case the row
                    ' goes on with intErrField 4.
                    If Not gblnErrOK Then
                        subPutLog("商品なし レコード" & intRec & ": " & strLines(intRec - 1))
                        intSkip += 1
                        Continue For
                    End If
                    intErrField = 4
                End If
            End If

            ' Consecutive rows with equal fields 0, 1, 3, 6, 9 and 10 form one slip; a change
            ' flushes the previous slip before this row is added, so equal keys that are not
            ' adjacent give separate slips.
            Dim strKey As String = String.Join(",", strRowData(0), strRowData(1), strRowData(3), strRowData(6), strRowData(9), strRowData(10))
            If strSlipKey IsNot Nothing AndAlso strKey <> strSlipKey Then
                If fncInsert(strKubun) Then intSlip += 1
                int行番号 = 0
            End If
            strSlipKey = strKey
            int行番号 += 1

            Dim udtSYOHN As clsSYOHN.mclsSYOHN.Data = gobjSYOHN.mudtSYOHN(0)
            Select Case strKubun
                Case "仕入" : intRet = fncAdd仕入明細(strRowData, udtSYOHN, intErrField)
                Case "仕入Mate2"
                    If blnHACY Then
                        intRet = fncAdd仕入明細Mate2(strRowData, mobjHACY, intErrField)
                    Else
                        intRet = fncAdd仕入明細Mate2商品ﾏｽﾀ(strRowData, udtSYOHN, intErrField)
                    End If
                Case "返品" : intRet = fncAdd返品明細(strRowData, udtSYOHN, intErrField)
                Case "返品Mate2" : intRet = fncAdd返品明細Mate2(strRowData, udtSYOHN, intErrField)
                Case Else : intRet = fncAdd廃棄明細(strRowData, udtSYOHN, int行番号, intErrField)
            End Select

            ' -2, -3 and -4 always stop the run, and -1 stops it only without ErrOK; other
            ' negative codes let it continue.
            If intRet = -2 OrElse intRet = -3 OrElse intRet = -4 OrElse (intRet = -1 AndAlso Not gblnErrOK) Then
                ' The code selects the message: -1 maps to index 0 and -4 to index 3.
                Dim strMsg As String = {"セットマスタが読めません", "仕入先がマスタにありません", "部門がマスタにありません", "帳合先がマスタにありません"}(-intRet - 1)
                Console.WriteLine("中止: レコード" & intRec & " の" & strMsg & "(" & intRet & ")")
                subPutLog("中止 レコード" & intRec & " Ret=" & intRet)
                ' Discards the slip being built; slips inserted before this row are not undone.
                subClear(strKubun)
                ' Clearing the key keeps the final flush below from inserting anything.
                strSlipKey = Nothing
                blnStop = True
                Exit For
            End If
        Next
        ' Flushes the last slip, which no key change followed.
        If strSlipKey IsNot Nothing AndAlso fncInsert(strKubun) Then intSlip += 1

        Console.WriteLine("読込件数=" & intRead & "  除外件数=" & intSkip & "  書込伝票数=" & intSlip & "  書込失敗件数=" & gint書込失敗件数)
        ' When any slip keys were collected, the written parent lines are queried and printed as a
        ' tab-separated table with a header row.
        If glstKey_SITZ.Count > 0 Then
            Dim dtb As DataTable = gobjCommDB.fncSelect(MakeMonitorSiireSQL(glstKey_SITZ))
            Console.WriteLine(String.Join(vbTab, dtb.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each row As DataRow In dtb.Rows
                Console.WriteLine(String.Join(vbTab, row.ItemArray))
            Next
        End If
        ' Returns 0 only when the loop ran to the end and no insert failed.
        Return If(blnStop OrElse gint書込失敗件数 > 0, 1, 0)
    End Function

End Module
