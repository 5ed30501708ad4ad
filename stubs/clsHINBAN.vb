' Stand-in for the maker's hinban master class (the type of gobjHinban) over the SQLite table HINBAN.

Namespace clsHINBAN

    Public Class mclsHINBAN

        Public mintKAISYA As Integer
        Public mintMAKER As Integer
        Public mstrHINBAN As String = ""
        Public mstrHINBAN_NM As String = ""

        Public Function Fnc品番_Check() As Boolean
            Dim lst = fncRead(Of Master)("SELECT * FROM HINBAN WHERE KAISYA = @p0 AND MAKER = @p1 AND HINBAN = @p2", mintKAISYA, mintMAKER, mstrHINBAN)
            mstrHINBAN_NM = If(lst.Count = 0, "", lst(0).mstrNM)
            Return lst.Count > 0
        End Function

    End Class

End Namespace
