' Stand-in for the maker's maker master class (the type of gobjMaker) over the SQLite table MAKER.

Namespace clsMAKER

    Public Class mclsMAKER

        Public mintKaisya As Integer
        Public mintCd As Integer
        Public mstrMaker_Name As String = ""

        Public Function fncMaker_Check() As Boolean
            Dim lst = fncRead(Of Master)("SELECT * FROM MAKER WHERE KAISYA = @p0 AND CD = @p1", mintKaisya, mintCd)
            mstrMaker_Name = If(lst.Count = 0, "", lst(0).mstrNM)
            Return lst.Count > 0
        End Function

    End Class

End Namespace
