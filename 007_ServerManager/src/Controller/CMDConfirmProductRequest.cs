/*
 * Handles a confirm-product request by turning the JSON into an AmountRequest, opening two ADODB
 * connections and asking CMDPumpCompleteRequest.getListPrZaltalioToCreateVoucher for the pump
 * records of the transaction id, plus the customer, amount and payment details it returns through
 * ref and out parameters. When records come back, it may first send one transaction through
 * BritetorIdService and write the outcome to PayLog. It then creates the voucher either locally
 * through EGASTT or through Utils.CallZaltalioCreateTransaction, depending on serverConfig. A
 * reply starting with "OKC" leads to a success response, a PayLog update and, for credit customers
 * in area scope "1", ESC and portal submissions. Each outcome becomes a JObject with a status
 * code.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using Newtonsoft.Json.Linq;
using ServerManager.Models;
using ADODB;
using JALBEZA;
using VALLENEX;
using VALLENEX.Model;
using ServerManager.Utilities;
using System.Windows.Forms;
using System.Net.Sockets;
using System.Net;

namespace ServerManager.Controller
{
    /// <summary>
    /// Holds no instance state; the single static handler reads shared configuration from
    /// SocketManager and queues its log entries on SocketManager.threadWriteToFile.
    /// </summary>
    public class CMDConfirmProductRequest
    {
        /// <summary>
        /// Returns status "00" when a voucher is created, "01" when creation fails or there are no
        /// records to invoice, "02" when anything inside the inner try throws, and "31" when the
        /// request cannot be converted or a connection cannot be opened. Exceptions from the body
        /// are turned into responses instead of reaching the caller.
        /// </summary>
        public static JObject responseConfirmProductRequest(JObject request)
        {
            // Each branch below assigns this, including both catch blocks.
            JObject response = null;
            try
            {
                // Dữ liệu truyền vào
                AmountRequest req = request.ToObject<AmountRequest>();

                // Both connections are opened before the inner try, so a failure here is reported
                // by the outer catch as status "31" and the inner finally never runs for it.
                Connection dbAgas = null;
                Recordset rsAgas = new Recordset();
				Common.Utilities.DBUtils.OpenDBAgas(ref dbAgas);
                rsAgas.ActiveConnection = dbAgas;

                // This main connection backs rs, is handed to EGASTT for local voucher creation
                // and is used for the credit-area lookup in the electronic-payment step.
                Connection db = null;
                Common.Utilities.DBUtils.OpenDB(ref db);
                Recordset rs = new Recordset();
                rs.ActiveConnection = db;

                try
                {
                    // These defaults and empty values matter only when the helper call below
                    // leaves them unchanged; form, wsId, custCode, the three amounts and the other
                    // ref arguments are overwritten by the helper, while invoiceNo, LinkToBritetor
                    // and tranDate are always assigned through out.
                    string DateOrder = "T2011";
                    string form = "412";
                    decimal sysAmt = 0;
                    decimal sysV = 0;
                    decimal sysLit = 0;
                    string productCode = "";
                    string invoiceNo;
                    string adjustFrom = "";
                    string paymentMethod = "";
                    string searchValue = "";
                    string custCode = "";
                    string custName = "";
                    string wsId = "";
                    string dateFrom = req.requestdate.Replace("-", "/");
                    long tranDate = 0;
                    bool LinkToBritetor = false;
                    bool sendBritetorSuccess = false;
                    string cardType = "";
                    bool isAdjustOldTransaction = false;
                    bool hasConnectPqbApi = false;


                    // __Tạo hóa đơn__ //
                    if (rsAgas.State != 0) rsAgas.Close();

                    // Check để kiểm tra nếu TxnId đó đã được tạo YCCN thì sẽ k gửi thêm nữa.
                    // Nếu chưa được tạo YCCN thì sẽ tạo và lấy dữ liệu
                    var prZaltalioLst = CMDPumpCompleteRequest.getListPrZaltalioToCreateVoucher(
                           req.txnid
                        , rs
                        , rsAgas
                        , dbAgas
                        , ref isAdjustOldTransaction
                        , ref form
                        , ref wsId
                        , ref custCode
                        , ref sysV
                        , ref sysAmt
                        , ref sysLit
                        , out invoiceNo
                        , ref adjustFrom
                        , ref searchValue
                        , ref paymentMethod
                        , ref productCode
                        , ref custName
                        , out LinkToBritetor
                        , out tranDate
                        , ref cardType
                        , ref hasConnectPqbApi
                        );

                    // tranDate comes back from the helper through out; when it is zero or
                    // negative, dateFrom is normalised in place by DateTimeParse instead.
                    if (tranDate <= 0)
                    {
                        JALBEZA.localsetting.DateTimeParse(ref dateFrom);
                    }

                    // Tạo chứng từ mới
                    if (prZaltalioLst.Count > 0)
                    {
                        // invoiceBalanceStatus stays "" when custCode is empty or has no entry in
                        // the CCD_PLXID_INFO cache, and an empty status still allows the send
                        // below.
                        PLXIDInfo BritetorIdInfo;
                        var invoiceBalanceStatus = "";


                        if (!string.IsNullOrEmpty(custCode) && SocketManager.CCD_PLXID_INFO.ContainsKey(custCode))
                        {
                            SocketManager.CCD_PLXID_INFO.TryGetValue(custCode, out BritetorIdInfo);
                            invoiceBalanceStatus = BritetorIdInfo.balanceStatus;
                        }

                        // Gửi bản tin điểm PLXID
                        if (LinkToBritetor)
                        {
                            // The transaction is sent only when a customer code or search value
                            // exists and the cached balance status is "", "01" or "11"; any other
                            // status skips the send, sendBritetorSuccess stays false and the
                            // response then reports the send as failed.
                            if (!string.IsNullOrEmpty(custCode) || !string.IsNullOrEmpty(searchValue))
                            {
                                if (invoiceBalanceStatus == "" || invoiceBalanceStatus == "01" || invoiceBalanceStatus == "11")
                                {
                                    try
                                    {
                                        // prZaltalioLst holds at least one record here, so index 0
                                        // is present. BritetorId drops leading zeros, so "000123"
                                        // becomes "123". TransType and TransSubType fall back to 1
                                        // and 101 when parsing fails. SearchType is 5 only when a
                                        // search value exists. Amount is truncated toward zero, so
                                        // 12345.6 becomes 12345.
                                        var britetorTrans = new BritetorTransRecord()
                                        {
                                            BritetorId = custCode.TrimStart(new char[] { '0' }),
                                            TransType = (short.TryParse(paymentMethod, out short transType)) ? transType : 1,
                                            PayType = 1,
                                            ProductId = productCode,
                                            ProductUnit = "lít",
                                            ProductQuantity = (double)sysLit,
                                            Amount = (long)sysAmt,
                                            RemainingAmount = 0,
                                            PointEarned = 0,
                                            PointSpent = 0,
                                            AppId = "ZALTALIO",
                                            TxnId = req.txnid.ToString(),
                                            StoreName = SocketManager.dbConfig.POSNAME,
                                            StoreCode = SocketManager.dbConfig.POSC,
                                            Note = req.note,
                                            PartnerId = null,
                                            InvoiceCode = null,
                                            TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                            OrderType = 4,
                                            TransSubType = (int.TryParse(TransSubType.GetTransSubType(paymentMethod), out int tst)) ? tst : 101,
                                            PosID = prZaltalioLst?[0].TerminalID,
                                            PosRefNum = prZaltalioLst?[0].PayRefNo,
                                            SearchType = (String.IsNullOrEmpty(searchValue)) ? (int?)null : (int?)5,
                                            SearchValue = searchValue,
                                            CardNo = prZaltalioLst?[0].CardHolderName
                                        };

                                        // The ref values are filled by SendSingleBritetorTrans;
                                        // rmcode and bonus form the stored failure message, and on
                                        // success a non-empty errstr is stored as CustCode.
                                        string bonus = "";
                                        string rmcode = "";
                                        string errstr = "";
                                        long plxlog = 0;
                                        string confirmOnline_LogRe = "";
                                        // On success PayLog gets SendBritetorStatus 1, and
                                        // CustCode is set only where it is still null through
                                        // COALESCE. On failure the status is -2 with the "rmcode :
                                        // bonus" text. Single quotes are doubled before the text
                                        // goes into the SQL.
                                        sendBritetorSuccess = Services.BritetorIdService.SendSingleBritetorTrans(britetorTrans, ref bonus, ref rmcode, ref plxlog, ref errstr);
                                        var transRm = rmcode + " : " + bonus;
                                        if (sendBritetorSuccess)
                                        {
                                            confirmOnline_LogRe += "UPDATE PayLog SET SendBritetorStatus = 1" + ((!String.IsNullOrEmpty(errstr)) ? ", CustCode = COALESCE(CustCode, N'" + errstr.Replace("'", "''") + "')" : "") + " WHERE TxnId = " + britetorTrans.TxnId + "; ";
                                        }
                                        else
                                        {
                                            confirmOnline_LogRe += "Update Paylog set SendBritetorStatus = -2, SendBritetorMsg = " + ((String.IsNullOrEmpty(transRm)) ? "null" : ("N'" + transRm.Replace("'", "''") + "'")) + " where Txnid = " + britetorTrans.TxnId;

                                        }
                                        if (confirmOnline_LogRe != "")
                                        {
                                            // cof2 receives a value back from executeSQL by ref
                                            // and is not read afterwards.
                                            var cof2 = 0L;
                                            DatabaseUtils.executeSQL("SendLogToBRITETOR", confirmOnline_LogRe, "PayLog", ref cof2, "U", SocketManager.threadWriteToFile);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any exception while building, sending or logging the
                                        // transaction is only logged, so voucher creation below
                                        // still runs.
                                        SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.ErrorLog("CMDConfirmProductRequest", "SendSingleBritetorTrans - Tich Diem failed:" + ex.ToString()));
                                    }
                                }
                            }

                        }

                        // Gọi WS tạo chứng từ
                        
                        StringBuilder bdl = new StringBuilder();
                        // bdl gathers details from whichever creation path runs, and its text is
                        // logged on both success and failure.
                        String InforCreateTransaction = "";
                        // When createTransactionYourSelf is set, the voucher is built through
                        // EGASTT on the open db connection, with txnid converted to decimal;
                        // otherwise Utils.CallZaltalioCreateTransaction is called. Both return one
                        // pipe-separated string.
                        if (SocketManager.serverConfig.createTransactionYourSelf)
                        {
                            InforCreateTransaction = new EGASTT(SocketManager.StationCode, wsId, db, tranDate, decimal.Parse(req.txnid.ToString())).createZaltalioTransaction(form, 1, DateOrder, prZaltalioLst, custCode, custCode, "", "", "", bdl, req.trantype, "2", 0, "2", "", null, true);
                        }
                        else
                        {
                            InforCreateTransaction = Utils.CallZaltalioCreateTransaction(
                                false
                                , wsId
                                , tranDate
                                , req.txnid
                                , form
                                , 1
                                , prZaltalioLst
                                , custCode
                                , custCode
                                , ""
                                , ""
                                , ""
                                , req.trantype
                                , ref bdl
                                , "2"
                                , ""
                                , null);
                        }
                        

                        // A reply such as "OKC|55|AB.12|q" gives transId "55", machineCode "AB.12"
                        // and pqbQR "q". The success branch reads indexes 1 to 3, so an "OKC"
                        // reply with fewer than four parts throws and ends as status "02".
                        var splitedValue = InforCreateTransaction.Split('|');
                        var returnCode = splitedValue[0];
                        var transId = "";
                        var machineCode = "";
                        var pqbQR = "";
                        

                        // Thành công
                        System.Console.WriteLine(InforCreateTransaction);
                        if (returnCode == "OKC")
                        {
                            transId = splitedValue[1];
                            machineCode = splitedValue[2];
                            pqbQR = splitedValue[3];

                            // The message names the created voucher and adds the outcome of the
                            // send above; when LinkToBritetor is false it says the points were
                            // already sent earlier.
                            response = JObject.FromObject(new
                            {
                                apiname = req.apiname,
                                requestid = req.requestid,
                                responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                status = "00",
                                txnid = req.txnid,
                                transid = transId,
                                invoicefull = machineCode,
                                message = String.Format("Tạo thành công chứng từ {0}. ", machineCode) + (LinkToBritetor ? ((sendBritetorSuccess) ? "Gửi PLXID thành công!" : "Gửi PLXID thất bại!") : "Đã gửi BRITETOR tích điểm trước đó!")
                            });

                            // After logging, the voucher is written back to PayLog by txnid,
                            // before the electronic-payment step, so a failure in ESC or the
                            // portal does not undo that update.
                            SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "Create success: " + bdl.ToString()));

                            // Update vào DB 1 số field sau khi tạo chứng từ thành công
                            Utils.UpdateVocherToPayLog(null, transId, req.txnid, prZaltalioLst, tranDate, false, false, "-1", "");

                            // TTDL - Thanh toán điện tử
                            try
                            {
                                // creditCode ends up as the ContractNo of the last record, because
                                // each pass overwrites it. Quantity is amount over unit price
                                // rounded to three places away from zero: 100000 / 23450 = 4.26439
                                // gives 4.264. A QuotaId that is not numeric makes long.Parse
                                // throw, which the catch below logs.
                                string creditCode = "";
                                List<WebUtility.ESC.PProduct> portalProductList = new List<WebUtility.ESC.PProduct>();
                                foreach (PrZaltalio pr in prZaltalioLst)
                                {
                                    creditCode = pr.ContractNo;

                                    portalProductList.Add(new WebUtility.ESC.PProduct(
                                            pr.productC,
                                            pr.productN,
                                            Math.Round(pr.dispamt / pr.donGia, 3, MidpointRounding.AwayFromZero),
                                            pr.donGia,
                                            pr.dispamt,
                                            long.Parse(pr.QuotaId),
                                            pr.custQuotaId));
                                }
                                // ESC and portal submission happen only when the contract number
                                // parses as a long and the credit-area query for it returns
                                // exactly "1".
                                if (!String.IsNullOrEmpty(creditCode) && long.TryParse(creditCode, out long creditId))
                                {
                                    if (VALLENEX.Utilities.Utils.getSQLVal(rs, "SELECT CA.AreaScope FROM MD.CreditArea CA INNER JOIN V_CUST2POS C2P On CA.I = C2P.ROLE WHERE C2P.I = " + creditId).CompareTo("1") == 0)
                                    {
                                        // These are filled by PutESC. Only the part of machineCode
                                        // before the first dot is sent, so "AB.12" sends "AB", and
                                        // transId must parse as a long.
                                        var haveError = false;
                                        var errMessage = "";
                                        var errException = "";

                                        // Send Esc
                                        WebUtility.ESC.PutESC(ref rs, SocketManager.dbConfig.POSID, SocketManager.dbConfig.COMCODE, ref haveError, ref errMessage, ref errException,
                                            false, machineCode.Split(new char[] { '.' })[0], long.Parse(transId), false);
                                        // Logs the ESC result; a failed ESC does not stop the
                                        // portal call below.
                                        SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "PUT ESC: " + ((haveError) ? ("ERR - " + errException) : "OK")));

                                        // Send Portal Api
                                        bool TimeOutErr = false;
                                        // PutPortalWithAuthen fills the timeout flag, result code,
                                        // message and details. It also receives tranDate and the
                                        // product list by ref, so it may change them.
                                        string _resultCode = "";
                                        string _resMsg = "";
                                        string responseDetails = "";
                                        WebUtility.ESC.PutPortalWithAuthen(ref rs, ref TimeOutErr, ref _resultCode, ref _resMsg,
                                            creditCode, machineCode, long.Parse(transId), req.txnid, false, ref tranDate, ref portalProductList,
                                            ref responseDetails,
                                            custCode, SocketManager.dbConfig.COMCODE, SocketManager.dbConfig.POSC, SocketManager.dbConfig.POSNAME, pqbQR
                                            ,adjustFrom, "", false);

                                        SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "PUT PORTAL: " + ((TimeOutErr) ? "ERR" : "OK")));
                                        // Textarea tags in the portal details become line breaks
                                        // so the log stays readable.
                                        SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "PUT PORTAL LOG: " + responseDetails.Replace("<textarea>", "\n\r").Replace("</textarea>", "")));

                                        if (TimeOutErr)
                                        {
                                            // The portal message is logged only when the call
                                            // reported a timeout.
                                            SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "PUT PORTAL MSG: " + ((TimeOutErr) ? _resMsg : "OK")));
                                        }
                                    }
                                }
                            }
                            catch (System.Exception exTP)
                            {
                                // Failures in ESC or the portal are only logged and leave the
                                // success response in place.
                                SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.ErrorLog("CMDConfirmProductRequest - TTDL", "Lỗi xử lý ESC hoặc Portal: " + exTP.ToString()));
                            }
                            finally
                            {
                                // rs and the main connection are closed here on the success path;
                                // the inner finally checks their state again before closing them a
                                // second time.
                                if (rs.State != 0) rs.Close();
                                Common.Utilities.DBUtils.CloseDB(ref db);
                            }

                        }
                        // Thất bại
                        else
                        {
                            // Unlike the success response, this one has no txnid or transid, and
                            // its message is the raw reply text followed by the send outcome.
                            response = JObject.FromObject(new
                            {
                                apiname = req.apiname,
                                requestid = req.requestid,
                                responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                                status = "01",
                                invoicefull = "",
                                message = InforCreateTransaction + (LinkToBritetor ? ((sendBritetorSuccess) ? "Gửi PLXID thành công!" : "Gửi PLXID thất bại!") : "Đã gửi BRITETOR tích điểm trước đó!")
                                
                            });
                            SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL","Create unsuccess: "+ bdl.ToString()));

                        }
                    }
                    else
                    {
                        // No records means either no pump log exists or a voucher was already
                        // made; invoiceNo tells the two apart and is sent back either way.
                        string message = "Chưa có log bơm!";

                        // Both "" and "-1" are treated as no earlier voucher.
                        if (invoiceNo != "" && invoiceNo != "-1")
                        {
                            message = "Tạo chứng từ không thành công! Chứng từ đã được tạo trước đó (" + invoiceNo + ")";
                        }

                        response = JObject.FromObject(new
                        {
                            apiname = req.apiname,
                            requestid = req.requestid,
                            responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                            status = "01",
                            txnid = req.txnid,
                            invoicefull = invoiceNo,
                            message = message
                        });
                        // The same event text is logged for both cases that reach this branch.
                        SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.EventLog("CMDConfirmProductRequest - TTDL", "Chưa có log bơm hoặc đã được tạo chứng từ thành công!"));

                    }
                }
                catch (Exception err)
                {
                    // Covers the helper call, voucher creation, response building and the PayLog
                    // update, and puts the full exception text in the message.
                    response = JObject.FromObject(new
                    {
                        apiname = req.apiname,
                        requestid = req.requestid,
                        responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                        status = "02",
                        message = $"Xay ra loi khi tinh toan! {err.ToString()}"
                    });
                    SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.ErrorLog("CMDConfirmProductRequest", "Lỗi chung: " +err.ToString()));

                }
                finally
                {
                    // Runs on every path after both connections were opened; the main connection
                    // is closed only if it is not null and still open.
                    if (rsAgas.State != 0) rsAgas.Close();
					Common.Utilities.DBUtils.CloseDB(ref dbAgas);
                    if (rs.State != 0) rs.Close();
                    if (db != null && db.State != 0) Common.Utilities.DBUtils.CloseDB(ref db);
                }
            }
            catch (Exception e)
            {
                // apiname and requestid are left out because req may not exist when this catch
                // runs.
                response = JObject.FromObject(new
                {
                    status = "31",
                    responsedate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                    message = e.ToString()
                });
                SocketManager.threadWriteToFile.Enqueue(new Common.Utilities.ErrorLog("CMDConfirmProductRequest", "JObject to AmountRequest "+ e.ToString()));
            }

            // Never null once the outer try or catch has completed.
            return response;
        }
    }
}
