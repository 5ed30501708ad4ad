' Stand-in for the maker's set master class (the type of gobjSETMF) over the SQLite table SETMF.

Namespace clsSETMF

    Public Class mclsSETMF

        Public Structure Data
            Public mintGYO As Integer
            Public mlngJAN As Long
            Public mdecKOSU As Decimal
            Public mdecDKIN As Decimal
            Public mdecDKINS As Decimal
            Public mdecUKIN As Decimal
            Public mdecUKINS As Decimal
        End Structure

        Public mintKaisya As Integer
        Public mintTenpo As Integer
        Public mlngCd As Long
        Public mudtSETMF() As Data = New Data(0) {}

        ''' <summary>Fills mudtSETMF(1..n) by GYO and returns n, -1 on a database error.</summary>
        Public Function fncGetAll() As Integer
            Try
                Dim lst = fncRead(Of Data)("SELECT * FROM SETMF WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2 ORDER BY GYO", mintKaisya, mintTenpo, mlngCd)
                lst.Insert(0, New Data)
                mudtSETMF = lst.ToArray()
                Return lst.Count - 1
            Catch ex As SqliteException
                Return -1
            End Try
        End Function

    End Class

End Namespace
