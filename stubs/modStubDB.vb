' Stand-in helper for the maker's data-access libraries: the SQLite connection and the mapping of

' their structures' fields to the columns of src/schema.sql (mintCD -> CD, decDKIN -> DKIN).

Friend Module modStubDB

    ''' <summary>The NM column of a name check.</summary>
    Friend Structure Master
        Public mstrNM As String
    End Structure

    Friend Function fncOpen() As SqliteConnection
        Dim cn As New SqliteConnection(clsCommDB.mclsCommDB.mstrConnectionString)
        cn.Open()
        Return cn
    End Function

    Friend Function fncColumn(strField As String) As String
        Select Case strField
            Case "EffectiveTaxNo1" : Return "TAXNO"
            Case "EffectiveTaxNoD" : Return "TAXNO_D"
        End Select
        Return Regex.Replace(strField, "^m?(int|lng|dec|str)", "")
    End Function

    Friend Function fncRead(Of T As Structure)(strSQL As String, ParamArray objPrm() As Object) As List(Of T)
        Dim lst As New List(Of T)
        Using cn = fncOpen(), cmd = cn.CreateCommand()
            cmd.CommandText = strSQL
            For i As Integer = 0 To objPrm.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, objPrm(i))
            Next
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim obj As ValueType = New T
                    For Each fld As FieldInfo In GetType(T).GetFields()
                        For ix As Integer = 0 To rd.FieldCount - 1
                            If String.Equals(rd.GetName(ix), fncColumn(fld.Name), StringComparison.OrdinalIgnoreCase) AndAlso Not rd.IsDBNull(ix) Then
                                fld.SetValue(obj, Convert.ChangeType(rd.GetValue(ix), fld.FieldType, CultureInfo.InvariantCulture))
                            End If
                        Next
                    Next
                    lst.Add(DirectCast(obj, T))
                End While
            End Using
        End Using
        Return lst
    End Function

    ''' <summary>Adds the structure's fields as columns; a renamed field maps to its new name, "" leaves it out.</summary>
    Friend Sub subAddFields(dic As Dictionary(Of String, Object), obj As Object, Optional dicRename As Dictionary(Of String, String) = Nothing)
        For Each fld As FieldInfo In obj.GetType().GetFields()
            Dim strCol As String = fncColumn(fld.Name)
            If dicRename IsNot Nothing AndAlso dicRename.ContainsKey(fld.Name) Then strCol = dicRename(fld.Name)
            If strCol <> "" Then dic(strCol) = fld.GetValue(obj)
        Next
    End Sub

    Friend Sub subInsert(cn As SqliteConnection, tx As SqliteTransaction, strTable As String, dic As Dictionary(Of String, Object))
        Using cmd = cn.CreateCommand()
            cmd.Transaction = tx
            cmd.CommandText = "INSERT INTO " & strTable & " (" & String.Join(",", dic.Keys) & ") VALUES (@" & String.Join(",@", dic.Keys) & ")"
            For Each kv In dic
                cmd.Parameters.AddWithValue("@" & kv.Key, If(kv.Value, DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Writes a slip: the header row (the key, the next SEQ within the key columns lstSEQKey, KOSTIME,
    ''' DELDATE, the header's fields, TANTO, TNMTNO, PGMID) and one row a line or set part. Returns SEQ.
    ''' </summary>
    Friend Function fncInsertSlip(cn As SqliteConnection, tx As SqliteTransaction, strTable As String, dicKey As Dictionary(Of String, Object),
                                  lstSEQKey As String(), objT As Object, lngTANTO As Long, intTNMTNO As Integer, strPGMID As String,
                                  lstM As IEnumerable(Of Object), Optional dicRename As Dictionary(Of String, String) = Nothing) As Integer
        Dim intSEQ As Integer
        Using cmd = cn.CreateCommand()
            cmd.Transaction = tx
            cmd.CommandText = "SELECT coalesce(max(SEQ), 0) + 1 FROM " & strTable & "T WHERE " & String.Join(" AND ", lstSEQKey.Select(Function(k) k & " = @" & k))
            For Each strKey As String In lstSEQKey
                cmd.Parameters.AddWithValue("@" & strKey, dicKey(strKey))
            Next
            intSEQ = CInt(cmd.ExecuteScalar())
        End Using
        dicKey("SEQ") = intSEQ
        dicKey("KOSTIME") = CLng(Date.Now.ToString("yyyyMMddHHmmss"))
        dicKey("DELDATE") = 0
        Dim dic As New Dictionary(Of String, Object)(dicKey)
        If objT IsNot Nothing Then subAddFields(dic, objT)
        dic("TANTO") = lngTANTO
        dic("TNMTNO") = intTNMTNO
        dic("PGMID") = strPGMID
        subInsert(cn, tx, strTable & "T", dic)
        For Each objM As Object In lstM
            dic = New Dictionary(Of String, Object)(dicKey)
            subAddFields(dic, objM, dicRename)
            subInsert(cn, tx, strTable & "M", dic)
        Next
        Return intSEQ
    End Function

End Module
