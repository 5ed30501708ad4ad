' Stand-in for the maker's common database class (the type of gobjCommDB) and its Oracle server:

' the connection string, the slip-number counter, and SELECTs into a DataTable over SQLite.

Namespace clsCommDB

    Public Class mclsCommDB

        Public Shared mstrConnectionString As String = ""
        Public mintSirtzSEQ_999 As Integer

        Public Function pfcGetSirtzSEQ_999() As Boolean
            Using cn = fncOpen(), cmd = cn.CreateCommand()
                cmd.CommandText = "UPDATE SIRTZSEQ SET SEQ = SEQ + 1 RETURNING SEQ"
                mintSirtzSEQ_999 = CInt(cmd.ExecuteScalar())
            End Using
            Return True
        End Function

        Public Function fncSelect(strSQL As String) As DataTable
            Dim dtb As New DataTable
            Using cn = fncOpen(), cmd = cn.CreateCommand()
                cmd.CommandText = fncOuterJoin(strSQL)
                Using rd = cmd.ExecuteReader()
                    For i As Integer = 0 To rd.FieldCount - 1
                        dtb.Columns.Add(rd.GetName(i), GetType(Object))
                    Next
                    While rd.Read()
                        Dim objRow(rd.FieldCount - 1) As Object
                        rd.GetValues(objRow)
                        dtb.Rows.Add(objRow)
                    End While
                End Using
            End Using
            Return dtb
        End Function

        ''' <summary>
        ''' Oracle's "x = T.col(+)" has no SQLite form: those conditions leave WHERE and T's table
        ''' moves to the end of FROM as "LEFT JOIN table T ON conditions".
        ''' </summary>
        Private Shared Function fncOuterJoin(strSQL As String) As String
            If Not strSQL.Contains("(+)") Then Return strSQL
            Dim m As Match = Regex.Match(strSQL, "^(?<sel>.*?\bFROM\s+)(?<from>.*?)\s+WHERE\s+(?<cond>.*?)(?<rest>\s+ORDER\s+BY\s+.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim lstFrom As List(Of String) = m.Groups("from").Value.Split(","c).Select(Function(s) s.Trim()).ToList()
            Dim lstWhere As New List(Of String)
            Dim dicJoin As New Dictionary(Of String, List(Of String))
            For Each strCond As String In Regex.Split(m.Groups("cond").Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                Dim mo As Match = Regex.Match(strCond, "(\w+)\.\w+\s*\(\+\)")
                If mo.Success Then
                    If Not dicJoin.ContainsKey(mo.Groups(1).Value) Then dicJoin(mo.Groups(1).Value) = New List(Of String)
                    dicJoin(mo.Groups(1).Value).Add(Regex.Replace(strCond, "\s*\(\+\)", "").Trim())
                Else
                    lstWhere.Add(strCond.Trim())
                End If
            Next
            Dim strFrom As String = String.Join(", ", lstFrom.Where(Function(s) Not dicJoin.ContainsKey(s.Split(" "c).Last())))
            For Each kv In dicJoin
                strFrom &= " LEFT JOIN " & lstFrom.First(Function(s) s.Split(" "c).Last() = kv.Key) & " ON " & String.Join(" AND ", kv.Value)
            Next
            Return m.Groups("sel").Value & strFrom & " WHERE " & String.Join(" AND ", lstWhere) & m.Groups("rest").Value
        End Function

    End Class

End Namespace
