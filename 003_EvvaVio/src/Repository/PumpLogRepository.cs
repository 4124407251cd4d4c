/*
 * Tracks fuel-pump transactions through their payment life cycle. Most Agas-side methods read the
 * schema name, and some the pump-id column, from configuration. Each method opens its own
 * connection through DapperContext and runs its SQL with Dapper; receipt, sale and price lookups
 * use the Zaltalio connection instead. A PayLog row keyed by TxnId carries a transaction's payment
 * state. InsertPayLog writes a pending T = 3 row with no PayState, which the GetPumpLogs overloads
 * still list; UpdatePaymentStatus then sets PayState '00' and the real type; UpdatePayLog stamps
 * EINV, after which GetPumpLogDetail no longer returns the row. All three insert methods first
 * call IsPaymentExists, so a repeated call for the same TxnId adds no second row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EvvaVio.Config;
using EvvaVio.Context;
using EvvaVio.Enums;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using EvvaVio.Repository.Interface;

namespace EvvaVio.Repository
{
    /// <summary>
    /// Repository for the pump side of payments. It reads UnitLog rows joined to PayLog from the
    /// Agas connection and writes PayLog rows there. It reads receipt, sale and price data from the
    /// Zaltalio connection. Schema and pump-id column names come from configuration and are spliced
    /// into the SQL text, so they must be plain identifiers.
    /// </summary>
    public class PumpLogRepository : IPumpLogRepository
    {
        /// <summary>
        /// Only source of connections; every method opens its own connection from it inside a using
        /// block, so no connection is shared between calls.
        /// </summary>
        private readonly DapperContext _dapperContext;

        public PumpLogRepository(DapperContext dapperContext)
        {
            _dapperContext = dapperContext;
        }

        /// <summary>
        /// Lists unpaid pump logs since startTime, newest ayDate first. A UnitLog row qualifies
        /// when it has flag 1, a non-empty product code, a non-zero txnid and wsid, and either no
        /// PayLog row or only a pending one (T = 3 with PayState NULL, as InsertPayLog writes). A
        /// pending T = 3 is reported as PaymentType 0, so such rows look unpaid to callers.
        /// </summary>
        public async Task<List<PumpLog>> GetPumpLogs(long startTime)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var pumpIdCol = Container.GetConfiguration<string>("PUMP_ID_UNITLOG");
            // COALESCE(..., 0) makes a NULL txnid or wsid fail the '<> 0' test just like a zero
            // one; in the output a NULL ProductCode becomes '0' and a NULL Time becomes 0.
            var sql = $@"select u.I as PumpLogId, 
								  u.Amount, 
								  COALESCE(u.ProductCode, '0') ProductCode, 
								  u.Volume, 
								  u.SalePrice, 
								  COALESCE(u.Time, 0) LogTime, 
								  u.workPeriodId, 
								  u.txnid, 
								  u.StartTime,
								  u.{pumpIdCol} PumpId, 
								  case WHEN p.paystate is not null then 2 else 0 end as PaymentState,
								  case when p.T = 3 and p.PayState is null then 0 else p.T end as PaymentType,
								  u.WsId as WorkShiftId,
								  p.CustCode as BritetorId,
								  p.SendBritetorStatus as IsAccumulatedPoint,
								  p.TaxNumber as TaxCode,
								  p.PayRefNo as FtCode, 
								  p.QrCode,
								  u.wsCode as WorkShiftCode,
								  p.AccountNumber as AccountNumber
						   from {schema}.UnitLog u
						   LEFT JOIN {schema}.PayLog p on p.TxnId = u.TxnId
						   Where u.ProductCode <> '' and u.ayDate >= @startTime
						   and u.flag = 1 
						   and (p.T is null or (p.T = 3 and p.PayState is null))
						   and COALESCE(u.txnid, 0) <> 0 
						   and COALESCE(u.wsid, 0) <> 0 
						   Order by u.Aydate desc";
            // startTime is compared with u.ayDate, so it has to be in the same units as that
            // column.
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryAsync<PumpLog>(sql, new
                {
                    startTime
                });
                return result.ToList();
            }
        }

        /// <summary>
        /// Finds the quota payment (T = 5) of one transaction. Because the WHERE clause tests P.T =
        /// 5 on the joined PayLog, UnitLog rows without a matching PayLog drop out. A txnId with no
        /// T = 5 row therefore yields null. When several rows match, the one with the latest ayDate
        /// is returned.
        /// </summary>
        public async Task<PumpLog?> GetPumpLogByTxnId(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var pumpIdCol = Container.GetConfiguration<string>("PUMP_ID_UNITLOG");
            // Beyond the list columns, this select adds the calculated amount, the paid price, the
            // credit customer, the license plate and the discount fields. NULL discounts are read
            // as 0, and the raw T is returned for BuildDiscounts.
            var sql = $@"select u.I as PumpLogId, 
								  u.Amount, 
    							  p.CalAmt AmountCal,
								  COALESCE(u.ProductCode, '0') ProductCode, 
								  u.Volume, 
								  u.SalePrice, 
								  p.PayPrice PriceDiscount,
								  COALESCE(u.Time, 0) LogTime, 
								  u.workPeriodId, 
								  u.txnid, 
								  u.StartTime,
								  u.{pumpIdCol} PumpId, 
								  case WHEN p.paystate is not null then 2 else 0 end as PaymentState,
								  case when p.T = 3 and p.PayState is null then 0 else p.T end as PaymentType,
								  u.WsId as WorkShiftId,
								  p.CustCode as BritetorId,
								  p.SendBritetorStatus as IsAccumulatedPoint,
								  p.TaxNumber as TaxCode,
								  p.PayRefNo as FtCode, 
								  p.QrCode,
								  u.wsCode as WorkShiftCode,
								  p.CreditCust CreditCustId,
								  p.AccountNumber as AccountNumber,
								  p.licenseid LicensePlate,
								  COALESCE(p.DiscountAmt, 0) DiscountAmt,
								  COALESCE(p.DiscountValue, 0) DiscountValue,
								  p.T PaymentTypeRaw
						   from {schema}.UnitLog u
						   LEFT JOIN {schema}.PayLog p on p.TxnId = u.TxnId
						   Where u.ProductCode <> ''
						   and u.flag = 1 
						   and P.T = 5 and u.TxnId = @txnId
						   and COALESCE(u.txnid, 0) <> 0 
						   and COALESCE(u.wsid, 0) <> 0 
						   Order by u.Aydate desc";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<PumpLog>(sql, new
                {
                    txnId
                });
                // Null when nothing matched, so BuildDiscounts only runs on a real row.
                if (result == null)
                {
                    return null;
                }
                // The stored discount value, discount amount and raw payment type are passed to
                // BuildDiscounts on the row itself before it is returned.
                result.BuildDiscounts(result.DiscountValue, result.DiscountAmt, result.PaymentTypeRaw);
                return result;
            }
        }

        /// <summary>
        /// The controller's log of a preset transaction, once the pump has ended it: the UnitLog row
        /// with that txnId, whatever its payment.
        /// </summary>
        public async Task<PumpLog?> GetPresetPumpLog(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var pumpIdCol = Container.GetConfiguration<string>("PUMP_ID_UNITLOG");
            // This query has no PayLog join and no product, txnid or wsid filters. Any flag-1
            // UnitLog row with the txnId qualifies, and payment fields stay at their defaults in
            // the result.
            var sql = $@"select u.I as PumpLogId, u.Amount, COALESCE(u.ProductCode, '0') ProductCode, u.Volume, u.SalePrice,
                                  COALESCE(u.Time, 0) LogTime, u.workPeriodId, u.txnid, u.StartTime, u.{pumpIdCol} PumpId,
                                  u.WsId as WorkShiftId, u.wsCode as WorkShiftCode
                           from {schema}.UnitLog u
                           Where u.TxnId = @txnId and u.flag = 1";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                // Null while no flag-1 row exists for the txnId. With several matches the first
                // row returned is used, since no ORDER BY is given.
                return await connection.QueryFirstOrDefaultAsync<PumpLog>(sql, new { txnId });
            }
        }

        /// <summary>
        /// Lists up to maxLog pump logs of one work shift, newest first. By default it returns rows
        /// with no payment or only a pending T = 3 one, matched on UnitLog's WScode. With
        /// isHistoryQuota it returns T = 5 rows of this terminalId, matched on PayLog's WsId
        /// instead. InsertPayLogWithQuotaTransaction fills WsId with the shift's 'code-no' text, so
        /// the id passed here must be in that form.
        /// </summary>
        public async Task<List<PumpLog>> GetPumpLogs(long startTime, int maxLog, string workShiftId, bool isHistoryQuota = false, string terminalId = "")
        {
            var condition = !isHistoryQuota
                ? "(p.T is null or (p.T = 3 and p.PayState is null)) and u.WScode = @workShiftId"
                : "p.T = 5 and p.terminalId = @terminalId and p.WsId = @workShiftId";
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var pumpIdCol = Container.GetConfiguration<string>("PUMP_ID_UNITLOG");
            // maxLog, an int, is formatted into TOP, and the limit applies after the ordering.
            // Example: maxLog 20 with 35 qualifying rows returns the 20 with the latest ayDate.
            var sql = $@"select top {maxLog} u.I as PumpLogId, 
								  u.Amount, 
    							  p.CalAmt AmountCal,
								  COALESCE(u.ProductCode, '0') ProductCode, 
								  u.Volume, 
								  u.SalePrice, 
								  p.PayPrice PriceDiscount,
								  COALESCE(u.Time, 0) LogTime, 
								  u.workPeriodId, 
								  u.txnid, 
								  u.StartTime,
								  u.{pumpIdCol} PumpId, 
								  case WHEN p.paystate is not null then 2 else 0 end as PaymentState,
								  case when p.T = 3 and p.PayState is null then 0 else p.T end as PaymentType,
								  u.WsId as WorkShiftId,
								  p.CustCode as BritetorId,
								  p.SendBritetorStatus as IsAccumulatedPoint,
								  p.TaxNumber as TaxCode,
								  p.PayRefNo as FtCode, 
								  p.QrCode,
								  u.wsCode as WorkShiftCode,
								  p.CreditCust CreditCustId,
								  p.AccountNumber as AccountNumber,
								  p.licenseid LicensePlate
						   from {schema}.UnitLog u
						   LEFT JOIN {schema}.PayLog p on p.TxnId = u.TxnId
						   Where u.ProductCode <> '' and u.ayDate >= @startTime
						   and u.flag = 1 
						   and {condition}
						   and COALESCE(u.txnid, 0) <> 0 
						   and COALESCE(u.wsid, 0) <> 0 
						   Order by u.Aydate desc";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                // Both parameters are always bound; the default condition uses only workShiftId,
                // the history one uses both. A null argument becomes an empty string, which
                // matches no non-empty column value.
                var result = await connection.QueryAsync<PumpLog>(sql, new
                {
                    startTime,
                    workShiftId = workShiftId ?? string.Empty,
                    terminalId = terminalId ?? string.Empty
                });
                return result.ToList();
            }
        }

        /// <summary>
        /// Returns the largest IdInc in UnitLog of the CHXD schema, which is written in the SQL
        /// text rather than read from AGAS_SCHEMA.
        /// </summary>
        public async Task<long> GetMaxIdPumpLogs()
        {
            var sql = $@"select max(IdInc)
								   from CHXD.UnitLog u";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<long>(sql);
                return result;
            }
        }

        /// <summary>
        /// Reports receipt state for each given txnid. SaleLog rows are joined to the T2011 record
        /// with ET = 3 whose B equals ZaltalioRefId. Status is 2 when that record's u4 is 0 and 1
        /// otherwise, including when no T2011 row joins, because a NULL u4 fails the '= 0' test.
        /// Txnids still in SaleLog_Prepare are then appended with status Hold, so a txnid present
        /// in both tables appears twice.
        /// </summary>
        public async Task<List<ExportReceiptInfo>> GetReceiptStatusInPumpTnxIds(List<string> txnId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                // Dapper expands 'In @txnId' into one parameter per list element.
                var result = await connection.QueryAsync<ExportReceiptInfo>(@"Select txnid, case when t.u4 = 0 then 2 else 1 end status, 
       									t.i11 InvoiceCode, 
       									t.i12 InvoiceNumber,
       									t.i13 CustomerName,
       									t.i14 TaxNumber,
       									t.i15 CustomerAddress,
       									t.i16 CustomerPhone,
       									t.i17 CustomerEmail,
       									t.B Batch,
       									t.N TrName,
       									t.SrcId,
       									t.I
								   From SaleLog s
								   Left join T2011 t on s.ZaltalioRefId = t.B and ET = 3
								   Where txnid In @txnId", new { @txnId = txnId });
                // Runs on the same connection, after the first query has completed.
                var holdItems = await connection.QueryAsync<string>(@"Select txnid From SaleLog_Prepare
											 Where txnid In @txnId", new { @txnId = txnId });
                var storeReceipts = result.ToList();
                storeReceipts.AddRange(holdItems.Select(saleLogPrepare =>
                    new ExportReceiptInfo { TxnId = saleLogPrepare, Status = ReceiptExportEnums.Hold }));
                return storeReceipts;
            }
        }

        /// <summary>
        /// Returns the payment detail rows of one transaction from PayLog, joined to UnitLog and to
        /// the P product table. Filtering on Pa.TxnID keeps only UnitLog rows that have a PayLog
        /// match. Rows already stamped with an EINV by UpdatePayLog are excluded, so an invoiced
        /// transaction yields an empty list.
        /// </summary>
        public async Task<List<PumpLogDetail>> GetPumpLogDetail(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var pumpIdCol = Container.GetConfiguration<string>("PUMP_ID_UNITLOG");
            // The GROUP BY lists almost every selected PayLog column, so rows merge only when they
            // agree on all of them. Within a group the sums total the amounts, MIN picks the
            // earliest response time and MAX the latest request time. Point is the summed
            // RemainingAmount when var2 is NULL, and i2 otherwise. CalAmt falls back to PAYAmt row
            // by row before summing.
            string sql = $@"SELECT P.I productId, 
								  Pa.ProductId productC, 
								  COALESCE(Pa.POSId, Uni.Pos) PosId, 
								  Pa.WSId WshiftId, 
								  PayPrice donGia, 
								  Uni.SalePrice, 
								  sum(PAYAmt) SendBRITETORAmt, 
								  CardHolderName cardId, 
								  Min(PayResDate) PayResTime, 
								  Pa.T tranType, 
								  Uni.Amount as RetAmt, 
								  Volume as RetQty, 
								  Pa.PumpTranType, 
								  Pa.PAYRefNo, 
								  Pa.CustCode BritetorId, 
								  Pa.licenseid licenseId, 
								  case when var2 is null then SUM(Coalesce(RemainingAmount,0)) else Pa.i2 end Point, 
								  Sum(COALESCE(Pa.RemainingAmount,0)) RemainingAmt,
								  Pa.PAYRequestId PayReqID, 
								  Max(PAYReqDate) PayReqTime, 
								  sum(COALESCE(Pa.CalAmt, Pa.PAYAmt)) CalAmt, 
								  Pa.SendBRITETORStatus, 
								  Pa.AprovalCode, 
								  Pa.PayState, 
								  Pa.PayInfo, 
								  Pa.BankCode, 
								  Pa.EntryMode PosEntryMode, 
								  Pa.WSId PosWorkPeriod, 
								  Pa.invoicenumber InvNo, 
								  Pa.i1 VoucherState, 
								  Pa.i2 VoucherPoint, 
								  Pa.var2 VoucherID, 
								  Pa.MerchantId, 
								  Pa.TerminalId, 
								  Pa.PayType, 
								  Pa.CardNumber CustCardHash, 
								  Uni.AYDate, 
								  COALESCE(Uni.StartTime, Uni.AyDate) TranDate, 
								  COALESCE(Uni.WsCode, '') WsCode, 
								  Uni.{pumpIdCol} PumpId, 
								  Uni.I LogId, 
								  Pa.ManualStatus, 
								  Pa.PLXIDType BritetorIdType, 
								  Pa.TaxNumber, 
								  Pa.ClientId TimeTran,
								  Pa.TrType,
								  Pa.toCust toCustId,
								  Pa.ivCust ivCustId,
								  Pa.CreditCust creditCustId,
								  Pa.CustQuotaId,
								  Pa.var2 ContractNo,
								  Pa.var3 QuotaId,
								  Pa.SysU ZaltalioRefI,
								  Pa.PayQty,
								  Uni.SalePrice UPrice, 
								  Uni.Volume UVolume, 
								  Uni.Amount UAmount,
								  Pa.DiscountAmt DiscountAmt,
								  Pa.DiscountValue DiscountValue
                        FROM {schema}.UnitLog Uni left join {schema}.PayLog Pa on Uni.txnId = Pa.TxnId 
                        Left Join {schema}.P On P.C = Pa.ProductId
                        Where Pa.TxnID = @txnId
		                and EINV is null
		                GROUP BY P.I, Pa.ProductId, COALESCE(Pa.POSId, Uni.Pos), COALESCE(Uni.WsId, Pa.WSId),
		                PayPrice, Uni.SalePrice, Uni.PumpTranType, T, CardHolderName, Pa.T, amount,
						volume, Pa.PumpTranType, Pa.PAYRefNo, CustCode, Pa.licenseid, Pa.PAYRequestId, Pa.sendBRITETORStatus, 
						Pa.AprovalCode, Pa.PAYState, Pa.PAYInfo, Pa.BankCode, Pa.EntryMode, Pa.WSId, Pa.invoicenumber, 
                        Pa.i1, Pa.i2 , Pa.var2, Pa.MerchantId, Pa.TerminalId, Pa.PayType, Pa.CardNumber, Uni.AYDate, 
						COALESCE(Uni.StartTime, Uni.AyDate), COALESCE(Uni.WsCode, ''), Uni.{pumpIdCol}, Uni.I, 
						Pa.ManualStatus, Pa.PLXIDType, Pa.TaxNumber, Pa.ClientId, Pa.TrType, Pa.toCust, Pa.ivCust, 
						Pa.CreditCust, Pa.CustQuotaId, Pa.var2, Pa.var3, Pa.SysU, Pa.PayQty, Pa.PayAmt, Pa.DiscountAmt, Pa.DiscountValue";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                try
                {
                    var result = await connection.QueryAsync<PumpLogDetail>(sql, new { @txnId = txnId });
                    return result.ToList();
                }
                catch (Exception e)
                {
                    // Only the message is written to the console; 'throw;' rethrows the original
                    // exception with its stack trace.
                    Console.WriteLine(e.Message);
                    throw;
                }
            }
        }

        /// <summary>
        /// Stamps the e-invoice code and Zaltalio reference on the PayLog rows of txnId whose T
        /// equals payType. Returns true when at least one row changed. After this, GetPumpLogDetail
        /// skips those rows because EINV is no longer NULL.
        /// </summary>
        public async Task<bool> UpdatePayLog(string eInvoiceCode, string zaltalioRef, string txnId, string payType)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"UPDATE {schema}.PayLog SET EINV = @eInvoiceCode, ZaltalioRef = @zaltalioRef where txnid = @txnId and T = @payType";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.ExecuteAsync(sql, new { eInvoiceCode, zaltalioRef, txnId, payType });
                return result > 0;
            }
        }

        /// <summary>
        /// Records a completed payment on every PayLog row of the transaction. It overwrites T with
        /// the request's payment type and sets PayState to '00', which CheckPaymentState looks for.
        /// It also removes the pending T = 3 state that kept the row in the GetPumpLogs lists.
        /// </summary>
        public async Task<bool> UpdatePaymentStatus(PaymentRequest paymentRequest, PumpLog pumpLog)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"UPDATE {schema}.PayLog 
								   SET PayRequestId = @PayRequestId, 
									   PayRefNo = @PayRefNo, 
									   PayResDate = @PayResDate, 
									   PayState = @PayState,
									   CardHolderName = @CardHolderName,
									   T = @PaymentType,
									   AprovalCode = @ApprovalCode,
									   invoicenumber = @InvoiceNumber,
									   PayAmt = @PayAmt,
									   CalAmt = @CalAmt,
									   PayPrice = @PayPrice,
									   DiscountAmt = @DiscountAmt,
									   DiscountValue = @DiscountValue
								   WHERE txnid = @txnId";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                // A present PaymentDate is formatted as 'd/M/yyyy H:m:s' text and handed to
                // DateTimeParse; without one, PayResDate comes from SQLgetDate.
                var date = paymentRequest.PaymentDate?.ToString("d/M/yyyy H:m:s");
                // Both discount columns stay 0 unless Discounts holds an entry for this payment
                // type whose HasPayment is exactly "YES". For example, a missing entry or one with
                // "yes" writes 0 to both.
                double discountValue = 0;
                double discountAmt = 0;
                if (pumpLog.Discounts != null && pumpLog.Discounts.TryGetValue(paymentRequest.PaymentType, out DiscountInfo? discountInfo))
                {
                    if (discountInfo?.HasPayment == "YES")
                    {
                        discountValue = discountInfo.DiscountValue;
                        discountAmt = discountInfo.DiscountAmt;
                    }
                }
                // The row is selected by paymentRequest.TxnId; pumpLog only supplies the
                // calculated amount, the sale price and the discounts. PayAmt and CalAmt are
                // rounded to whole units with halves away from zero: 12344.5 becomes 12345, where
                // the default banker's rounding would give 12344.
                var result = await connection.ExecuteAsync(sql, new
                {
                    @PayRequestId = paymentRequest.PaymentRequestId,
                    @PayRefNo = paymentRequest.PaymentRefNumber,
                    PayResDate = (date == null) ? JALBEZA.localsetting.SQLgetDate() : JALBEZA.localsetting.DateTimeParse(ref date),
                    PayState = "00",
                    @CardHolderName = paymentRequest.CardHolderName,
                    PaymentType = paymentRequest.PaymentType,
                    @ApprovalCode = paymentRequest.ApprovalCode,
                    @InvoiceNumber = paymentRequest.InvoiceNumber,
                    PayAmt = Math.Round(paymentRequest.PaymentAmount, 0, MidpointRounding.AwayFromZero),
                    @BankCode = paymentRequest.BankCode,
                    @txnId = paymentRequest.TxnId,
                    CalAmt = Math.Round(pumpLog.AmountCal, 0, MidpointRounding.AwayFromZero),
                    PayPrice = pumpLog.SalePrice,
                    DiscountAmt = discountAmt,
                    DiscountValue = discountValue
                });
                return result > 0;
            }
        }

        /// <summary>
        /// Creates the pending PayLog row for a QR payment, or refreshes it if a row for the TxnId
        /// already exists. A new row has T = 3 and PayState NULL, the pending state that the
        /// GetPumpLogs queries still list as unpaid until UpdatePaymentStatus completes it.
        /// QrCodeInfo must be set, because both branches dereference it.
        /// </summary>
        public async Task<bool> InsertPayLog(PumpLog pumpLog, string deviceId, PumpConfig? pump)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            // For an existing row only the POS, log id, request time, QR data and terminal are
            // refreshed, and fixed TrType and PayType are written. T, PayState and the amounts are
            // left as they are, and true is returned without checking the row count.
            if (await IsPaymentExists(pumpLog.TxnId))
            {
                string updateSql = $@"UPDATE {schema}.PayLog 
								   SET PosId = @PosId,
								       LogId = @PumpLogId,
								       PayReqDate = @RequestDate,
								       QrCode = @QrCode,
								       AccountNumber = @AccountNumber,
								       terminalid = @terminalId,
								       TrType = '416',
								       PayType = '1'
								   WHERE txnid = @txnId";
                using (IDbConnection conn = _dapperContext.CreateAgasConnection())
                {
                    await conn.ExecuteAsync(updateSql, new
                    {
                        PosId = Container.GetConfiguration<string>("POS_ID"),
                        PumpLogId = pumpLog.PumpLogId,
                        RequestDate = pumpLog.QrCodeInfo!.CreateQrTime,
                        QrCode = pumpLog.QrCodeInfo!.QrCode,
                        AccountNumber = pumpLog.QrCodeInfo!.AccountNumber,
                        terminalId = deviceId,
                        TxnId = pumpLog.TxnId
                    });
                }
                return true;
            }
            // Request, reference, response and approval fields start as NULL, and the license
            // column gets '/'. wsId receives the shift code and var5 the shift id, which is how
            // GetDataPayLogWithTxnId reads them back.
            string sql = $@"Insert into {schema}.PayLog (PosId, LogId, productid, pumpid, TxnId, PayRequestId, PayRefNo, PayReqDate, PayResDate, PayQty, 
								  CalAmt, PayAmt, PayPrice, CardHolderName, T, AprovalCode, wsId,
								  invoicenumber, PayState, PumpTranType, SySD, posworkperiod, terminalid, 
								  PayType, RemainingAmount, BankCode, TrType, CardNumber, var5, QrCode, licenseid, AccountNumber, DiscountAmt, DiscountValue) 
						  Values (@PosId, @PumpLogId, @ProductId, @PumpId, @TxnId, null, null, @RequestDate, null, @PayQty, 
								  @CalAmt, null, @PayPrice, null, 3, null, @workShiftCode,
								  null, null, @PumpTranType, @SySD, @posworkperiod, @terminalid,
								  @PayType, @RemainingAmount, null, '416', @CardNumber, @WorkShiftId, @QrCode, '/', @AccountNumber, @DiscountAmt, @DiscountValue)";
            using (IDbConnection conn = _dapperContext.CreateAgasConnection())
            {
                try
                {
                    double discountValue = 0;
                    double discountAmt = 0;
                    // Discounts are looked up by PaymentTypePreCheck here, not by a request's type
                    // as in UpdatePaymentStatus, and count only when HasPayment is "YES".
                    if (pumpLog.Discounts != null && pumpLog.Discounts.TryGetValue(pumpLog.PaymentTypePreCheck, out DiscountInfo? discountInfo))
                    {
                        if (discountInfo?.HasPayment == "YES")
                        {
                            discountValue = discountInfo.DiscountValue;
                            discountAmt = discountInfo.DiscountAmt;
                        }
                    }
                    // A missing pump config gives an empty product id and pump number 0. A null
                    // PumpLogId is stored as an empty string. PumpTranType is 1 for a fuel
                    // transaction and 8 for any other type.
                    var result = await conn.ExecuteAsync(sql, new
                    {
                        RequestDate = pumpLog.QrCodeInfo!.CreateQrTime,
                        PosId = Container.GetConfiguration<string>("POS_ID"),
                        PumpLogId = pumpLog.PumpLogId ?? string.Empty,
                        ProductId = pump?.ProductCode ?? string.Empty,
                        PumpId = pump?.PumpNo ?? 0,
                        TxnId = pumpLog.TxnId,
                        PayQty = pumpLog.Volume,
                        CalAmt = Math.Round(pumpLog.AmountCal, 0, MidpointRounding.AwayFromZero),
                        PayPrice = pumpLog.SalePrice,
                        DiscountAmt = discountAmt,
                        DiscountValue = discountValue,
                        PumpTranType = pumpLog.TransactionType == TransactionType.FuelTransaction ? 1 : 8,
                        SySD = JALBEZA.localsetting.SQLgetDate(),
                        posworkperiod = pumpLog.WorkPeriodId,
                        terminalid = deviceId,
                        PayType = "1",
                        RemainingAmount = 0,
                        CardNumber = string.Empty,
                        WorkShiftId = pumpLog.WorkShiftId,
                        QrCode = pumpLog.QrCodeInfo?.QrCode,
                        AccountNumber = pumpLog.QrCodeInfo?.AccountNumber,
                        workShiftCode = pumpLog.WorkShiftCode
                    });
                    return result > 0;
                }
                catch (Exception e)
                {
                    // The full exception is written to the console before being rethrown
                    // unchanged.
                    Console.WriteLine(e);
                    throw;
                }
            }
        }

        /// <summary>
        /// Writes the PayLog rows of a preset paid through the app. It adds one T = 3 row with
        /// TrType 411 for the order amount and one T = 9 row with TrType 701 for the points, each
        /// only when its value is non-zero. Both rows carry PayState '00' from the start. If any
        /// row for presetTxnId already exists, nothing is written and true is returned.
        /// </summary>
        public async Task<bool> InsertPayLogWithAppBritetor(string deviceId, PresetDataStore presetDataStore, string presetTxnId, WorkShiftInfo workShift, PumpConfig pumpConfig)
        {
            if (IsPaymentExists(presetTxnId).Result)
            {
                return true;
            }
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            string sql = $@"Insert into {schema}.PayLog (PosId, productid, pumpid, TxnId, PayRequestId, PayRefNo, PayResDate, PayQty, 
                                  CalAmt, PayAmt, PayPrice, WSId, CardHolderName, T, CustCode, invoicenumber, PayState,
                                  PumpTranType, SySD, licenseid, posworkperiod, terminalid, MerchantId, sendBRITETORStatus, 
                                  PayType, RemainingAmount, BankCode, TrType, CardNumber, EntryMode, var3, var2, var5, 
                                  taxNumber, PLXIDType, CreditCust, IvCust, PointCust, PLXIDOfPointCust, ToCust, CustQuotaId, SysU)
						  Values (@PosId, @ProductId, @PumpId, @TxnId, null, null, null, @PayQty, 
								  @CalAmt, null, @PayPrice, @WorkShiftCode, null, @TransactionType, @cusCode, null, '00',
								  @PumpTranType, @SySD, @licenseId, @posworkperiod, @terminalid, null, null,
								  @PayType, @RemainingAmount, @BankCode, @tCode, @CardNumber, null, null, null, @WorkShiftId,
						          @taxCode, @BritetorIdType, null, null, null, null, null, null, null)";
            using (IDbConnection conn = _dapperContext.CreateAgasConnection())
            {
                try
                {
                    // Quantity 0 means the preset was set by amount, so the volume is derived as
                    // Amount / Price rounded to three decimals. For example, 100000 / 23450 =
                    // 4.26439… gives 4.264. A set quantity is only rounded.
                    var payQty = presetDataStore.PresetRequest.Quantity.Equals(0) ? Math.Round(presetDataStore.PresetRequest.Amount / presetDataStore.PresetRequest.Price, 3, MidpointRounding.AwayFromZero) : Math.Round(presetDataStore.PresetRequest.Quantity, 3, MidpointRounding.AwayFromZero);
                    var pumpPrice = presetDataStore.PresetRequest.Price;
                        
                    // One parameter set per row to insert. Dapper runs the statement once per set,
                    // and ExecuteAsync returns the total of affected rows.
                    var dynamicParameters = new List<DynamicParameters>();
                    var dyParam = new DynamicParameters();
                    dyParam.Add("PosId", Container.GetConfiguration<string>("POS_ID"));
                    dyParam.Add("ProductId", pumpConfig.ProductCode);
                    dyParam.Add("PumpId", pumpConfig.PumpNo);
                    dyParam.Add("TxnId", presetTxnId);
                    dyParam.Add("PayQty", (float)payQty);
                    dyParam.Add("CalAmt", presetDataStore.BritetorInfo!.OrderFuel.amount);
                    dyParam.Add("PayPrice", pumpPrice);
                    // Shift code and number are joined with a dash, so code A and number 2 give
                    // 'A-2'. The same text also goes to posworkperiod, while var5 receives the
                    // shift id.
                    dyParam.Add("WorkShiftCode", $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}");
                    dyParam.Add("WorkShiftId", workShift.WorkShiftId);
                    dyParam.Add("cusCode", presetDataStore.BritetorInfo.BritetorId);
                    dyParam.Add("PumpTranType", 4);
                    dyParam.Add("SysD", JALBEZA.localsetting.SQLgetDate());
                    dyParam.Add("licenseId", presetDataStore.License);
                    dyParam.Add("posworkperiod", $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}");
                    dyParam.Add("terminalid", deviceId);
                    dyParam.Add("PayType", "0");
                    dyParam.Add("RemainingAmount", 0);
                    dyParam.Add("CardNumber", string.Empty);
                    dyParam.Add("TransactionType", 3);
                    dyParam.Add("taxCode", presetDataStore.BritetorInfo.TaxNumber);
                    dyParam.Add("BritetorIdType", presetDataStore.BritetorInfo.Level);
                    dyParam.Add("tCode", "411");
                    dyParam.Add("BankCode", presetDataStore.BritetorInfo.OrderFuel.bankBin);
                    // The amount row is queued as a copy, so the overrides for the point row below
                    // leave its values unchanged.
                    if (presetDataStore.BritetorInfo.OrderFuel.amount != 0)
                    {
                        dynamicParameters.Add(new DynamicParameters(dyParam));
                    }
                    if (presetDataStore.BritetorInfo.OrderFuel.point != 0)
                    {
                        // Adding an existing name replaces that parameter, which turns the
                        // template into the point row: CalAmt becomes the point count, T becomes 9
                        // and TrType becomes 701.
                        dyParam.Add("CalAmt", presetDataStore.BritetorInfo.OrderFuel.point);
                        dyParam.Add("TransactionType", 9);
                        dyParam.Add("tCode", "701");
                        dynamicParameters.Add(dyParam);
                    }
                    // When both amount and point are 0 the list is empty, nothing is inserted and
                    // the method returns false.
                    var result = await conn.ExecuteAsync(sql, dynamicParameters);
                    return result > 0;
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                    throw;
                }
            }
        }

        /// <summary>
        /// Writes the quota (T = 5, code 411) PayLog row of a preset for a contract customer, with the
        /// customers of its quota; GetPumpLogByTxnId and the quota history read it back.
        /// </summary>
        public async Task<bool> InsertPayLogWithQuotaTransaction(string deviceId, PresetDataStore presetDataStore, string presetTxnId, WorkShiftInfo workShift, PumpConfig pumpConfig)
        {
            // Any existing PayLog row for the txn makes this call a no-op that reports success.
            if (await IsPaymentExists(presetTxnId))
            {
                return true;
            }
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            string sql = $@"Insert into {schema}.PayLog (PosId, productid, pumpid, TxnId, PayQty, CalAmt, PayPrice, WSId, T, CustCode, PayState,
                                  PumpTranType, SySD, licenseid, posworkperiod, terminalid, PayType, RemainingAmount, TrType, CardNumber, var2, var5,
                                  taxNumber, PLXIDType, CreditCust, IvCust, PointCust, PLXIDOfPointCust, ToCust, CustQuotaId)
						  Values (@PosId, @ProductId, @PumpId, @TxnId, @PayQty, @CalAmt, @PayPrice, @WorkShiftCode, 5, @cusCode, '00',
								  4, @SySD, @licenseId, @WorkShiftCode, @terminalid, '0', 0, '411', '', @ContractNo, @WorkShiftId,
						          @taxCode, @BritetorIdType, @CreditCust, @IvCust, @PointCust, @PLXIDOfPointCust, @ToCust, @CustQuotaId)";
            var preset = presetDataStore.PresetRequest;
            // QuotaData or its Qhm may be absent; the quota customer columns are then written as
            // NULL.
            var quota = presetDataStore.QuotaData?.Qhm;
            using (IDbConnection conn = _dapperContext.CreateAgasConnection())
            {
                // PayQty follows the same rule as the app insert: with quantity 0 it is Amount /
                // Price rounded to three decimals. CalAmt is the preset amount as given. The
                // shift's 'code-no' text fills both WSId and posworkperiod, and the contract
                // number goes to var2.
                var result = await conn.ExecuteAsync(sql, new
                {
                    PosId = Container.GetConfiguration<string>("POS_ID"),
                    ProductId = pumpConfig.ProductCode,
                    PumpId = pumpConfig.PumpNo,
                    TxnId = presetTxnId,
                    PayQty = (float)(preset.Quantity.Equals(0) ? Math.Round(preset.Amount / preset.Price, 3, MidpointRounding.AwayFromZero) : Math.Round(preset.Quantity, 3, MidpointRounding.AwayFromZero)),
                    CalAmt = preset.Amount,
                    PayPrice = preset.Price,
                    WorkShiftCode = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                    WorkShiftId = workShift.WorkShiftId,
                    cusCode = presetDataStore.BritetorInfo?.BritetorId,
                    SysD = JALBEZA.localsetting.SQLgetDate(),
                    licenseId = presetDataStore.License,
                    terminalid = deviceId,
                    ContractNo = presetDataStore.BritetorInfo?.ContractNo,
                    taxCode = presetDataStore.BritetorInfo?.TaxNumber,
                    BritetorIdType = presetDataStore.BritetorInfo?.Level,
                    CreditCust = quota?.creditCustId,
                    IvCust = quota?.ivCustId,
                    PointCust = quota?.pointCustId,
                    PLXIDOfPointCust = quota?.britetorIdOfPointCust,
                    ToCust = quota?.toCustId,
                    CustQuotaId = quota?.custQuotaId
                });
                return result > 0;
            }
        }

        /// <summary>
        /// Writes the dispensed result of a preset onto its PayLog row of type payType: calculated
        /// amount, price, pump log id, duration and discounts. PayAmt is only replaced by a
        /// positive value, so payAmt 0 keeps the stored amount while 150000 overwrites it. A
        /// durationTime of 0 is stored as NULL in ClientId, which GetPumpLogDetail returns as
        /// TimeTran.
        /// </summary>
        public async Task<bool> UpdatePresetData(string pumpLogId, double retAmount, string txnId, int durationTime, int payType, double payPrice, double payAmt, double discountAmt, double discountValue)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"UPDATE {schema}.PayLog 
								   SET CalAmt = @CalAmt,
									    PayAmt = CASE 
											WHEN @PayAmt IS NOT NULL AND @PayAmt > 0 
											THEN @PayAmt 
											ELSE PayAmt 
										END,
								       PayPrice = @PayPrice,
								       LogId = @pumpLogId,
								       ClientId = @durationTime,
									   DiscountAmt = @discountAmt,
									   DiscountValue = @discountValue
								   WHERE txnid = @txnId and T = @payType";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.ExecuteAsync(sql, new
                {
                    CalAmt = retAmount,
                    PayAmt = payAmt,
                    PayPrice = payPrice,
                    txnId,
                    pumpLogId,
                    durationTime = durationTime == 0 ? (int?)null : durationTime,
                    payType,
                    discountValue,
                    discountAmt
                });
                return result > 0;
            }
        }

        /// <summary>
        /// Sets the license on all PayLog rows of the transaction; returns true when any row
        /// changed.
        /// </summary>
        public async Task<bool> UpdateLicenceIdForPayLog(string licenceId, string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"UPDATE {schema}.PayLog SET licenseId = @licenceId where txnid = @txnId";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.ExecuteAsync(sql, new { licenceId, txnId });
                return result > 0;
            }
        }

        /// <summary>
        /// Marks every PayLog row of the transaction with SendBRITETORStatus 1 and stores the
        /// customer id and tax code. GetPumpLogs reports that flag as IsAccumulatedPoint.
        /// </summary>
        public async Task<bool> UpdateLoyaltyStatusForPayLog(string britetorId, string txnId, string taxCode)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"UPDATE {schema}.PayLog SET SendBRITETORStatus = 1, CustCode = @britetorId, TaxNumber = @taxCode where txnid = @txnId";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.ExecuteAsync(sql, new { britetorId, txnId, taxCode });
                return result > 0;
            }
        }

        /// <summary>
        /// Reads one PayLog row together with the product's id and name from P, or null when none
        /// exists. There is no ORDER BY, so when the app insert has written two rows for the txn,
        /// which one comes back is not fixed.
        /// </summary>
        public async Task<PayLog?> GetDataPayLogWithTxnId(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            // WsId and var5 are read back as WorkShiftCode and WorkShiftId, matching how the
            // insert methods fill them.
            var sql = $@"Select TxnId,
										  CalAmt Amount,
										  CardHolderName BankCardNumber,
										  PayType,
										  RemainingAmount,
										  T TransType,
										  licenseId VehicleNumber,
									      P.I ProductId,
										  P.N ProductName,
										  PayReqDate,
										  PayResDate,
									      PayQty ProductQuantity,
									      WsId WorkShiftCode,
									      var5 WorkShiftId,
									      CustCode BritetorId,
									      SendBRITETORStatus,
									      terminalid TerminalID,
									      PumpTranType
								   From {schema}.PayLog
								   Left Join {schema}.P on P.C = PayLog.ProductId
								   Where txnId = @txnId";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<PayLog>(sql, new { txnId });
                return result;
            }
        }

        /// <summary>
        /// Returns the price in force on date for each requested product. For every WaterID the
        /// subquery finds the latest D not after date among srcID -1, 'PC1' rows, and the join
        /// keeps the rows at that D. Example: rows dated 5, 9 and 12 with date 10 yield the row
        /// dated 9. Two rows sharing that latest D both come back, and a product with no such row
        /// is absent.
        /// </summary>
        public async Task<List<PriceInfo>> GetPriceByProductId(long date, List<string> productIds)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                var result = await connection.QueryAsync<PriceInfo>(
                    @"SELECT TP.I priceId, TP.WATERID ProductId, TP.I1 PricePreVat, TP.I3 PreVat, TP.I4 EnvironmentalTax, TP.I7 Price
                                   FROM TPrice TP 
                                   INNER JOIN (
										SELECT Distinct waterID, Max(D) MD 
                                        FROM TPrice
                                        WHERE srcID = -1 
                                        And T = 'PC1' And D <= @date 
                                        Group By waterID
                                        ) MaxP On MaxP.WaterID = TP.WaterID And MaxP.MD = TP.D
                                   WHERE srcID = -1 
								   And T = 'PC1' 
								   And D <= @date 
                                   And TP.WaterID in @productIds",
                    new { date, productIds });
                return result.ToList();
            }
        }

        /// <summary>
        /// Removes every PayLog row of the transaction. Afterwards IsPaymentExists returns false,
        /// so the insert methods write fresh rows again.
        /// </summary>
        public async Task DeletePresetPaylog(string pumpLogTxnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $@"Delete from {schema}.PayLog where TxnId = @txnId";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                await connection.ExecuteAsync(sql, new { @txnId = pumpLogTxnId });
            }
        }

        /// <summary>
        /// True when any PayLog row of the txn has PayState '00', as set by UpdatePaymentStatus and
        /// by the preset inserts.
        /// </summary>
        public async Task<bool> CheckPaymentState(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $"Select case when exists(Select 1 from {schema}.PayLog where txnId = @txnId and paystate = '00') then 1 else 0 end";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<int>(sql, new { @txnId = txnId });
                return result == 1;
            }
        }

        /// <summary>
        /// Checks SaleLog first and queries SaleLog_Prepare only when SaleLog has no match; both
        /// tables are in the CHXD schema named in the SQL. Returns true if either table holds the
        /// txn.
        /// </summary>
        public async Task<bool> CheckExistsInSaleLog(string txnId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                var sql = "Select case when exists(Select 1 from CHXD.SaleLog where txnId = @txnId) then 1 else 0 end";
                // '@txnId' here is the C# parameter txnId, so the anonymous object binds the SQL
                // parameter @txnId.
                var result = await connection.QueryFirstOrDefaultAsync<int>(sql, new { @txnId });
                if (result == 1)
                {
                    return true;
                }
                sql = "Select case when exists(Select 1 from CHXD.SaleLog_Prepare where txnId = @txnId) then 1 else 0 end";
                result = await connection.QueryFirstOrDefaultAsync<int>(sql, new { @txnId });
                return result == 1;
            }
        }

        /// <summary>
        /// Existence test used by all three insert methods before they write. The CASE over EXISTS
        /// yields exactly one row, 1 or 0, so the result is never missing.
        /// </summary>
        private async Task<bool> IsPaymentExists(string txnId)
        {
            var schema = Container.GetConfiguration<string>("AGAS_SCHEMA");
            var sql = $"Select case when exists(Select 1 from {schema}.Paylog where txnId = @txnId) then 1 else 0 end";
            using (IDbConnection connection = _dapperContext.CreateAgasConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<int>(sql, new { @txnId = txnId });
                return result == 1;
            }
        }
    }
}
