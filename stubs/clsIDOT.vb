' Stand-in for the maker's movement slip class (clsIDOT.ClsIDOT, the type of gobjIDOTZ) over the
' SQLite tables IDOTZT (one row a slip) and IDOTZM (one row a line or a set part).

Namespace clsIDOT

    Public Class ClsIDOT

        Public Structure Data_Key
            Public intKAISYA As Integer
            Public intS_DATE As Integer
            Public intTENPO As Integer
            Public intATEN As Integer
            Public intKUBN As Integer
            Public intDDATE As Integer
            Public intDENP As Integer
            Public intSEQ As Integer
        End Structure

        Public Structure Data_M
            Public intLine As Integer
            Public intMKUBN As Integer
            Public intGYO As Integer
            Public intBGYO As Integer
            Public lngTANTO As Long
            Public intSIIRE As Integer
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public intABUMON As Integer
            Public lngJAN As Long
            Public intITAK As Integer
            Public intTAXKUBN As Integer
            Public decKOSU As Decimal
            Public decDKIN As Decimal
            Public decDKINS As Decimal
            Public decUKIN As Decimal
            Public decUKINS As Decimal
            Public decDKEI As Decimal
            Public decDKEIS As Decimal
            Public decUKEI As Decimal
            Public decUKEIS As Decimal
            Public intFRKUBN As Integer
            Public intSKUBN As Integer
            Public strMEMO As String
            Public intZKOSIN As Integer
            Public intNDATE As Integer
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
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
            Public strNAME As String
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public strBUMONNM As String
            Public strKISETUNM As String
            Public strHINKUBNNM As String
            Public intSIRTAX As Integer
            Public intHINBAN_N As Integer
            Public intCOLOR_N As Integer
            Public intJAN_Out_Flag As Integer
            Public intJAN_In_Flag As Integer
            Public intERR As Integer
            Public intTAXNO As Integer
            Public decTAXRATE As Decimal
            Public intTAXNO_D As Integer
            Public decTAXRATE_D As Decimal
        End Structure

        Public mudtKey As Data_Key
        Public mudtM() As Data_M = New Data_M(0) {}
        Public mudtMB() As Data_M = New Data_M(0) {}
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mintKaisya As Integer
        Public mstrPGMID As String = ""
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer

        Public Function FncIdotz_Insert_Syori() As Boolean
            Try
                Using cn = fncOpen(), tx = cn.BeginTransaction()
                    Dim dicKey As New Dictionary(Of String, Object)
                    subAddFields(dicKey, mudtKey)
                    dicKey.Remove("SEQ")
                    Dim intSEQ As Integer = fncInsertSlip(cn, tx, "IDOTZ", dicKey, dicKey.Keys.ToArray(), Nothing, mlngTANTO, mintTNMTNO, mstrPGMID,
                        mudtM.Skip(1).Take(mintM_udt_Max).Concat(mudtMB.Skip(1).Take(mintMB_udt_Max)).Cast(Of Object))
                    tx.Commit()
                    mudtKey.intSEQ = intSEQ
                End Using
                Return True
            Catch ex As SqliteException
                Return False
            End Try
        End Function

    End Class

End Namespace
