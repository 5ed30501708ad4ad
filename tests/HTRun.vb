<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A database made from src/schema.sql and tests/masters.sql, an ini and an HT file in a new folder,
''' run through the program's own start.
''' </summary>
Friend Class HTRun

    ''' <summary>
    ''' A fresh folder for each instance under the temp path, made unique by a GUID, so each test
    ''' gets its own database, log, ini and HT file.
    ''' </summary>
    Public ReadOnly strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "h0601ht_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Defaults for the ini; a test may change or add keys before fncRun, because the ini is
    ''' rewritten from this dictionary on every run.
    ''' </summary>
    Public ReadOnly dicIni As New Dictionary(Of String, String) From {{"会社", "1"}, {"端末", "1"}, {"DataKeta", "60"}}
    Public strOut As String = ""

    Public Sub New(Optional strSQL As String = "")
        IO.Directory.CreateDirectory(strDir)
        dicIni("ConnectionString") = "Data Source=" & IO.Path.Combine(strDir, "t.db")
        dicIni("LogFile") = IO.Path.Combine(strDir, "t.log")
        Using cn As New SqliteConnection(dicIni("ConnectionString")), cmd = cn.CreateCommand()
            cn.Open()
            ' Schema, masters and the caller's extra SQL run as one batch, so a test can rename a
            ' table or add a trigger to make a later step of the program fail.
            cmd.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")) &
                IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "masters.sql")) & strSQL
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public ReadOnly Property strHTFile As String
        Get
            Return IO.Path.Combine(strDir, "ht.csv")
        End Get
    End Property

    ''' <summary>A record: type, store, slip, JAN, quantity, supplier, chouai, cost, price.</summary>
    Public Shared Function fncLine(strType As String, strJAN As String, strKOSU As String, Optional strDENP As String = "501",
                                   Optional strSIIRE As String = "100", Optional strCYOUAI As String = "100",
                                   Optional strDKIN As String = "", Optional strUKIN As String = "") As String
        ' Fourteen comma-separated fields with the store fixed at 10; an empty strDKIN or strUKIN
        ' leaves the cost or price field blank.
        Return String.Join(",", strType, "10", "", strDENP, strJAN, strKOSU, "261215", "", "7", strSIIRE, strCYOUAI, strDKIN, strUKIN, "")
    End Function

    Public Function fncRun(strKubun As String, ParamArray strLines() As String) As Integer
        IO.File.WriteAllLines(IO.Path.Combine(strDir, "t.ini"), {"[H0601HT]"}.Concat(dicIni.Select(Function(kv) kv.Key & "=" & kv.Value)))
        ' With no lines the previous HT file stays as the program left it, so a second run sees
        ' the marks the first run wrote.
        If strLines.Length > 0 Then IO.File.WriteAllLines(strHTFile, strLines)
        Dim sw As New IO.StringWriter
        Dim objOut As IO.TextWriter = Console.Out
        ' Console output is captured into strOut and restored in Finally even if fncMain throws;
        ' this process-wide swap is why the assembly turns off parallel tests.
        Console.SetOut(sw)
        Try
            Return modH0601MT.fncMain({strKubun, strHTFile}, IO.Path.Combine(strDir, "t.ini"))
        Finally
            Console.SetOut(objOut)
            strOut = sw.ToString()
        End Try
    End Function

    Public Function fncRows(strSQL As String) As List(Of Object())
        Dim lst As New List(Of Object())
        Using cn As New SqliteConnection(dicIni("ConnectionString")), cmd = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = strSQL
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim obj(rd.FieldCount - 1) As Object
                    rd.GetValues(obj)
                    lst.Add(obj)
                End While
            End Using
        End Using
        Return lst
    End Function

    ''' <summary>The first row's values joined by "|".</summary>
    Public Function fncRow(strSQL As String) As String
        Dim lst = fncRows(strSQL)
        Return If(lst.Count = 0, "", String.Join("|", lst(0)))
    End Function

    Public Function fncFlags() As String
        ' One character for each record: C where the line ends in ",C", else -, so "C--" means
        ' only the first of three records was marked.
        Return String.Concat(IO.File.ReadAllLines(strHTFile).Select(Function(s) If(s.EndsWith(",C"), "C", "-")))
    End Function

End Class
