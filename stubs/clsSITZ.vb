' Stand-in for the maker's purchase and return slip class (clsSITZ.ClsSITZ) over the SQLite tables
' SITZT (one row a slip) and SITZM (one row a line or a set part), with the order lines in HAC_M.

Namespace clsSITZ

    Public Class ClsSITZ

        Public Structure Data_Key
            Public intS_DATE As Integer
            Public intTENPO As Integer
            Public intKUBN As Integer
            Public intSIIRE As Integer
            Public intDDATE As Integer
            Public intDENP As Integer
            Public intCYOUAI As Integer
            Public intSEQ As Integer
        End Structure

        Public Structure Data_M
            Public intLine As Integer
            Public intMKUBN As Integer
            Public intGYO As Integer
            Public intBGYO As Integer
            Public lngTANTO As Long
            Public intMAKER As Integer
            Public intBUMON As Integer
            Public lngJAN As Long
            Public intTOKUBAI As Integer
            Public intHAHOU As Integer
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
            Public intZKOSIN As Integer
            Public decDKINN As Decimal
            Public decUKINN As Decimal
            Public decDKEIN As Decimal
            Public decUKEIN As Decimal
            Public intchkDelete As Integer
            Public intERR As Integer
            Public intTAXNO As Integer
            Public decTAXRATE As Decimal
            Public intTAXNO_D As Integer
            Public decTAXRATE_D As Decimal
            Public strHINBAN As String
            Public intCOLONO As Integer
            Public intSIZENO As Integer
            Public intKISETU As Integer
            Public decKKEI As Decimal
            Public decKKEIS As Decimal
            Public decKKEIN As Decimal
            Public decPKEIN As Decimal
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
            Public intMGyo As Integer
            Public strCOLONAME As String
            Public strSIZENAME As String
            Public strHINKUBNNM As String
            Public strKISETUNM As String
            Public strBUMONNM As String
            Public decTAGKOSU As Decimal
            Public intTAG_Flag As Integer
            Public intHINBAN_N As Integer
            Public intCOLOR_N As Integer
            Public intHINBAN_Flag As Integer
            Public strNAME As String
            Public intJAN_Flag As Integer
            Public intSIRTAX As Integer
            Public intLABELNO As Integer
            Public intNDATE As Integer
            Public lngJan_Old As Long
            Public decZKOSU_Old As Decimal
            Public decZDKEI_Old As Decimal
            Public decZUKEI_Old As Decimal
            Public intHSDate As Integer
            Public intHTenpo As Integer
            Public intHSiire As Integer
            Public intHDenp As Integer
            Public intHGyo As Integer
            Public intHSIDate As Integer
            Public intHSIKosu As Integer
            Public intHSIDenp As Integer
            Public intHSIENDDate As Integer
        End Structure

        Public Structure Data_T
            Public intGYO As Integer
            Public lngTANTO As Long
            Public decTKOSU As Decimal
            Public decTDKEI As Decimal
            Public decTDKEIS As Decimal
            Public decTDKEIN As Decimal
            Public decTUKEI As Decimal
            Public decTUKEIS As Decimal
            Public decTUKEIN As Decimal
            Public decSZEI_TAISYO_D As Decimal
            Public decSZEI_TAISYO_U As Decimal
            Public decUZEI_TAISYO_D As Decimal
            Public decUZEI_TAISYO_U As Decimal
            Public decHZEI_TAISYO_D As Decimal
            Public decHZEI_TAISYO_U As Decimal
            Public decNEBIKI As Decimal
            Public decSORYO As Decimal
            Public decTAXKIN As Decimal
            Public intITAK As Integer
            Public decSKEI As Decimal
            Public lngTEGATA As Long
            Public intTEDATE As Integer
            Public decTESURYO As Decimal
            Public lngZAN As Long
            Public strMEMO As String
            Public decTKKEI As Decimal
            Public decTKKEIS As Decimal
            Public decTKKEIN As Decimal
            Public decSZEI_TAISYO_K As Decimal
            Public decTPKEIN As Decimal
            Public decTAXKKIN As Decimal
        End Structure

        Public mudtKey As Data_Key
        Public mudtM() As Data_M = New Data_M(0) {}
        Public mudtMB() As Data_M = New Data_M(0) {}
        Public mudtT As Data_T
        Public mlngTANTO As Long
        Public mintTNMTNO As Integer
        Public mintKaisya As Integer
        Public mstrPGMID As String = ""
        Public mintM_udt_Max As Integer
        Public mintMB_udt_Max As Integer

        Private Shared ReadOnly mdicRenameM As New Dictionary(Of String, String) From {
            {"intLine", "GYO"}, {"intGYO", ""}, {"strCOLONAME", "COLOR"}, {"strSIZENAME", "SSIZE"}}

        ''' <summary>SEQ is numbered within company, processing date, store, supplier and slip date, the key columns the monitor query matches.</summary>
        Public Function FncSITZ_Insert_Syori() As Boolean
            Try
                Using cn = fncOpen(), tx = cn.BeginTransaction()
                    Dim dicKey As New Dictionary(Of String, Object)
                    dicKey("KAISYA") = mintKaisya
                    subAddFields(dicKey, mudtKey)
                    Dim intSEQ As Integer = fncInsertSlip(cn, tx, "SITZ", dicKey, {"KAISYA", "S_DATE", "TENPO", "SIIRE", "DDATE"}, mudtT, mlngTANTO, mintTNMTNO, mstrPGMID,
                        mudtM.Skip(1).Take(mintM_udt_Max).Concat(mudtMB.Skip(1).Take(mintMB_udt_Max)).Cast(Of Object), mdicRenameM)
                    For Each udtM As Data_M In mudtM.Skip(1).Take(mintM_udt_Max).Where(Function(m) m.intHDenp <> 0)
                        Using cmd = cn.CreateCommand()
                            cmd.Transaction = tx
                            cmd.CommandText = "UPDATE HAC_M SET SIKOSU = SIKOSU + @p0, SIENDDATE = CASE WHEN @p1 <> 0 THEN @p1 ELSE SIENDDATE END" &
                                " WHERE KAISYA = @p2 AND S_DATE = @p3 AND TENPO = @p4 AND SIIRE = @p5 AND DENP = @p6 AND GYO = @p7"
                            Dim objPrm() As Object = {udtM.intHSIKosu, udtM.intHSIENDDate, mintKaisya, udtM.intHSDate, udtM.intHTenpo, udtM.intHSiire, udtM.intHDenp, udtM.intHGyo}
                            For p As Integer = 0 To objPrm.Length - 1
                                cmd.Parameters.AddWithValue("@p" & p, objPrm(p))
                            Next
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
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
