Partial Public Module EvalTR

    '''<summary>
    ''' Kiểm tra bảng kê, tiền chi phí phải nhỏ hơn hoặc bằng tiền hóa đơn. Khác với mPa (là lớn hơn hoặc bằng).
    '''
    ''' TotalsAmt: (See TotalTR)
    '''
    ''' TotalsDisp: (See DispTotalTR)
    '''</summary>
    Public Function ElmAmtEval(ByVal trTypeCode As String, ByRef elmTotalsAmt() As Double, ByRef elmTotalsDisp() As Double, ByVal elmCnt As Short) As String
        Dim elmCntMatch As Double = 0
        Dim msg As String = ""

        ' Type codes match in any case. Only one branch runs, so at most one coded message is
        ' returned.
        Select Case UCase(trTypeCode)
            '.Tiền chuyển NH = tiền NH
            Case "CM1"
                ' A difference of up to 1 either way passes, so 100.6 against 100 gives no error.
                If Math.Abs(elmTotalsDisp(1) - elmTotalsDisp(2)) > 1 Then msg = "701^(Chênh lệch=" & elmTotalsDisp(1) - elmTotalsDisp(2) & ");"

            '(GTGT)
            Case "BK3", "BK4"
                'to ensure spending <= tax invoice amt
                If elmTotalsAmt(1) > elmTotalsDisp(2) - elmTotalsAmt(2) Then msg = "702^(Bảng kê chi phí lớn hơn hóa đơn. Tiền hóa đơn=" & elmTotalsDisp(2) - elmTotalsAmt(2) & ");"
            ' Invoice amount is Disp(2) minus Amt(2); with 1100 and 100 it is 1000, so spending of
            ' 1001 fails.
            Case "BK9"                      ' (not GTGT; but grab this code in case they change it)
                'to ensure spending <= tax invoice amt
                If elmTotalsAmt(1) > elmTotalsDisp(2) - elmTotalsAmt(2) Then msg = "702^(Bảng kê chi phí lớn hơn hóa đơn. Tiền hóa đơn=" & elmTotalsDisp(2) - elmTotalsAmt(2) & ");"

            'C:Xác nhận giảm giá (Thuế GTGT); D:Điều chỉnh trị giá thuế  (phải in Giá gốc và thuế GTGT từ hóa đơn)
            Case "411", "IV1"
                If elmTotalsDisp(1) < elmTotalsDisp(2) Then msg = "702.1^(Tiền chiết khấu đang bị lớn hơn tiền hàng. Tiền chiết khấu=" & elmTotalsDisp(3) & ");"

            'CN: Bảng kê chi phí
            Case "CBK"
                'to ensure spending <= tax invoice amt
                If elmTotalsAmt(2) > elmTotalsDisp(1) Then msg = "703^(Bảng kê chi phí lớn hơn hóa đơn. Tiền hóa đơn=" & elmTotalsDisp(1) & ");"

            ' Other type codes are not checked and return an empty message.
            Case Else
        End Select

        ElmAmtEval = msg

    End Function
End Module
