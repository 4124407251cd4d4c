/*
 * Handles a pump-complete request and builds the JSON reply, taking one of two routes by
 * pumptrantype. For "2" it reads the joined PumpLOG/PayLog row and returns amounts from
 * Utils.calculateAmountRequestHasDiscount. For "3" or "4" it loads the transaction's PrZaltalio
 * rows and creates vouchers through create411, createTT2, createTT3, create701 and createE422. It
 * also sends app notifications and loyalty records, may push ESC/Portal data after a credit check,
 * and can start background threads for a loyalty send and an e-receipt. Two ADODB connections are
 * opened at the start and closed in a finally block, and every failure is turned into a JSON reply
 * rather than thrown to the caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Text;
using System.Threading;
using ADODB;
using Common.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServerManager.Models;
using ServerManager.Repositories;
using ServerManager.Services;
using ServerManager.Utilities;
using VALLENEX.Model;

namespace ServerManager.Controller
{
    public partial class CMDPumpCompleteRequest
    {
        /// <summary>
        /// Returns null when pumptrantype is not "2", "3" or "4", because no branch assigns
        /// jsonResult in that case. When sendEReceiptNow is false the caller can complete the
        /// transaction without the background e-receipt send at the end.
        /// </summary>
        public static JObject responsePumpCompleteRequest(JObject request, bool sendEReceiptNow = true)
        {
            // Stays null unless a branch or one of the two catch blocks assigns a reply object.
            JObject jsonResult = null;
            try
            {
                // If the request cannot be converted to AmountRequest, control goes to the
                // outermost catch. That catch replies with a fixed apiname and requestid because
                // the request's own fields could not be read.
                AmountRequest amountRequest = request.ToObject<AmountRequest>();
                // Two separate connections are used. The AGAS one is opened by OpenDBAgas and
                // feeds rsAGAS for PumpLOG and PayLog work. The other, opened by OpenDB, feeds
                // rsCCD and is handed to the voucher helpers. The inner finally closes both.
                ADODB.Connection dbasAGAS = null;
                ADODB.Recordset rsAGAS = new ADODB.Recordset();
                DBUtils.OpenDBAgas(ref dbasAGAS);
                rsAGAS.ActiveConnection = dbasAGAS;

                ADODB.Connection dbas = null;
                DBUtils.OpenDB(ref dbas);
                ADODB.Recordset rsCCD = new ADODB.Recordset();
                rsCCD.ActiveConnection = dbas;

                // Holds the whole seconds elapsed since the start time recorded for this txnid. It
                // stays 0 when no start time was recorded, and then no ClientId update runs.
                long ClientIDUpdate = 0;

                try
                {
                    // Only the "2" branch and the "3"/"4" branch assign a reply; any other
                    // pumptrantype falls through both, and the method returns null.
                    if (amountRequest.pumptrantype == "2")
                    {
                        // Takes the product code from PayLog and falls back to PumpLOG.ProductI
                        // when it is null, then joins P on that code for the name. Only six
                        // numeric columns are read below; the other selected columns are not used
                        // in this branch.
                        string sql = "Select PayAmt, PayPrice, T, cmdAmt, cmdQty, retAmt, retQty, SalePrice, CardHolderName, PayType, CustCode, RemainingAmount,  MerchantId, PAYResDate, licenseid, PAYRefNo, CardNumber, COALESCE(PayLog.ProductId, PumpLOG.ProductI) prdC, P.N prdN " +
                                " From PumpLOG inner join PayLog on pumpLog.I = PayLog.TxnId " +
                                " Left join P On P.C = COALESCE(PayLog.ProductId, PumpLOG.ProductI) " +
                                " Where TxnID = " + amountRequest.txnid;

                        // A string passed to Open runs as a query on rsAGAS's active connection,
                        // which is the AGAS database.
                        rsAGAS.Open(sql);

                        // EOF right after Open means no PayLog row matches this txnid, so the
                        // zero-valued "01" reply is built instead.
                        if (!rsAGAS.EOF)
                        {
                            // The helper returns a Hashtable, and the keys amtKTM, actualamount
                            // and refund are read below. Each field goes through ToString and then
                            // decimal.Parse. A null column gives an empty string, Parse throws,
                            // and the inner catch answers with resultype "02".
                            Hashtable jTong = Utilities.Utils.calculateAmountRequestHasDiscount(amountRequest.pumptrantype,
                                                            decimal.Parse(rsAGAS.Fields["PayAmt"].Value.ToString()),
                                                            0,
                                                            decimal.Parse(rsAGAS.Fields["cmdAmt"].Value.ToString()),
                                                            decimal.Parse(rsAGAS.Fields["retAmt"].Value.ToString()),
                                                            decimal.Parse(rsAGAS.Fields["retQty"].Value.ToString()),
                                                            decimal.Parse(rsAGAS.Fields["SalePrice"].Value.ToString()),
                                                            decimal.Parse(rsAGAS.Fields["PayPrice"].Value.ToString()),
                                                            0
                                                        );

                            string apiname = amountRequest.apiname;
                            string requestid = amountRequest.requestid;
                            // Every reply in this method stamps its date with this day-month-year
                            // 24-hour pattern.
                            string responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss");
                            string resultype = "00";
                            BigInteger txnid = amountRequest.txnid;
                            // Casting decimal to long truncates toward zero, so an amtKTM of
                            // 25999.9 becomes 25999. totalamount on the next line is cut the same
                            // way.
                            long amountkey = (long)decimal.Parse(jTong["amtKTM"].ToString());
                            long totalamount = (long)decimal.Parse(jTong["actualamount"].ToString());
                            // totalquantity is retQty rounded to three places away from zero, so
                            // 12.3455 becomes 12.346. bonusamount is the truncated refund only
                            // when refund is strictly above ktmConfig.MinRevert. With MinRevert
                            // 1000, a refund of 1000 gives 0 and a refund of 1500.7 gives 1500.
                            jsonResult = JObject.FromObject(new
                            {
                                apiname,
                                requestid,
                                responsedate,
                                resultype,
                                txnid,
                                amountkey,
                                totalamount,
                                totalquantity = Math.Round(decimal.Parse(rsAGAS.Fields["retQty"].Value.ToString()), 3, MidpointRounding.AwayFromZero),
                                bonusamount = decimal.Parse(jTong["refund"].ToString()) > SocketManager.ktmConfig.MinRevert ? (long)decimal.Parse(jTong["refund"].ToString()) : 0
                            });
                        }
                        else
                        {
                            // The not-found reply keeps the request's apiname, requestid and txnid
                            // so the caller can match it, and sets every amount to zero with
                            // resultype "01".
                            jsonResult = JObject.FromObject(new
                            {
                                apiname = amountRequest.apiname,
                                requestid = amountRequest.requestid,
                                responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                resultype = "01",
                                txnid = amountRequest.txnid,
                                amountkey = 0,
                                totalamount = 0,
                                totalquantity = 0,
                                bonusamount = 0
                            });
                        }
                        // Closing here frees rsAGAS for its next use. The inner finally repeats
                        // the same state-guarded close for paths that leave early through an
                        // exception.
                        if (rsAGAS.State != (int)ObjectStateEnum.adStateClosed) rsAGAS.Close();
                    }
                    else if (amountRequest.pumptrantype == "3" || amountRequest.pumptrantype == "4")
                    {
                        // Both of these values are passed unchanged to the voucher helpers.
                        // custTaxAccPlus41x starts at "412", but the loader can overwrite it by
                        // ref before it is compared with "411".
                        string amt = "T2011";
                        string custTaxAccPlus41x = "412";

                        // These locals start empty or zero. getListPrZaltalioToCreateVoucher fills
                        // most of them through its ref and out parameters.
                        decimal actualamount = 0, totalamount = 0, actualquantity = 0;
                        string wpId = "", britetorId = "", puId = "";
                        string cardNumber = "", tranType = "", prdC = "", product = "";
                        string plxidOfPointCust = "";
                        string licenseId;
                        string licensePlate;
                        // Dashes become slashes in the request date because the localsetting
                        // parser is only used as a fallback, when the loader returns no positive
                        // transaction date.
                        string requestDate = amountRequest.requestdate.Replace("-", "/");
                        long ayTransDate = 0;
                        // isFinish is assigned through an out parameter, while isTH_BHTQ and
                        // isTH_VuotLuongDat start false and may be set by ref. Together they
                        // choose the background loyalty send and the credit-check path.
                        bool isFinish, isTH_BHTQ = false;

                        bool isTH_VuotLuongDat = false;

                        // The POS id is looked up by station code. Any parse or lookup failure
                        // leaves it at 0, and it is only used later as an argument to the
                        // credit-limit checks.
                        long posId = 0;
                        try
                        {
                            posId = long.Parse(VALLENEX.Utilities.Utils.getIdByC("POS", SocketManager.StationCode, dbas));
                        }
                        catch
                        {
                            posId = 0;
                        }
                        try
                        {
                            // The start time is removed when it is read, so a repeated completion
                            // for the same txnid finds no entry and does not write ClientId again.
                            // The elapsed time is truncated: a start 95.6 seconds ago gives 95.
                            if (SocketManager.CCD_TXNID_STARTTIME.ContainsKey(amountRequest.txnid.ToString()))
                            {
                                SocketManager.CCD_TXNID_STARTTIME.TryRemove(amountRequest.txnid.ToString(), out DateTime dtStart);
                                ClientIDUpdate = (int)(DateTime.Now - dtStart).TotalSeconds;
                            }

                            // A value of zero or less skips the update. The empty catch below
                            // swallows any error in this timing block, so a failed ClientId write
                            // never stops voucher creation.
                            if (ClientIDUpdate > 0)
                            {
                                // Stores the elapsed seconds in PayLog.ClientId for this txnid
                                // through the AGAS connection. The guarded close afterwards lets
                                // rsAGAS be opened again by the loader.
                                rsAGAS.Open(string.Format("Update Paylog Set ClientId = {0} Where txnid = {1};", ClientIDUpdate, amountRequest.txnid), Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                                if (rsAGAS.State != (int)ObjectStateEnum.adStateClosed) rsAGAS.Close();
                            }
                        }
                        catch
                        {

                        }

                        // Returns the PrZaltalio rows to be vouchered for this txnid and writes
                        // the amounts, quantity, ids, card number, tranType, product, flags and
                        // transaction date into the locals above. Every later step reads those
                        // values, so nothing after this line can move above it.
                        var listPrZaltalio = getListPrZaltalioToCreateVoucher(amountRequest.txnid, rsCCD, rsAGAS, dbasAGAS, ref isTH_BHTQ, ref custTaxAccPlus41x, ref wpId, ref britetorId, ref totalamount, ref actualamount, ref actualquantity, out licenseId, ref puId, ref cardNumber, ref tranType, ref prdC, ref product, out isFinish, out ayTransDate, ref plxidOfPointCust, ref isTH_VuotLuongDat);
                        // The plate comes from puId and is reused in the credit check, the
                        // order-fuel notify and the e-receipt.
                        licensePlate = CleanLicensePlate(puId);

                        // A non-positive date from the loader is replaced with the request date
                        // parsed by JALBEZA.localsetting.DateTimeParse.
                        if (ayTransDate <= 0)
                        {
                            ayTransDate = JALBEZA.localsetting.DateTimeParse(ref requestDate);
                        }

                        // An empty list skips all voucher work and goes to the "01" reply with an
                        // error log entry.
                        if (listPrZaltalio.Count > 0)
                        {
                            // The returned amounts are written back to PayLog before any voucher
                            // helper runs.
                            UpdateRetAmtToPaylog(listPrZaltalio, dbasAGAS);

                            // tranType "5" sends the rows to the credit and voucher path in the
                            // else branch. Every other tranType goes to the loyalty and payment
                            // path. The background loyalty send near the end also needs tichDiem
                            // to be false.
                            bool tichDiem = tranType != "5";

                            // Gets "-1" plus balanceStatus when that status parses as an int, so
                            // "01" gives "-101". An empty or non-numeric status leaves "-1". The
                            // result is passed to create411 and createE422.
                            string wrongInputStatus = "-1";
                            string balanceStatus = "", emailAddress = "", phone = "", customerName = "";
                            // Customer details come from the SocketManager.CCD_PLXID_INFO cache
                            // keyed by britetorId. A missing key or an empty id leaves all four
                            // values blank, and they are later used in the e-receipt and the
                            // balance-status check.
                            if (!string.IsNullOrEmpty(britetorId))
                            {
                                if(SocketManager.CCD_PLXID_INFO.ContainsKey(britetorId))
                                {
                                    SocketManager.CCD_PLXID_INFO.TryGetValue(britetorId, out PLXIDInfo plxidInfo);
                                    balanceStatus = plxidInfo.balanceStatus;
                                    emailAddress = plxidInfo.emailAddress;
                                    phone = plxidInfo.phone;
                                    customerName = plxidInfo.customerName;
                                }
                            }
                            wrongInputStatus += int.TryParse(balanceStatus, out _) ? balanceStatus : "";

                            StringBuilder msg = new StringBuilder();
                            string logLine = "";
                            bool is411Process = false, isTTCreated = false;
                            string EBVRefNum = "";
                            string voucherNo = "";
                            string customerCode = "";
                            string pumpT = "";
                            string allRefCode = "";
                            string refCode = "";
                            string creditMsg = "";
                            string creditResult = "02";
                            // True when the id or tax lookup finds a customer id above zero. It
                            // allows the fallback checkCreditLimit412 and checkCreditE422 checks
                            // when the ESC credit check fails.
                            bool isEcode = VALLENEX.Utilities.Utils.getCustIdFromBritetorIdOrTax(britetorId, rsCCD, false, false, false) > 0;

                            if (tichDiem)
                            {
                                // The rows are split three ways. tranType "1" or "19" goes to the
                                // non-discount list. Anything except "1" and "9" goes to the promo
                                // list, so "19" lands in both, but the non-discount branch is
                                // tested first. Only "9" goes to the 412 list used for points.
                                var listPrZaltalioNonDiscount = listPrZaltalio.Where(x => x.tranType == "1" || x.tranType == "19").ToList();
                                var listPrZaltalioPromoDiscount = listPrZaltalio.Where(x => !",1,9,9,".Contains("," + x.tranType + ",")).ToList();
                                var listPrZaltalio412 = listPrZaltalio.Where(x => x.tranType == "9").ToList();

                                bool is411Created = false;
                                // Payment info, tax number, terminal, reference number and card
                                // holder are taken from the first row. The 412 row may replace the
                                // last three before the loyalty record is built.
                                string PayInfo = listPrZaltalio?[0].PayInfo;
                                string TaxNumber = listPrZaltalio?[0].TaxNumber;
                                string BritetorIdType = listPrZaltalio?[0].BritetorIdType;
                                string tranTypeREV = "";
                                string tmID = listPrZaltalio?[0].TerminalID;
                                string PayRefNo = listPrZaltalio?[0].PayRefNo;
                                string CardHolderName = listPrZaltalio?[0].CardHolderName;

                                // britetorPoint becomes the points spent, taken from the first "9"
                                // row. dispAmt becomes the dispensed amount of the branch that
                                // runs.
                                long britetorPoint = 0;
                                decimal dispAmt = 0;
                                // isPointOnly stays true only when neither the non-discount nor
                                // the promo list has rows. In that case the points step and the
                                // order notify still run without any 411 voucher.
                                bool isPointOnly = true;
                                string orderCode = listPrZaltalio[0].OrderCode;

                                BritetorPaymentResponse britetorPaymentResponse = null;

                                #region TH Tich Diem + Co Giam gia(411)
                                // Non-discount rows create a 411 voucher directly, with no
                                // external payment call.
                                if (listPrZaltalioNonDiscount.Count > 0)
                                {
                                    is411Created = true;
                                    isPointOnly = false;
                                    tranTypeREV = listPrZaltalioNonDiscount[0].tranType;
                                    dispAmt = listPrZaltalioNonDiscount[0].dispamt;

                                    // create411 returns its results through ref parameters: the
                                    // processed flag, EBVRefNum, voucherNo, pumpT, refCode,
                                    // customerCode and a log text in msg. refCode is then added to
                                    // allRefCode so later notifications can list every voucher
                                    // code.
                                    create411("411", amt, listPrZaltalioNonDiscount, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, tranTypeREV, ayTransDate, wrongInputStatus, PayInfo, TaxNumber, BritetorIdType, puId, ref is411Process, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg);
                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - 411", msg.ToString()));
                                    allRefCode += refCode;

                                    // createTT2 runs only when the 411 voucher was processed.
                                    // refCode is cleared first, so the reply's responset stays
                                    // empty unless a later 701 or 416 call sets it again.
                                    if (is411Process)
                                    {
                                        refCode = "";
                                        msg.Clear();
                                        createTT2(listPrZaltalioNonDiscount, britetorId, wpId, dbas, amountRequest.txnid, tranTypeREV, ayTransDate, ref isTTCreated, ref EBVRefNum, ref voucherNo, ref msg);
                                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TT2", msg.ToString()));
                                    }
                                }
                                #endregion

                                #region TH Tich Diem + Co Giam Gia(EKM)
                                else if (listPrZaltalioPromoDiscount.Count > 0)
                                {
                                    isPointOnly = false;
                                    // Only the first promo row drives the payment request. Its
                                    // PayInfo is split on '^', with index 0 used as the customer
                                    // name and index 2 as the phone when there are more than two
                                    // parts.
                                    var p = listPrZaltalioPromoDiscount[0];
                                    tranTypeREV = p.tranType; dispAmt = p.dispamt;
                                    var payInfoEKM = p.PayInfo?.Split('^');
                                    string dateTimeNow = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss");

                                    List<ServerManager.Models.Product> lstProducts = new List<ServerManager.Models.Product>
                                    {
                                        new ServerManager.Models.Product
                                        {
                                            // The quantity is the amount divided by the unit
                                            // price, rounded to three places: 100000 / 23450 gives
                                            // 4.264. A donGia of zero throws
                                            // DivideByZeroException, which reaches the inner catch
                                            // and gives resultype "02".
                                            ProductId = p.productC,
                                            ProductName = p.productN,
                                            ProductQuantity = Math.Round((p.dispamt / p.donGia),3, MidpointRounding.AwayFromZero)
                                        }
                                    };
                                    // Each payment request gets a fresh Guid as its RequestId.
                                    // MoneyAmount is the dispensed amount truncated to long.
                                    BritetorPayment britetorPayment = new BritetorPayment
                                    {
                                        RequestId = Guid.NewGuid().ToString(),
                                        RequestDate = dateTimeNow,
                                        CusName = payInfoEKM?[0],
                                        PhoneNumber = payInfoEKM?.Length > 2 ? payInfoEKM[2] : "",
                                        IdNumber = p.TaxNumber,
                                        BritetorId = britetorId,
                                        TxnId = amountRequest.txnid.ToString(),
                                        StoreCode = SocketManager.dbConfig.POSC,
                                        OrderId = p.OrderCode,
                                        BankCode = p.BankCode,
                                        MoneyAmount = (long)p.dispamt,
                                        Products = lstProducts
                                    };
                                    // The result of InitPayment is stored in is411Created. It then
                                    // decides whether create411 runs in this branch and whether
                                    // the order-fuel notify runs later. britetorPaymentResponse
                                    // supplies DestAcc for the TT3 rows.
                                    is411Created = BritetorIdService.InitPayment(britetorPayment, out britetorPaymentResponse, tranTypeREV);
                                    // The failure title and content are the defaults and are
                                    // replaced on success. The amount uses N0 with the vi-VN
                                    // culture, which groups with dots, so 1234567 prints as
                                    // 1.234.567.
                                    var titleString = "THANH TOÁN KHÔNG THÀNH CÔNG";
                                    var contentString = "Đơn hàng " + p.OrderCode + " thanh toán không thành công số tiền " + p.dispamt.ToString("N0", new System.Globalization.CultureInfo("vi-VN")) + " tại " + SocketManager.dbConfig.POSC + " vào " + dateTimeNow;
                                    if (is411Created)
                                    {
                                        titleString = "THANH TOÁN THÀNH CÔNG";
                                        contentString = "Đơn hàng " + p.OrderCode + " thanh toán thành công số tiền " + p.dispamt.ToString("N0", new System.Globalization.CultureInfo("vi-VN")) + " tại " + SocketManager.dbConfig.POSC + " vào " + dateTimeNow;
                                    }
                                    // The payment notification is sent whether the payment
                                    // succeeded or failed. BritetorIds is null when britetorId is
                                    // empty, and otherwise holds the id without leading zeros:
                                    // "000123" becomes "123".
                                    WebUtility.APP_BRITETOR.PaymentNotify paymentNotify = new WebUtility.APP_BRITETOR.PaymentNotify
                                    {
                                        RequestId = Guid.NewGuid().ToString(),
                                        RequestDate = dateTimeNow,
                                        OrgCode = SocketManager.dbConfig.COMCODE,
                                        Title = titleString,
                                        Content = contentString,
                                        BritetorIds = !string.IsNullOrEmpty(britetorId) ? new List<string> { britetorId.TrimStart('0') } : null
                                    };
                                    // msg is reused as a log buffer, so it is cleared before each
                                    // helper writes its own text.
                                    msg.Clear();
                                    string ErrCode = "", Message = "";
                                    WebUtility.APP_BRITETOR.SendPaymentNotify(ref rsCCD, paymentNotify, ref ErrCode, ref Message, ref msg);
                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("SendPaymentNotify", msg.ToString()));

                                    // The 411 voucher for promo rows is created only after the
                                    // external payment call has succeeded.
                                    if (is411Created)
                                    {
                                        msg.Clear();
                                        create411("411", amt, listPrZaltalioPromoDiscount, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, tranTypeREV, ayTransDate, wrongInputStatus, PayInfo, TaxNumber, BritetorIdType, puId, ref is411Process, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg);
                                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - 411", msg.ToString()));
                                        allRefCode += refCode;

                                        if (is411Process)
                                        {
                                            refCode = "";
                                            msg.Clear();
                                            // Fetches the id of the T2011 row whose B column
                                            // equals the new EBVRefNum, so the TT3 rows can refer
                                            // back to the 411 voucher.
                                            long refI = long.Parse(VALLENEX.Utilities.Utils.getSQLValDefault(rsCCD, "Select Top 1 I from T2011 Where ET = 1 And B = "+ EBVRefNum));
                                            // Each promo row gets that id and the response's
                                            // DestAcc before createTT3 reads the list. DestAcc is
                                            // null when the response or its Data is null.
                                            listPrZaltalioPromoDiscount.ForEach(item => {
                                                item.ZaltalioRefI = refI;
                                                item.DestAcc = britetorPaymentResponse?.Data?.DestAcc;
                                            });
                                            SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - lstPrZaltalioKTM", JsonConvert.SerializeObject(listPrZaltalioPromoDiscount)));
                                            // The promo list's first tranType is passed here
                                            // rather than tranTypeREV, though both come from the
                                            // same first row.
                                            createTT3(listPrZaltalioPromoDiscount, britetorId, wpId, dbas, amountRequest.txnid, listPrZaltalioPromoDiscount[0].tranType, ayTransDate, ref isTTCreated, ref EBVRefNum, ref voucherNo, ref msg);
                                            SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TT3", msg.ToString()));
                                        }
                                    }
                                }
                                #endregion

                                // The points step runs either after a processed 411 voucher or in
                                // the point-only case. A failed 411 in either branch skips it.
                                if (is411Process || isPointOnly)
                                {
                                    // There is a 701 step whenever any row has tranType "9". Its
                                    // first row supplies tranTypeREV if that is still blank, and
                                    // also the points spent, terminal id, reference number and
                                    // card holder.
                                    var is701Process = listPrZaltalio412.Count > 0;
                                    if (string.IsNullOrEmpty(tranTypeREV) && is701Process)
                                    {
                                        tranTypeREV = listPrZaltalio412[0].tranType;
                                    }
                                    if (is701Process)
                                    {
                                        britetorPoint = (long)listPrZaltalio412[0].dispamt;
                                        tmID = listPrZaltalio412[0].TerminalID;
                                        PayRefNo = listPrZaltalio412[0].PayRefNo;
                                        CardHolderName = listPrZaltalio412[0].CardHolderName;
                                    }

                                    #region Call API để tý điểm
                                    // PayType is 5 when points were spent and 1 otherwise.
                                    // TransType falls back to 1 and TransSubType to 101 when
                                    // parsing fails. SearchType is 5 only when there is a card
                                    // number. InvoiceCode carries the voucher codes joined so far.
                                    var sendSingleBritetorTrans = new ServerManager.Models.BritetorTransRecord
                                    {
                                        BritetorId = britetorId.TrimStart('0'),
                                        TransType = short.TryParse(tranTypeREV, out var transType) ? transType : 1,
                                        PayType = britetorPoint > 0 ? 5 : 1,
                                        ProductId = prdC,
                                        ProductUnit = "lít",
                                        ProductQuantity = (double)actualquantity,
                                        Amount = (long)dispAmt,
                                        RemainingAmount = 0,
                                        PointEarned = 0,
                                        PointSpent = britetorPoint,
                                        AppId = "ZALTALIO",
                                        TxnId = amountRequest.txnid.ToString(),
                                        StoreName = SocketManager.dbConfig.POSNAME,
                                        StoreCode = SocketManager.dbConfig.POSC,
                                        Note = "Khách thanh toán bằng app",
                                        PartnerId = null,
                                        InvoiceCode = allRefCode,
                                        TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                        OrderType = 4,
                                        HoldId = orderCode,
                                        TransSubType = int.TryParse(TransSubType.GetTransSubType(tranTypeREV), out var transSubType) ? transSubType : 101,
                                        PosID = tmID,
                                        PosRefNum = PayRefNo,
                                        SearchType = string.IsNullOrEmpty(cardNumber) ? (int?)null : 5,
                                        SearchValue = cardNumber,
                                        CardNo = CardHolderName
                                    };
                                    // The loyalty record is sent whether or not there are "9"
                                    // rows. The call also splits listPrZaltalio412 into two output
                                    // lists, and those lists are only used when there is a 701
                                    // step.
                                    var isSent = BritetorIdService.SendSingleBritetorTransAndHandel(sendSingleBritetorTrans, listPrZaltalio412, out var lstPrZaltalioDT, out var lstPrZaltalio701);

                                    // Without "9" rows nothing else happens here, and the send
                                    // above is the only effect of this step.
                                    if (is701Process)
                                    {
                                        // The 701 and 416 vouchers are created only after a
                                        // successful send. A failed send marks the rows for later
                                        // handling instead.
                                        if (isSent)
                                        {
                                            // Each voucher's refCode is added with a leading
                                            // comma, and only when the helper reports that it was
                                            // created.
                                            if (lstPrZaltalio701 != null && lstPrZaltalio701.Count > 0)
                                            {
                                                msg.Clear();
                                                var Created701 = false;
                                                create701("701", amt, lstPrZaltalio701, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, lstPrZaltalio701[0].tranType, ayTransDate, PayInfo, TaxNumber, BritetorIdType, puId, ref Created701, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg, 4);
                                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - 701", msg.ToString()));
                                                if (Created701)
                                                {
                                                    allRefCode += "," + refCode;
                                                }
                                            }
                                            // The same create701 helper is called with "416" for
                                            // the second list returned by the send.
                                            if (lstPrZaltalioDT != null && lstPrZaltalioDT.Count > 0)
                                            {
                                                msg.Clear();
                                                var Created416 = false;
                                                create701("416", amt, lstPrZaltalioDT, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, lstPrZaltalioDT[0].tranType, ayTransDate, PayInfo, TaxNumber, BritetorIdType, puId, ref Created416, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg, 4);
                                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - 416", msg.ToString()));
                                                if (Created416)
                                                {
                                                    allRefCode += "," + refCode;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // A failed send records the "9" rows through
                                            // MarkToSaleLogPrePare under "701" so they are not
                                            // lost.
                                            MarkToSaleLogPrePare(dbas, rsCCD, listPrZaltalio412, amountRequest.txnid, wpId, britetorId, "701", 4);
                                        }
                                    }
                                    #endregion
                                }

                                // is411Created is already true in the non-discount branch even if
                                // create411 failed, so that case still sends the order-fuel
                                // notify. In the promo branch the notify needs InitPayment to have
                                // succeeded.
                                if (is411Created || isPointOnly)
                                {
                                    // PayInfo comes from the first row and is split on '^'. Index
                                    // 2 is read as the phone only when there are more than two
                                    // parts.
                                    string[] PayInfoSplit = PayInfo.Split('^');
                                    string notifyErrCode = "";
                                    string notifyMessage = "";
                                    // billingLookupCode trims commas at both ends of the joined
                                    // codes. When the 411 refCode was empty, ",A,B" becomes "A,B".
                                    // Quantities and amounts match the loyalty record above.
                                    var orderFuelNotify = new WebUtility.APP_BRITETOR.BritetorOrderFuelNotify
                                    {
                                        requestId = Guid.NewGuid().ToString(),
                                        requestDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                        britetorId = britetorId.TrimStart('0'),
                                        licensePlate = licensePlate,
                                        phoneNumber = PayInfoSplit.Length > 2 ? PayInfoSplit[2] : "",
                                        orderCode = orderCode,
                                        storeCode = SocketManager.dbConfig.POSC,
                                        storeName = SocketManager.dbConfig.POSNAME,
                                        storeAddress = SocketManager.dbConfig.POSADD,
                                        productCode = prdC,
                                        productName = product,
                                        amount = dispAmt,
                                        quantityBuy = (double)actualquantity,
                                        finishTime = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                        paymentType = short.TryParse(tranTypeREV, out var paymentType) ? paymentType : 1,
                                        pointSave = britetorPoint,
                                        txnId = amountRequest.txnid.ToString(),
                                        billingLookupCode = allRefCode.Trim(',')
                                    };
                                    msg.Clear();
                                    // A successful notify stores "1" as the app-notify state for
                                    // this txnid. A failed one stores the returned error code
                                    // instead.
                                    if (WebUtility.APP_BRITETOR.SendOrderFuelNotify(ref rsCCD, orderFuelNotify, ref notifyErrCode, ref notifyMessage, ref msg))
                                    {
                                        PaylogRepository.UpdateSendAppNotifyState("1", amountRequest.txnid.ToString());
                                    }
                                    else
                                    {
                                        PaylogRepository.UpdateSendAppNotifyState(notifyErrCode, amountRequest.txnid.ToString());
                                    }
                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("SendOrderFuelNotify", msg.ToString()));
                                }
                            }
                            else
                            {
                                // This branch handles tranType "5": an optional credit check, then
                                // a 411 or E422 voucher, then the ESC and Portal pushes.
                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - Check isTH_BHTQ: ", isTH_BHTQ.ToString() + "Check isTH_VuotLuongDat: " + isTH_VuotLuongDat.ToString()));
                                // The credit checks run only when both flags from the loader are
                                // true. Otherwise the voucher is created with no credit check at
                                // all.
                                if (isTH_BHTQ && isTH_VuotLuongDat)
                                {
                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - Check creditLimit412: ",
                                        "ayTransDate " + ayTransDate + " posId " + posId + " britetorId " + britetorId +
                                        " productId " + long.Parse(listPrZaltalio[0].productId ?? "0") + " productC " + listPrZaltalio[0].productC +
                                        " actualamount " + actualamount + " actualquantity " + actualquantity));
                                    // The ESC credit check runs first. Only the first row's
                                    // product id (null treated as "0") and product code are sent,
                                    // together with the loader's total amount and quantity.
                                    bool creditOk = checkCreditLimit412ESC(ayTransDate, "411", "T2011", posId, britetorId, long.Parse(listPrZaltalio[0].productId ?? "0"), listPrZaltalio[0].productC, ref rsCCD, actualamount, actualquantity, licensePlate, SocketManager.dbConfig.POSC, SocketManager.dbConfig.COMCODE, ref creditMsg);
                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - creditLimit412 Vuot luong dat: ", creditOk.ToString()));
                                    if (creditOk)
                                    {
                                        creditResult = "00";
                                    }
                                    else if (!creditMsg.Contains("PortalErrCode=02-002-04"))
                                    {
                                        // This fallback runs only when the ESC message lacks that
                                        // portal error code. When the code is present,
                                        // creditResult keeps its default "02". checkCreditLimit412
                                        // itself runs only for customers found by the isEcode
                                        // lookup.
                                        if (isEcode)
                                        {
                                            creditOk = checkCreditLimit412(ayTransDate, "411", "T2011", posId, britetorId, long.Parse(listPrZaltalio[0].productId ?? "0"), ref rsCCD, actualamount, actualquantity, ref creditMsg);
                                        }
                                        if (creditOk)
                                        {
                                            creditResult = "00";
                                        }
                                        else if (isEcode && actualquantity > 0)
                                        {
                                            // The E422 quantity check is the last fallback. It
                                            // runs only for customers found by the lookup, and
                                            // only when some quantity was dispensed. On success
                                            // the credit message is cleared.
                                            if (checkCreditE422(ayTransDate, posId, britetorId, long.Parse(listPrZaltalio[0].productId ?? "0"), ref rsCCD, actualquantity, ref creditMsg))
                                            {
                                                creditMsg = "";
                                                creditResult = "00";
                                            }
                                            else
                                            {
                                                creditResult = "02";
                                            }
                                        }
                                    }

                                    // Any result other than "00" skips voucher creation and marks
                                    // the rows through MarkToSaleLogPrePare.
                                    if (creditResult == "00")
                                    {
                                        // custTaxAccPlus41x may have been changed by the loader.
                                        // Only "411" uses create411, with empty payment info, and
                                        // every other value uses createE422.
                                        if (custTaxAccPlus41x == "411")
                                        {
                                            create411(custTaxAccPlus41x, amt, listPrZaltalio, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, tranType, ayTransDate, wrongInputStatus, "", "", "", puId, ref is411Process, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg);
                                        }
                                        else
                                        {
                                            createE422(custTaxAccPlus41x, amt, listPrZaltalio, britetorId, wpId, rsCCD, dbas, amountRequest.txnid,
                                                tranType, ayTransDate, wrongInputStatus, ref is411Process, ref EBVRefNum, ref voucherNo, ref customerCode, ref msg);
                                        }

                                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", msg.ToString()));
                                        // The ESC and Portal pushes run only after the voucher was
                                        // processed. Their errors are logged and not rethrown, so
                                        // the reply stays "00".
                                        if (is411Process)
                                        {
                                            try
                                            {
                                                string contractNo = "";
                                                List<WebUtility.ESC.PProduct> escProducts = new List<WebUtility.ESC.PProduct>();
                                                // Each row becomes one Portal product line.
                                                // contractNo is overwritten on every pass, so the
                                                // last row's value is the one used. A QuotaId that
                                                // is not numeric throws, and the catch below logs
                                                // it.
                                                foreach (PrZaltalio prZaltalio in listPrZaltalio)
                                                {
                                                    contractNo = prZaltalio.ContractNo;
                                                    escProducts.Add(new WebUtility.ESC.PProduct(prZaltalio.productC, prZaltalio.productN, Math.Round(prZaltalio.dispamt / prZaltalio.donGia, 3, MidpointRounding.AwayFromZero), prZaltalio.donGia, prZaltalio.dispamt, long.Parse(prZaltalio.QuotaId), prZaltalio.custQuotaId));
                                                }
                                                // The pushes happen only when a contract number
                                                // exists and the AreaScope of its credit area,
                                                // matched to the row in V_CUST2POS with that id,
                                                // equals "1".
                                                if (!string.IsNullOrEmpty(contractNo) && VALLENEX.Utilities.Utils.getSQLVal(rsCCD, string.Format("SELECT CA.AreaScope FROM MD.CreditArea CA INNER JOIN V_CUST2POS C2P On CA.I = C2P.ROLE WHERE C2P.I = {0}", contractNo)).CompareTo("1") == 0)
                                                {
                                                    bool escError = false;
                                                    string escCode = "";
                                                    string escMessage = "";
                                                    bool portalError = false;
                                                    string portalCode = "";
                                                    string portalMessage = "";
                                                    string portalLog = "";
                                                    // Only the part of voucherNo before the first dot is
                                                    // sent to ESC, so "X.2" becomes "X". EBVRefNum must
                                                    // parse as a long.
                                                    WebUtility.ESC.PutESC(ref rsCCD, SocketManager.dbConfig.POSID, SocketManager.dbConfig.COMCODE, ref escError, ref escCode, ref escMessage, false, voucherNo.Split('.')[0], long.Parse(EBVRefNum), false);
                                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT ESC: " + (escError ? string.Format("ERR - {0}", escMessage) : "OK")));
                                                    // PutPortalWithAuthen receives ayTransDate and the
                                                    // product list by ref, and its result comes back
                                                    // through portalError, portalCode, portalMessage and
                                                    // portalLog.
                                                    WebUtility.ESC.PutPortalWithAuthen(ref rsCCD, ref portalError, ref portalCode, ref portalMessage, contractNo, voucherNo, long.Parse(EBVRefNum), amountRequest.txnid, false, ref ayTransDate, ref escProducts, ref portalLog, britetorId, SocketManager.dbConfig.COMCODE, SocketManager.dbConfig.POSC, SocketManager.dbConfig.POSNAME, customerCode, puId, "", false);
                                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL: " + (portalError ? "ERR" : "OK")));
                                                    // The textarea tags in the Portal log are swapped
                                                    // for line breaks so the log reads as plain text.
                                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL LOG: " + portalLog.Replace("<textarea>", "\n\r").Replace("</textarea>", "")));
                                                    if (portalError)
                                                    {
                                                        SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL MSG: " + portalMessage));
                                                    }
                                                }
                                            }
                                            catch (Exception escEx)
                                            {
                                                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest - TTDL", "Lỗi xử lý ESC hoặc Portal: " + escEx));
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Failed credit rows are recorded under the account code
                                        // in custTaxAccPlus41x, the same code that would have
                                        // picked create411 or createE422.
                                        MarkToSaleLogPrePare(dbas, rsCCD, listPrZaltalio, amountRequest.txnid, wpId, britetorId, custTaxAccPlus41x, 4);
                                    }
                                }
                                else
                                {
                                    // Without the two flags the voucher is created at once. This
                                    // block matches the credit-passed block above, except for the
                                    // product quantity.
                                    if (custTaxAccPlus41x == "411")
                                    {
                                        create411(custTaxAccPlus41x, amt, listPrZaltalio, britetorId, wpId, rsCCD, dbas, amountRequest.txnid, tranType, ayTransDate, wrongInputStatus, "", "", "", puId, ref is411Process, ref EBVRefNum, ref voucherNo, ref pumpT, ref refCode, ref customerCode, ref msg);
                                    }
                                    else
                                    {
                                        createE422(custTaxAccPlus41x, amt, listPrZaltalio, britetorId, wpId, rsCCD, dbas, amountRequest.txnid,
                                            tranType, ayTransDate, wrongInputStatus, ref is411Process, ref EBVRefNum, ref voucherNo, ref customerCode, ref msg);
                                    }

                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", msg.ToString()));
                                    if (is411Process)
                                    {
                                        try
                                        {
                                            string contractNo = "";
                                            List<WebUtility.ESC.PProduct> escProducts = new List<WebUtility.ESC.PProduct>();
                                            foreach (PrZaltalio prZaltalio in listPrZaltalio)
                                            {
                                                contractNo = prZaltalio.ContractNo;
                                                // Unlike the credit-checked block, the quantity here
                                                // is RetQty when it is positive. Otherwise it is the
                                                // amount divided by the unit price, rounded to three
                                                // places.
                                                escProducts.Add(new WebUtility.ESC.PProduct(prZaltalio.productC, prZaltalio.productN, Math.Round(prZaltalio.RetQty > 0 ? prZaltalio.RetQty : prZaltalio.dispamt / prZaltalio.donGia, 3, MidpointRounding.AwayFromZero), prZaltalio.donGia, prZaltalio.dispamt, long.Parse(prZaltalio.QuotaId), prZaltalio.custQuotaId));
                                            }
                                            if (!string.IsNullOrEmpty(contractNo) && VALLENEX.Utilities.Utils.getSQLVal(rsCCD, string.Format("SELECT CA.AreaScope FROM MD.CreditArea CA INNER JOIN V_CUST2POS C2P On CA.I = C2P.ROLE WHERE C2P.I = {0}", contractNo)).CompareTo("1") == 0)
                                            {
                                                bool escError = false;
                                                string escCode = "";
                                                string escMessage = "";
                                                bool portalError = false;
                                                string portalCode = "";
                                                string portalMessage = "";
                                                string portalLog = "";
                                                WebUtility.ESC.PutESC(ref rsCCD, SocketManager.dbConfig.POSID, SocketManager.dbConfig.COMCODE, ref escError, ref escCode, ref escMessage, false, voucherNo.Split('.')[0], long.Parse(EBVRefNum), false);
                                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT ESC: " + (escError ? string.Format("ERR - {0}", escMessage) : "OK")));
                                                WebUtility.ESC.PutPortalWithAuthen(ref rsCCD, ref portalError, ref portalCode, ref portalMessage, contractNo, voucherNo, long.Parse(EBVRefNum), amountRequest.txnid, false, ref ayTransDate, ref escProducts, ref portalLog, britetorId, SocketManager.dbConfig.COMCODE, SocketManager.dbConfig.POSC, SocketManager.dbConfig.POSNAME, customerCode, puId, "", false);
                                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL: " + (portalError ? "ERR" : "OK")));
                                                SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL LOG: " + portalLog.Replace("<textarea>", "\n\r").Replace("</textarea>", "")));
                                                if (portalError)
                                                {
                                                    SocketManager.threadWriteToFile.Enqueue(new EventLog("CMDPumpCompleteRequest - TTDL", "PUT PORTAL MSG: " + portalMessage));
                                                }
                                            }
                                        }
                                        catch (Exception escEx)
                                        {
                                            SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest - TTDL", "Lỗi xử lý ESC hoặc Portal: " + escEx));
                                        }
                                    }
                                }
                            }
                            // logLine is never assigned after its empty start, so this prints an
                            // empty line.
                            Console.WriteLine(logLine);
                            // amountkey carries the loader's totalamount, while totalamount
                            // carries actualamount, both truncated to long. responset holds
                            // whatever refCode last held, which can be empty after a TT step or a
                            // code from a 701 or 416 call.
                            jsonResult = JObject.FromObject(new
                            {
                                apiname = amountRequest.apiname,
                                requestid = amountRequest.requestid,
                                responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                resultype = "00",
                                txnid = amountRequest.txnid,
                                amountkey = (long)(totalamount),
                                totalamount = (long)actualamount,
                                totalquantity = Math.Round(actualquantity, 3, MidpointRounding.AwayFromZero),
                                isready = 0,
                                pumpt = pumpT,
                                responset = refCode
                            });

                            // The second connection is closed before the background threads start.
                            // They write through DatabaseUtils.executeSQL and do not touch rsCCD
                            // or dbas. The finally block checks the state again before closing.
                            if (rsCCD.State != (int)ObjectStateEnum.adStateClosed) rsCCD.Close();
                            DBUtils.CloseDB(ref dbas);

                            // The background loyalty send happens only for finished transactions
                            // on the tranType "5" path. Loyalty-path transactions already sent
                            // their record above.
                            if (isFinish && !tichDiem)
                            {
                                // Nothing is sent when both the customer id and the card number
                                // are empty.
                                if (!string.IsNullOrEmpty(britetorId) || !string.IsNullOrEmpty(cardNumber))
                                {
                                    // When there is no separate point customer, or it is the same
                                    // id, the record goes to britetorId. A different point
                                    // customer is handled in the else branch.
                                    if (string.IsNullOrEmpty(plxidOfPointCust) || britetorId == plxidOfPointCust)
                                    {
                                        // An empty balance status, or one equal to "01" or "11",
                                        // allows the send. Any other cached status skips it
                                        // silently.
                                        if (balanceStatus == "" || balanceStatus == "01" || balanceStatus == "11")
                                        {
                                            // The thread captures the locals and runs after the
                                            // reply has been returned. Its exceptions are logged
                                            // inside the thread and never reach the caller.
                                            new Thread(() => {
                                                try
                                                {
                                                    var sendSingleBritetorTrans = new ServerManager.Models.BritetorTransRecord
                                                    {
                                                        BritetorId = britetorId.TrimStart('0'),
                                                        TransType = short.TryParse(tranType, out var transType) ? transType : 1,
                                                        PayType = 1,
                                                        ProductId = prdC,
                                                        ProductUnit = "lít",
                                                        ProductQuantity = (double)actualquantity,
                                                        Amount = (long)actualamount,
                                                        RemainingAmount = 0,
                                                        PointEarned = 0,
                                                        PointSpent = 0,
                                                        AppId = "ZALTALIO",
                                                        TxnId = amountRequest.txnid.ToString(),
                                                        StoreName = SocketManager.dbConfig.POSNAME,
                                                        StoreCode = SocketManager.dbConfig.POSC,
                                                        Note = amountRequest.note,
                                                        PartnerId = null,
                                                        InvoiceCode = allRefCode,
                                                        TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                                        OrderType = 4,
                                                        TransSubType = int.TryParse(TransSubType.GetTransSubType(tranType), out var transSubType) ? transSubType : 101,
                                                        PosID = listPrZaltalio?[0].TerminalID,
                                                        PosRefNum = listPrZaltalio?[0].PayRefNo,
                                                        SearchType = string.IsNullOrEmpty(cardNumber) ? (int?)null : 5,
                                                        SearchValue = cardNumber,
                                                        CardNo = listPrZaltalio?[0].CardHolderName
                                                    };
                                                    var tran = sendSingleBritetorTrans;
                                                    var Message = "";
                                                    var ErrCode = "";
                                                    var CustCode = "";
                                                    long britetorPoint = 0;

                                                    // The points and customer code come back through ref
                                                    // parameters. Only CustCode is used, in the PayLog
                                                    // update.
                                                    var success = BritetorIdService.SendSingleBritetorTrans(tran, ref ErrCode, ref Message, ref britetorPoint, ref CustCode);
                                                    var log = ErrCode + " : " + Message;

                                                    string sql = "";
                                                    if (success)
                                                    {
                                                        // A successful send sets SendBritetorStatus to 1.
                                                        // CustCode is written only when the column is still
                                                        // null, because of COALESCE, and its single quotes
                                                        // are doubled, so a'b is stored from a''b.
                                                        sql += $"UPDATE PayLog SET SendBritetorStatus = 1{(!string.IsNullOrEmpty(CustCode) ? $", CustCode = COALESCE(CustCode, N'{CustCode.Replace("'", "''")}')" : "")} WHERE TxnId = {tran.TxnId}; ";
                                                    }
                                                    else
                                                    {
                                                        // A failed send sets status -2 and stores the text
                                                        // "ErrCode : Message" with its quotes doubled.
                                                        sql += "Update Paylog set SendBritetorStatus = -2, SendBritetorMsg = " + (string.IsNullOrEmpty(log) ? "null" : "N'" + log.Replace("'", "''") + "'") + " where Txnid = " + tran.TxnId;
                                                    }
                                                    if (sql != "")
                                                    {
                                                        long la = 0;
                                                        DatabaseUtils.executeSQL("SendLogToBRITETOR", sql, "PayLog", ref la, "U", SocketManager.threadWriteToFile);
                                                    }
                                                }
                                                catch (Exception e)
                                                {
                                                    SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest", "SendSingleBritetorTrans - Tich Diem failed:" + e));
                                                }
                                            }).Start();
                                        }
                                    }
                                    else
                                    {
                                        // The record is sent under plxidOfPointCust instead of
                                        // britetorId, with no balance-status check. All other
                                        // fields match the thread above.
                                        new Thread(() => {
                                            try
                                            {
                                                var sendSingleBritetorTrans = new ServerManager.Models.BritetorTransRecord
                                                {
                                                    BritetorId = plxidOfPointCust.TrimStart('0'),
                                                    TransType = short.TryParse(tranType, out var transType) ? transType : 1,
                                                    PayType = 1,
                                                    ProductId = prdC,
                                                    ProductUnit = "lít",
                                                    ProductQuantity = (double)actualquantity,
                                                    Amount = (long)actualamount,
                                                    RemainingAmount = 0,
                                                    PointEarned = 0,
                                                    PointSpent = 0,
                                                    AppId = "ZALTALIO",
                                                    TxnId = amountRequest.txnid.ToString(),
                                                    StoreName = SocketManager.dbConfig.POSNAME,
                                                    StoreCode = SocketManager.dbConfig.POSC,
                                                    Note = amountRequest.note,
                                                    PartnerId = null,
                                                    InvoiceCode = allRefCode,
                                                    TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                                    OrderType = 4,
                                                    TransSubType = int.TryParse(TransSubType.GetTransSubType(tranType), out var transSubType) ? transSubType : 101,
                                                    PosID = listPrZaltalio?[0].TerminalID,
                                                    PosRefNum = listPrZaltalio?[0].PayRefNo,
                                                    SearchType = string.IsNullOrEmpty(cardNumber) ? (int?)null : 5,
                                                    SearchValue = cardNumber,
                                                    CardNo = listPrZaltalio?[0].CardHolderName
                                                };
                                                var tran = sendSingleBritetorTrans;
                                                var Message = "";
                                                var ErrCode = "";
                                                var CustCode = "";
                                                long britetorPoint = 0;

                                                var success = BritetorIdService.SendSingleBritetorTrans(tran, ref ErrCode, ref Message, ref britetorPoint, ref CustCode);
                                                var log = ErrCode + " : " + Message;

                                                string sql = "";
                                                if (success)
                                                {
                                                    sql += $"UPDATE PayLog SET SendBritetorStatus = 1{(!string.IsNullOrEmpty(CustCode) ? $", CustCode = COALESCE(CustCode, N'{CustCode.Replace("'", "''")}')" : "")} WHERE TxnId = {tran.TxnId}; ";
                                                }
                                                else
                                                {
                                                    sql += "Update Paylog set SendBritetorStatus = -2, SendBritetorMsg = " + (string.IsNullOrEmpty(log) ? "null" : "N'" + log.Replace("'", "''") + "'") + " where Txnid = " + tran.TxnId;
                                                }
                                                if (sql != "")
                                                {
                                                    long la = 0;
                                                    DatabaseUtils.executeSQL("SendLogToBRITETOR", sql, "PayLog", ref la, "U", SocketManager.threadWriteToFile);
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest", "SendSingleBritetorTrans - Tich Diem failed:" + e));
                                            }
                                        }).Start();
                                    }
                                }

                            }
                            // The e-receipt uses the first row's terminal, merchant and sale
                            // price, together with the cached customer details. It is sent on its
                            // own thread, and the empty catch only covers starting that thread.
                            if (sendEReceiptNow)
                            {
                                var eReTRan = new EReceiptTran()
                                {
                                    paymentProcess = amountRequest.pumptrantype,
                                    tranType = tranType,
                                    terminalId = listPrZaltalio[0].TerminalID,
                                    merchantId = listPrZaltalio[0].MerchantID,
                                    txnId = amountRequest.txnid.ToString(),
                                    britetorId = britetorId,
                                    licensePlate = licensePlate,
                                    tranDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                    workPeriodId = wpId,
                                    product = product,
                                    trace = amountRequest.txnid.ToString(),
                                    customerName = customerName,
                                    identityId = null,
                                    emailAddress = emailAddress,
                                    foneNumber = phone,
                                    dataSignature = "",
                                    totalAmount = actualamount,
                                    totalQuantity = actualquantity,
                                    bonusQuantity = 0,
                                    retailUnitPrice = listPrZaltalio[0].SalePrice,
                                    revertAmount = 0,
                                    revertType = null,
                                    bonusAmount = 0,
                                    quantity = actualquantity,
                                    unitPrice = listPrZaltalio[0].SalePrice,
                                    amount = actualamount
                                };
                                try
                                {
                                    new Thread(() =>
                                    {
                                        string eReceiptCode = "";
                                        Utilities.Utils.SendEReceipt(eReTRan.ToJObjectRequest(), ref eReceiptCode);
                                    }).Start();

                                }
                                catch { }
                            }
                        }
                        else
                        {
                            // No rows to voucher gives resultype "01" with zero amounts. Unlike
                            // the "2" branch, this reply has no bonusamount field.
                            jsonResult = JObject.FromObject(new
                            {
                                apiname = amountRequest.apiname,
                                requestid = amountRequest.requestid,
                                responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                resultype = "01",
                                txnid = amountRequest.txnid,
                                amountkey = 0,
                                totalamount = 0,
                                totalquantity = 0
                            });
                            // The log entry records the txnid so the missing pump log can be
                            // traced.
                            SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest - TTDL", "Chưa có log bơm txnid = " + amountRequest.txnid + " (Trường hợp có rồi thì check resulttype)"));
                        }
                    }
                }
                catch (Exception exs)
                {
                    // Any error after the request was read gives resultype "02", with the
                    // exception text in message. The finally below still closes both connections.
                    jsonResult = JObject.FromObject(new
                    {
                        apiname = amountRequest.apiname,
                        requestid = amountRequest.requestid,
                        responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                        resultype = "02",
                        message = "Xay ra loi khi tinh toan! " + exs.ToString()
                    });
                    SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest", "Lỗi chung: " + exs.ToString()));
                }
                finally
                {
                    // Every recordset close is guarded by its state. dbas is closed only when it
                    // is not null and still open, because the success path may already have closed
                    // it.
                    if (rsAGAS.State != (int)ObjectStateEnum.adStateClosed) rsAGAS.Close();
                    DBUtils.CloseDB(ref dbasAGAS);
                    if (rsCCD.State != (int)ObjectStateEnum.adStateClosed) rsCCD.Close();
                    if (dbas != null && dbas.State != (int)ObjectStateEnum.adStateClosed) DBUtils.CloseDB(ref dbas);
                }
            }
            catch (Exception ex)
            {
                // This reply is used only when the request could not be read or set up, so apiname
                // and requestid are fixed values.
                jsonResult = JObject.FromObject(new
                {
                    apiname = "zaltalio_pumpcompleterequest",
                    requestid = "31",
                    responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                    message = ex.ToString()
                });
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest", "JObject to AmountRequest " + ex));
            }
            // Returns null when pumptrantype matched no branch, and a reply object in every other
            // case, including errors.
            return jsonResult;
        }

    }
}
