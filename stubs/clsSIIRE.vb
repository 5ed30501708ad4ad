' Stand-in for the maker's supplier master class (clsSIIRE.mclsSIIRE) over the SQLite table SIIRE.

Namespace clsSIIRE

    Public Class mclsSIIRE

        Public Structure Data
            Public mintKAISYA As Integer
            Public mintCD As Integer
            Public mintTAXCOMP As Integer
            Public mintTAXKUBN As Integer
            Public mintDKEI_COMP As Integer
            Public mintUKEI_COMP As Integer
            Public mintCYOUAI As Integer
            Public mintSOUGAKU As Integer
            Public mintHAHOU As Integer
        End Structure

        Public mudtSIIRE() As Data = New Data(0) {}

        Public Function fnc仕入先_get() As Boolean
            Dim udtKey As Data = mudtSIIRE(0)
            Dim lst = fncRead(Of Data)("SELECT * FROM SIIRE WHERE KAISYA = @p0 AND CD = @p1", udtKey.mintKAISYA, udtKey.mintCD)
            mudtSIIRE(0) = If(lst.Count = 0, New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintCD = udtKey.mintCD}, lst(0))
            Return lst.Count > 0
        End Function

    End Class

End Namespace
