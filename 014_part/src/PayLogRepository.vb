' Writes status changes to rows of the Paylog table through an open ADODB connection. Each public
' method builds parameterised SQL and hands it to ExecuteCommand, which binds the values to the ?
' markers in the order given. Several methods send more than one statement in a single batch and
' split rows by the T column. Rows with T = 9 (TransType.POINT) are rewritten or cloned into
' voucher and reward rows. Every public method catches and discards exceptions, so it returns
' normally whether or not the update ran.
Imports ADODB

Public Module PayLogRepository
    ''' <summary>
    ''' String codes for the T column. POINT ("9") is the value the batch statements below hard-code
    ''' as T = 9, and VOUCHER_APP ("8") is the '8' that point rows are rewritten to.
    ''' </summary>
    Public Class TransType
        Public Const TM As String = "1"
        Public Const THE As String = "2"
        Public Const APP_SCAN_QR_IN_POS As String = "3"
        Public Const POS_SCAN_QR_IN_APP As String = "4"
        Public Const TH As String = "5"
        Public Const VOUCHER As String = "6"

        Public Const REFID As String = "7"
        Public Const POINT As String = "9"

        Public Const VOUCHER_APP As String = "8"

        Public Const TM_POINT As String = "19"
        Public Const THE_POINT As String = "29"

        Public Const APP_SCAN_QR_POINT As String = "39"
        Public Const POS_SCAN_QR_POINT As String = "49"

        Public Const TK_LIEN_KET As String = "21"
        Public Const VI_DIEN_TU As String = "22"
    End Class

    ''' <summary>
    ''' Binds values by position only: every parameter is unnamed, so the order of values must match
    ''' the order of ? markers across all statements in sql. A Nothing value is sent as DB NULL. An
    ''' empty string gets size 1, because the size may not be zero.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal conn As ADODB.Connection, ByVal sql As String, ByRef recordsAffected As Integer, ByVal ParamArray values() As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = conn
        cmd.CommandType = CommandTypeEnum.adCmdText
        cmd.CommandText = sql
        For Each value As String In values
            If value Is Nothing Then
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1, DBNull.Value))
            Else
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, value.Length), value))
            End If
        Next
        Dim affected As Object = Nothing
        ' The value -1 passes no specific command option. The out argument receives the
        ' affected-row count, or stays Nothing, which becomes 0.
        cmd.Execute(affected, , -1)
        recordsAffected = If(affected Is Nothing, 0, CInt(affected))
    End Sub

    Public Sub UpdatePayState(ByRef conn As ADODB.Connection, ByVal payState As String, ByVal txnId As String, Optional ByVal paymentType As String = "")
        Dim sql As String = ""
        Dim RecordsAffected As Integer
        Try
            sql = "Update Paylog set PayState = ? where Txnid = ?"
            ' Without a paymentType, every row with this Txnid is updated whatever its T.
            If Not String.IsNullOrEmpty(paymentType) Then
                sql &= " And T = ?"
                ExecuteCommand(conn, sql, RecordsAffected, payState, txnId, paymentType)
            Else
                ExecuteCommand(conn, sql, RecordsAffected, payState, txnId)
            End If
        Catch ex As Exception

        Finally
        End Try
    End Sub

    Public Sub UpdateSendBritetorState(ByRef conn As ADODB.Connection, ByVal state As String, ByVal msg As String, ByVal txnId As String)
        Dim sql As String = ""
        Dim RecordsAffected As Integer
        Try
            sql = "Update Paylog set SendBritetorStatus = ?, SendBritetorMsg = ? where Txnid = ?"
            ' An empty or null msg is stored as NULL rather than as an empty string.
            ExecuteCommand(conn, sql, RecordsAffected, state, If(String.IsNullOrEmpty(msg), Nothing, msg), txnId)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Sub UpdateSendBritetorStateAndPointType(ByRef conn As ADODB.Connection, ByVal state As String, ByVal msg As String, ByVal trPointType As String, ByVal txnId As String, Optional ByVal paymentType As String = "")
        Dim sql As New Text.StringBuilder
        Dim RecordsAffected As Integer
        Try
            Dim msgValue As String = If(String.IsNullOrEmpty(msg), Nothing, msg)
            ' Runs as one batch. Rows that are not point rows only get the send status. The second
            ' statement also marks T = 9 rows paid ('00') and sets their TrType.
            sql.Append("Update Paylog set SendBritetorStatus = ?, SendBritetorMsg = ? where Txnid = ? And T <> 9;")
            If Not String.IsNullOrEmpty(paymentType) Then
                sql.Append("Update Paylog set SendBritetorStatus = ?, SendBritetorMsg = ?, PayState = '00', TrType = ?, T = ? where Txnid = ? And T = 9;")
                ' The values follow marker order across both statements: state, msg and txnId for
                ' the first, then state, msg, trPointType, paymentType and txnId.
                ExecuteCommand(conn, sql.ToString, RecordsAffected, state, msgValue, txnId, state, msgValue, trPointType, paymentType, txnId)
            Else
                sql.Append("Update Paylog set SendBritetorStatus = ?, SendBritetorMsg = ?, PayState = '00', TrType = ? where Txnid = ? And T = 9;")
                ExecuteCommand(conn, sql.ToString, RecordsAffected, state, msgValue, txnId, state, msgValue, trPointType, txnId)
            End If
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Sub UpdateSendBritetorStateAndClonePointType(ByRef conn As ADODB.Connection, ByVal state As String, ByVal msg As String, ByVal voucherPoint As Decimal, ByVal voucherQty As Decimal, ByVal rewardPoint As Decimal, ByVal rewardQty As Decimal, ByVal txnId As String)
        Dim sql As New Text.StringBuilder
        Dim RecordsAffected As Integer
        Try
            Dim msgValue As String = If(String.IsNullOrEmpty(msg), Nothing, msg)
            ' Statement order matters. The second statement turns the point row into a T = '8' row
            ' with TrType 416 and the voucher amounts. For example, voucherQty 2 and voucherPoint
            ' 100 give payQty 2 and PayAmt 100. The third statement then copies that T = 8 row as
            ' a reward row with TrType 701, so it can find a row to copy only after the second has
            ' run.
            sql.Append("UPDATE Paylog SET SendBritetorStatus = ?, SendBritetorMsg = ? WHERE Txnid = ? AND T <> 9;")
            sql.Append(String.Format("UPDATE Paylog SET SendBritetorStatus = ?, SendBritetorMsg = ?, T = '{0}', TrType = '416', payQty = {1}, PayAmt = {2}, PayState = '00' WHERE Txnid = ? AND T = 9;", "8", voucherQty, voucherPoint))
            ' TOP 1 inserts a single reward row even if several T = 8 rows share the Txnid. The
            ' copy keeps the source row's T value and takes the send status from the bound values.
            sql.Append(String.Format("INSERT INTO PayLog (POSId, WSId, productid, pumpid, TxnId, PayAmt, PayQty, PayPrice, PumpTranType, TrType, SysU, CustCode, ResultType, SysD, T, licenseid, CardNumber, PayRequestId, Terminalid, MerchantId, OrderCode, OrderId, TaxNumber, PLXIDType, var5, CreditCust, PayInfo, SendBritetorStatus, SendBritetorMsg, PayState) " +
            "SELECT TOP 1 POSId, WSId, productid, pumpid, TxnId, {0}, {1}, PayPrice, PumpTranType, '701', SysU, CustCode, ResultType, SysD, T, licenseid, CardNumber, PayRequestId, Terminalid, MerchantId, OrderCode, OrderId, TaxNumber, PLXIDType, var5, CreditCust, PayInfo, ?, ?, '00' " +
            "FROM Paylog WHERE Txnid = ? AND T = {2};", rewardPoint, rewardQty, "8"))
            ' Nine values, three for each statement, each set in the order state, msg, txnId.
            ExecuteCommand(conn, sql.ToString, RecordsAffected, state, msgValue, txnId, state, msgValue, txnId, state, msgValue, txnId)
        Catch ex As Exception
        Finally
        End Try
    End Sub


    Public Sub UpdateSendAppNotifyState(ByRef conn As ADODB.Connection, ByVal state As String, ByVal txnId As String)
        Dim sql As String = ""
        Dim RecordsAffected As Integer
        Try
            sql = "UPDATE Paylog SET SendNotifyStatus = ? WHERE Txnid = ?"
            ExecuteCommand(conn, sql, RecordsAffected, state, txnId)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A trType of '416' or '701' selects the voucher row or the reward row written by
    ''' UpdateSendBritetorStateAndClonePointType.
    ''' </summary>
    Public Sub UpdateZaltalioRefToPaylog(ByRef conn As ADODB.Connection, ByVal refCode As String, ByVal batch As String, ByVal txnid As String, ByVal trType As String)
        Dim sql As String = ""
        Dim RecordsAffected As Integer
        Try
            ' refCode goes to EINV and batch goes to ZaltalioRef. The TrType filter means split
            ' voucher and reward rows are updated separately.
            sql = "UPDATE Paylog SET EINV = ?, ZaltalioRef = ? WHERE Txnid = ? AND TrType = ?;"
            ExecuteCommand(conn, sql, RecordsAffected, refCode, batch, txnid, trType)
        Catch ex As Exception
        Finally
        End Try
    End Sub
End Module
