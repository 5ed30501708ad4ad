' Stand-in for the maker's department master class (clsBUMON.mclsBUMON) over the SQLite table BUMON.

Namespace clsBUMON

    Public Class mclsBUMON

        Public Structure Data
            Public mintKAISYA As Integer
            Public mintCD As Integer
            Public mintSIRTAX As Integer
        End Structure

        Public mudtBUMON() As Data = New Data(0) {}

        Public mintKaisya As Integer
        Public mintCd As Integer
        Public mstrBumon_Name As String = ""

        Public Function fnc部門_get() As Boolean
            Dim udtKey As Data = mudtBUMON(0)
            Dim lst = fncRead(Of Data)("SELECT * FROM BUMON WHERE KAISYA = @p0 AND CD = @p1", udtKey.mintKAISYA, udtKey.mintCD)
            mudtBUMON(0) = If(lst.Count = 0, New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintCD = udtKey.mintCD}, lst(0))
            Return lst.Count > 0
        End Function

        Public Function fncBumon_Check() As Boolean
            Dim lst = fncRead(Of Master)("SELECT * FROM BUMON WHERE KAISYA = @p0 AND CD = @p1", mintKaisya, mintCd)
            mstrBumon_Name = If(lst.Count = 0, "", lst(0).mstrNM)
            Return lst.Count > 0
        End Function

    End Class

End Namespace
