''' <summary>
''' 端数処理、税込・税抜額、バイト数での切り詰め。
''' </summary>
Module modMyTool

    Private ReadOnly mencSJIS As Text.Encoding = fncGetSJIS()

    Private Function fncGetSJIS() As Text.Encoding
        ' Shift_JIS is only available on .NET after the code-pages provider is registered, so this
        ' runs once when the module is first used.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Return Text.Encoding.GetEncoding("shift_jis")
    End Function

    ''' <summary>intCode 0:切捨て 1:四捨五入 2:切上げ(0から遠い方へ)</summary>
    Public Function fncRound(decValue As Decimal, intKeta As Integer, intCode As Integer) As Decimal
        Dim decBai As Decimal = CDec(10 ^ intKeta)
        Select Case intCode
            Case 1
                Return Math.Round(decValue, intKeta, MidpointRounding.AwayFromZero)
            Case 2
                ' Rounds away from zero by taking the ceiling of the magnitude, e.g. -2.31 with
                ' intKeta 1 becomes -2.4.
                Return Math.Sign(decValue) * Math.Ceiling(Math.Abs(decValue) * decBai) / decBai
            Case Else
                ' Code 0 and any unlisted code truncate toward zero, e.g. 2.79 becomes 2.7 and
                ' -2.79 becomes -2.7 with intKeta 1.
                Return Math.Truncate(decValue * decBai) / decBai
        End Select
    End Function

    Public Function fncGet税込額(decValue As Decimal, intCode As Integer, udtSYOHN As clsSYOHN.mclsSYOHN.Data, udtTaxNo As TaxNo, intDate As Integer) As Decimal
        Return fncRound(decValue * (100 + GetTaxRate(udtTaxNo, udtSYOHN, intDate)) / 100, 0, intCode)
    End Function

    Public Function fncGet税抜額(decValue As Decimal, intCode As Integer, udtSYOHN As clsSYOHN.mclsSYOHN.Data, udtTaxNo As TaxNo, intDate As Integer) As Decimal
        ' Reverse of fncGet税込額: 1100 at 10% gives 1000, and 1000 at 8% gives 925.93, which is 925
        ' when truncated.
        Return fncRound(decValue * 100 / (100 + GetTaxRate(udtTaxNo, udtSYOHN, intDate)), 0, intCode)
    End Function

    ''' <summary>Shift_JISでintSizeバイト以内に切り詰める。全角文字を半分に切らない。</summary>
    Public Function fncTrimByteSize(strValue As String, intSize As Integer) As String
        Dim strRet As String = ""
        For Each chr As Char In If(strValue, "")
            ' Stops at the first character that would push the byte count past intSize, e.g.
            ' "ABアイ" with 5 gives "ABア" (1+1+2 bytes); Nothing gives "".
            If mencSJIS.GetByteCount(strRet & chr) > intSize Then Exit For
            strRet &= chr
        Next
        Return strRet
    End Function

End Module
