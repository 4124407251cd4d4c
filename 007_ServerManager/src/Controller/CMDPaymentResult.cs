/*
 * Records a pump sale paid with loyalty points and syncs it for tax reporting. The sale is split
 * into a points part and a remaining-amount part, both built as PrZaltalio records. A
 * BritetorTransRecord and the points record go to
 * BritetorIdService.SendSingleBritetorTransAndHandel. If that call returns true, the remainder
 * record and the two lists the service returns are each synced through
 * CMDPumpCompleteRequest.create701. If it returns false, the records are passed to
 * MarkToSaleLogPrePare instead. Any exception is only queued to the log file and is not rethrown.
 */
using ADODB;
using JALBEZA;
using Common.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServerManager.Models;
using ServerManager.Services;
using ServerManager.Utilities;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using VALLENEX.Model;

namespace ServerManager.Controller
{
    public partial class CMDPaymentResult
    {
        //Xử lý Thanh toán bằng điểm
        public static void UsePointHandle(Connection connE, Recordset RSE, AmountRequest amountRequest, UnitLog unitLog, decimal priceKTM, string licenseId, string transDate, string sendBRITETORStatus, string voucherId, int totalTranTime, string payInfo, PLXIDInfo britetorIdInfo)
        {
            try
            {
                // Leading zeros are stripped from the customer id, and a trantype that does not
                // parse falls back to 1. TransDate is the current local time, not the transDate
                // parameter. SearchType is 5 only when a cardnumber is present; otherwise it is
                // null.
                BritetorTransRecord tranSendBRITETOR = new BritetorTransRecord
                {
                    BritetorId = amountRequest.plxid?.TrimStart('0'),
                    TransType = short.TryParse(amountRequest.trantype, out short x) ? x : 1,
                    PayType = 2, //thanh toán bằng điểm
                    ProductId = amountRequest.productcode,
                    ProductUnit = "lít",
                    ProductQuantity = (double)Math.Round(unitLog.RetQty, 3, MidpointRounding.AwayFromZero),
                    Amount = (long)amountRequest.amount, //tổng số tiền thanh toán bằng điểm
                    RemainingAmount = 0, //vì là thanh toán bằng điểm nên remaining amount = 0
                    PointEarned = 0, //số điểm tích lũy
                    PointSpent = (long)amountRequest.remainingamount, //số điểm sử dụng theo mã vạch
                    AppId = "ZALTALIO",
                    TxnId = amountRequest.txnid.ToString(),
                    StoreName = SocketManager.dbConfig.POSNAME,
                    StoreCode = SocketManager.dbConfig.POSC,
                    Note = "Khách thanh toán bằng app",
                    PartnerId = null,
                    InvoiceCode = null,
                    TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), //ngày thực hiện giao dịch
                    OrderType = 4, //zaltaLio thanh toán bằng điểm
                    TransSubType = int.TryParse(TransSubType.GetTransSubType(amountRequest.trantype), out int y) ? y : 101, //loại phương thức thanh toán
                    PosID = amountRequest.posid,
                    PosRefNum = amountRequest.refnumber,
                    SearchType = string.IsNullOrEmpty(amountRequest.cardnumber) ? (int?)null : 5, // 5 là tìm thông tin theo cardnumber
                    SearchValue = amountRequest.cardnumber,//mã vạch khách hàng
                    CardNo = amountRequest.cardno,
                };

                // Converts the points value into litres at the sale price, rounded to 3 decimals.
                // For example, 50000 points at a price of 20000 gives 2.5. A price of zero or less
                // gives 0, which avoids dividing by zero.
                decimal soluongPoint = unitLog.SalePrice > 0 ? Math.Round(amountRequest.point / unitLog.SalePrice, 3, MidpointRounding.AwayFromZero) : 0;
                // The quantity passed to the constructor is the litres not covered by points:
                // RetQty 10 minus 2.5 gives 7.5. Unparsable pumptrantype and trantype fall back to
                // 7 and 1. A voucherId that does not parse falls back to 0. long.Parse on
                // sendBRITETORStatus throws on non-numeric text, and the catch below handles it.
                PrZaltalio prZaltalio = new PrZaltalio(unitLog.ProductId.ToString(), priceKTM, amountRequest.amount, unitLog.RetQty - soluongPoint, amountRequest.cardno, amountRequest.trantype, amountRequest.refnumber, licenseId)
                {
                    LogID = amountRequest.requestid,
                    SalePrice = unitLog.SalePrice, //dongia
                    RetTime = unitLog.RetTime,
                    CmdAmt = (decimal)unitLog.CmdAmt,
                    CmdQty = (decimal)unitLog.CmdQty,
                    CmdTime = unitLog.CmdTime,
                    RetAmt = (decimal)unitLog.RetAmt, //Đây là thành tiền sau khi thanh toán bằng điểm
                    RetQty = unitLog.RetQty, //Ret_Qty
                    LogTime = unitLog.RetTime,
                    StartTime = unitLog.StartTime,
                    EndTime = unitLog.RetTime,
                    LogType = 0,
                    PumpTranType = long.TryParse(amountRequest.pumptrantype, out long a) ? a : long.Parse("7"),
                    MerchantID = amountRequest.storecode,
                    TerminalID = amountRequest.posid,
                    PayReqID = amountRequest.requestid,
                    PayResTime = localsetting.DateTimeParse(ref transDate),
                    PayRefNo = amountRequest.refnumber,
                    SendBRITETORAmt = amountRequest.amount,
                    PayMethod = long.TryParse(amountRequest.trantype, out long tttt) ? tttt : long.Parse("1"),
                    CustCardNo = amountRequest.cardno, //phải Send mã vạch để BRITETOR xử lý cộng điểm đúng,
                    AprovalCode = amountRequest.approvalcode,
                    PayState = amountRequest.statuscode,
                    PayInfo = payInfo,
                    BankCode = amountRequest.bankcode,
                    RemainingAmt = amountRequest.remainingamount,
                    PayType = (long)amountRequest.paytype,
                    CustCardHash = amountRequest.cardnumber,
                    PosEntryMode = amountRequest.entrymode,
                    PosWorkPeriod = amountRequest.posworkperiod,
                    InvNo = amountRequest.invoicenumber,
                    SendBritetorStatus = long.Parse(sendBRITETORStatus),
                    VoucherPoint = amountRequest.point, //Point thanh toán bằng điểm
                    VoucherID = (long)(int.TryParse(voucherId, out int v) ? v : 0),
                    PumpId = unitLog.PumpId,
                    ManualStatus = amountRequest.manualstatus,
                    TimeTran = totalTranTime
                };
                // The JSON round-trip gives an independent copy, so the edits below leave
                // prZaltalio unchanged. Only the properties Json.NET serializes are carried over.
                PrZaltalio prZaltalioLinh = JsonConvert.DeserializeObject<PrZaltalio>(JsonConvert.SerializeObject(prZaltalio));
                // The copy becomes the points-only record: tranType and PayMethod are set to 9,
                // the amount is the points value, and the quantity is the litres those points
                // cover.
                prZaltalioLinh.tranType = "9";
                prZaltalioLinh.PayMethod = long.Parse("9");
                prZaltalioLinh.dispamt = amountRequest.point;
                prZaltalioLinh.soluong = soluongPoint;
                List<PrZaltalio> listKTM = new List<PrZaltalio>();
                // The remainder record is kept only when its dispamt is positive. A sale paid
                // fully in points leaves listKTM empty, and the remainder sync below is skipped.
                if (prZaltalio.dispamt > 0)
                {
                    listKTM.Add(prZaltalio);
                }
                List<PrZaltalio> listLinh = new List<PrZaltalio>();
                // Only the points record is sent to the service. The service's outputs LZ221List
                // and NASList decide what is synced afterwards.
                listLinh.Add(prZaltalioLinh);
                //Dịch vụ bắn log sang BRITETOR và xử lý
                if (BritetorIdService.SendSingleBritetorTransAndHandel(tranSendBRITETOR, listLinh, out List<PrZaltalio> LZ221List, out List<PrZaltalio> NASList))
                {
                    //Thực hiện gửi đồng bộ lên Thuế KTM
                    string tranType405 = "T2011";
                    // These outputs are shared by all three create701 calls through ref. Values
                    // such as err or invoiceNo can carry over from an earlier call into a later
                    // one.
                    string err = "";
                    string errInfo = "";
                    string taxCo = "";
                    string taxCode = "";
                    string tranType416 = string.Empty;
                    string taxCode405 = string.Empty;
                    string invoiceNo = "";
                    bool syncSaleOk = false;
                    // A single builder is reused for every sync step. Each step clears it first,
                    // so each log entry holds only that step's detail.
                    StringBuilder syncDetailLog = new StringBuilder();
                    if (listKTM.Count > 0)
                    {
                        syncDetailLog.Clear();
                        // Joins the tranType of every record in listKTM, for example "1,4". With
                        // one record this is simply that record's tranType.
                        tranType416 = string.Join(",", listKTM.Select(p => p.tranType));
                        CMDPumpCompleteRequest.create701("416", tranType405, listKTM, britetorIdInfo.plxid, unitLog.WShiftCode,
                            RSE, connE, amountRequest.txnid, tranType416, unitLog.StartTime, payInfo, britetorIdInfo.taxnumber, britetorIdInfo.plxidtype, licenseId, ref syncSaleOk, ref err, ref errInfo, ref taxCode, ref invoiceNo, ref taxCo, ref syncDetailLog, 5);
                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPaymentResult UsePointHandle - 416 (KTM)", syncDetailLog.ToString()));

                        if (syncSaleOk)
                        {
                            // A successful step appends its invoice number with a leading comma,
                            // so two successes give ",INV1,INV2".
                            taxCode405 = taxCode405 + "," + invoiceNo;
                        }
                    }

                    if (LZ221List != null && LZ221List.Count > 0)
                    {
                        syncDetailLog.Clear();
                        // The flag is reset before each step so that a success from an earlier
                        // step is not counted as this step's result.
                        syncSaleOk = false;
                        // Only the first record's tranType is passed for this list, unlike the
                        // joined value used for listKTM.
                        CMDPumpCompleteRequest.create701("416", tranType405, LZ221List, britetorIdInfo.plxid, unitLog.WShiftCode,
                            RSE, connE, amountRequest.txnid, LZ221List[0].tranType, unitLog.StartTime, payInfo, britetorIdInfo.taxnumber, britetorIdInfo.plxidtype, licenseId, ref syncSaleOk, ref err, ref errInfo, ref taxCode, ref invoiceNo, ref taxCo, ref syncDetailLog, 5);
                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPaymentResult UsePointHandle - 416 (Voucher)", syncDetailLog.ToString()));

                        if (syncSaleOk)
                        {
                            taxCode405 = taxCode405 + "," + invoiceNo;
                        }
                    }

                    if (NASList != null && NASList.Count > 0)
                    {
                        syncDetailLog.Clear();
                        syncSaleOk = false;
                        // This list is synced with code "701", while the two steps above use
                        // "416".
                        CMDPumpCompleteRequest.create701("701", tranType405, NASList, britetorIdInfo.plxid, unitLog.WShiftCode,
                            RSE, connE, amountRequest.txnid, NASList[0].tranType, unitLog.StartTime, payInfo, britetorIdInfo.taxnumber, britetorIdInfo.plxidtype, licenseId, ref syncSaleOk, ref err, ref errInfo, ref taxCode, ref invoiceNo, ref taxCo, ref syncDetailLog, 5);
                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPaymentResult UsePointHandle - 701", syncDetailLog.ToString()));

                        if (syncSaleOk)
                        {
                            taxCode405 = taxCode405 + "," + invoiceNo;
                        }
                    }
                }
                else //Trường hợp không gọi được thì bắn để KXM xử lý
                {
                    // When the send fails, each list is marked with the same codes the success
                    // path would use. The points record is marked as "701", and LZ221List is
                    // whatever the failed call left in it.
                    CMDPumpCompleteRequest.MarkToSaleLogPrePare(connE, RSE, listKTM, amountRequest.txnid, unitLog.WShiftCode, britetorIdInfo.plxid, "416", 5);
                    CMDPumpCompleteRequest.MarkToSaleLogPrePare(connE, RSE, LZ221List, amountRequest.txnid, unitLog.WShiftCode, britetorIdInfo.plxid, "416", 5); //Bản ghi sử dụng điểm
                    CMDPumpCompleteRequest.MarkToSaleLogPrePare(connE, RSE, listLinh, amountRequest.txnid, unitLog.WShiftCode, britetorIdInfo.plxid, "701", 5);
                }
            }
            catch (Exception ex)
            {
                // The error is only queued to the log file. The caller gets no return value or
                // exception, so any steps after the failure are skipped without notice.
                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPaymentResult UsePointHandle Error", (ex).ToString()));
            }
        }
    }
}
