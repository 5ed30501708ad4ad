' Stand-in for the maker's order class (clsHACY.ClsHACY) over the SQLite table HAC_M, one row an
' order line.

Namespace clsHACY

    Public Class ClsHACY

        Public Structure Data_Key
            Public intS_DATE As Integer
            Public intTENPO As Integer
            Public intSIIRE As Integer
            Public intDENP As Integer
        End Structure

        Public Structure Data_M
            Public intGYO As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public intTOKUBAI As Integer
            Public intHAHOU As Integer
            Public intITAK As Integer
            Public intTAXKUBN As Integer
            Public decKOSU As Decimal
            Public decSIKOSU As Decimal
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public intNDATE As Integer
            Public intNDATE1 As Integer
            Public intKIKAKCD1 As Integer
            Public intKIKAKCD2 As Integer
            Public intKIKAKCD3 As Integer
            Public intKIKAKCD4 As Integer
            Public intKIKAKCD5 As Integer
            Public intKIKAKCD6 As Integer
            Public intHINKUBN1 As Integer
            Public intHINKUBN2 As Integer
            Public intGENKA As Integer
            Public intPRES As Integer
            Public intMGYO As Integer
            Public intTAXNO As Integer
            Public intTAXNO_D As Integer
        End Structure

        Public mudtKey As Data_Key
        Public mudtM() As Data_M = New Data_M(0) {}

        ''' <summary>Loads the order line for company, store, slip number and JAN into mudtKey and mudtM(1).</summary>
        Public Function fnc発注_get(intKAISYA As Integer, intTENPO As Integer, intDENP As Integer, lngJAN As Long) As Boolean
            Const strSQL As String = "SELECT * FROM HAC_M WHERE KAISYA = @p0 AND TENPO = @p1 AND DENP = @p2 AND JAN = @p3 ORDER BY S_DATE, SIIRE, GYO LIMIT 1"
            Dim lst = fncRead(Of Data_M)(strSQL, intKAISYA, intTENPO, intDENP, lngJAN)
            If lst.Count = 0 Then Return False
            mudtKey = fncRead(Of Data_Key)(strSQL, intKAISYA, intTENPO, intDENP, lngJAN)(0)
            mudtM = New Data_M() {New Data_M, lst(0)}
            Return True
        End Function

    End Class

End Namespace
