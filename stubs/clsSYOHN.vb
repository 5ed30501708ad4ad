' Stand-in for the maker's product master class (clsSYOHN.mclsSYOHN) over the SQLite table SYOHN.

Namespace clsSYOHN

    Public Class mclsSYOHN

        Public Structure Data
            Public mintKAISYA As Integer
            Public mintTENPO As Integer
            Public mlngCD As Long
            Public mstrNM As String
            Public mintSETKUB As Integer
            Public mintSIIRE As Integer
            Public mintMAKER As Integer
            Public mintBUMON As Integer
            Public mintITAK As Integer
            Public mintSIRTAX As Integer
            Public mdecDKIN As Decimal
            Public mdecDKINS As Decimal
            Public mdecUKIN As Decimal
            Public mdecUKINS As Decimal
            Public mstrHINBAN As String
            Public mintCOLONO As Integer
            Public mintSIZENO As Integer
            Public mintKISETU As Integer
            Public mintKIKAKCD1 As Integer
            Public mintKIKAKCD2 As Integer
            Public mintKIKAKCD3 As Integer
            Public mintKIKAKCD4 As Integer
            Public mintKIKAKCD5 As Integer
            Public mintKIKAKCD6 As Integer
            Public mintHINKUBN1 As Integer
            Public mintHINKUBN2 As Integer
            Public mintGENKA As Integer
            Public mintPRES As Integer
            Public mstrCOLOR As String
            Public mstrSSIZE As String
            Public mintHINBAN_N As Integer
            Public mintCOLOR_N As Integer
            Public EffectiveTaxNo1 As Integer
            Public EffectiveTaxNoD As Integer
        End Structure

        Public mudtSYOHN() As Data = New Data(0) {}

        Public mintKaisya As Integer
        Public mintTenpo As Integer
        Public mlngCd As Long
        Public mstrSyohn_Name As String = ""

        Public Sub sub商品_Clear_All()
            mudtSYOHN = New Data(0) {}
        End Sub

        Public Function fnc商品_get() As Boolean
            Dim udtKey As Data = mudtSYOHN(0)
            Dim lst = fncRead(Of Data)("SELECT * FROM SYOHN WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2", udtKey.mintKAISYA, udtKey.mintTENPO, udtKey.mlngCD)
            If lst.Count = 0 Then
                mudtSYOHN(0) = New Data With {.mintKAISYA = udtKey.mintKAISYA, .mintTENPO = udtKey.mintTENPO, .mlngCD = udtKey.mlngCD}
                Return False
            End If
            mudtSYOHN(0) = lst(0)
            Return True
        End Function

        Public Function fncSyohn_Check() As Boolean
            Dim lst = fncRead(Of Data)("SELECT * FROM SYOHN WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2", mintKaisya, mintTenpo, mlngCd)
            mstrSyohn_Name = If(lst.Count = 0, "", lst(0).mstrNM)
            Return lst.Count > 0
        End Function

    End Class

End Namespace
