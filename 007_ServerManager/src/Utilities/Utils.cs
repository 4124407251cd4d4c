using System;
using System.Collections;
using System.Collections.Generic;
using System.Numerics;
using System.Text;
using ADODB;
using Common.Model;
using Common.Utilities;
using EvvaVio.Model.Requests;
using JALBEZA;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using VALLENEX.Model;

namespace ServerManager.Utilities
{
    public static class Utils
    {
        /// <summary>
        /// The amounts of a pump log sold at payPrice (salePrice when there is none): actualamount = retQty × price (retAmt
        /// without a quantity) less discountAmt; amtKTM = what the payment terminal takes: payAmt when paid, else the actual
        /// amount less the points (pointAmt); refund = what payAmt is over that. pumpTranType and cmdAmt do not change them.
        /// </summary>
        public static Hashtable calculateAmountRequestHasDiscount(string pumpTranType, decimal payAmt, decimal pointAmt, decimal cmdAmt, decimal retAmt, decimal retQty, decimal salePrice, decimal payPrice, decimal discountAmt)
        {
            decimal price = payPrice > 0 ? payPrice : salePrice;
            decimal actual = (retQty > 0 && price > 0 ? Math.Round(retQty * price, MidpointRounding.AwayFromZero) : retAmt) - discountAmt;
            decimal due = actual - pointAmt;
            return new Hashtable
            {
                ["amtKTM"] = payAmt > 0 ? payAmt : due,
                ["actualamount"] = actual,
                ["refund"] = payAmt > 0 ? payAmt - due : 0
            };
        }

        /// <summary>
        /// Sends the e-receipt to the bank's e-receipt service (ktmConfig KTM_SOLRITO_*) with 003's CommonService.SendHdBankEReceipt.
        /// code: "00" when the service took it (a 2xx answer), else the error. The service's answer itself is not handed back.
        /// </summary>
        public static bool SendEReceipt(JObject request, ref string code)
        {
            KTMConfig k = SocketManager.ktmConfig;
            try
            {
                EvvaVio.Utils.CommonService.SendHdBankEReceipt(request.ToObject<EReceipt>(), k.KTM_SOLRITO_URL_GET_TOKEN, k.KTM_SOLRITO_ACCOUNT, k.KTM_SOLRITO_E_RECEIPT_URL, k.KTM_SOLRITO_E_RECEIPT_SECRET_KEY).Wait();
                code = "00";
            }
            catch (Exception e)
            {
                code = e.GetBaseException().Message;
            }
            SocketManager.threadWriteToFile.Enqueue(new EventLog("SendEReceipt", request["txnId"] + ": " + code));
            return code == "00";
        }

        /// <summary>
        /// Creates the sale document on the remote transaction service (serverConfig: POST http://host:port/service, Bearer
        /// accessToken) with the arguments as JSON. Returns its answer (OK|…, ERRH|… or OKC|…), or ERRC|99|error when there is none.
        /// </summary>
        public static string CallZaltalioCreateTransaction(bool withEInvoice, string wsId, long tranDate, BigInteger txnId, string trType, int group, List<PrZaltalio> listPrZaltalio, string plxid, string taxCode, string custName, string passport, string address, string tranType, ref StringBuilder sbLog, string plxidType, string custFullName, VehicleInfo vehicleInfo)
        {
            ServerConfig s = SocketManager.serverConfig;
            string url = "http://" + s.host + ":" + s.port + "/" + s.service, err = "";
            string answer = AjaxCall.webRequest(url, JsonConvert.SerializeObject(new { withEInvoice, wsId, tranDate, txnId, trType, group, listPrZaltalio, plxid, taxCode, custName, passport, address, tranType, plxidType, custFullName, vehicleInfo }),
                s.accessToken, "POST", "application/json", 60000, ref err);
            sbLog.AppendLine(url + " " + trType + ": " + (answer != "" ? answer : err));
            return answer != "" ? answer : "ERRC|99|" + err;
        }

        /// <summary>
        /// Stores the document created for the transaction on its AGAS PayLog rows of payment kind tranType (all its rows when
        /// tranType is empty): EINV = refCode (the e-invoice's lookup code), ZaltalioRef = batch, and with withSendBritetorStatus
        /// SendBritetorStatus = sendBritetorStatus. The lines, tranDate and reserved are not needed for it.
        /// </summary>
        public static void UpdateVocherToPayLog(string refCode, string batch, BigInteger txnId, List<PrZaltalio> lines, long tranDate, bool reserved, bool withSendBritetorStatus, string sendBritetorStatus, string tranType)
        {
            Connection conn = null;
            try
            {
                DBUtils.OpenDBAgas(ref conn);
                var values = new List<object> { refCode, batch };
                if (withSendBritetorStatus) values.Add(sendBritetorStatus);
                values.Add(txnId.ToString());
                if (!string.IsNullOrEmpty(tranType)) values.Add(tranType);
                Execute(conn, "Update PayLog Set EINV = ?, ZaltalioRef = ?" + (withSendBritetorStatus ? ", SendBritetorStatus = ?" : "") + " Where TxnId = ?" + (string.IsNullOrEmpty(tranType) ? "" : " And T = ?"), values.ToArray());
            }
            catch (Exception e)
            {
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("UpdateVocherToPayLog", txnId + ": " + e));
            }
            finally
            {
                if (conn != null) DBUtils.CloseDB(ref conn);
            }
        }

        /// <summary>
        /// Queues the lines whose document could not be made in the station's SaleLog_Prepare (a line already queued, same LogId
        /// and PayMethod, is not queued again), for a later retry: ids from SaleLog_Seq, CC the company (stationCode3), logType its LogType.
        /// </summary>
        public static void UpdateSaleLogPrepare(Recordset RS, List<PrZaltalio> lines, BigInteger txnId, string stationCode3, string posId, string wShiftId, string britetorId, string trType, int logType)
        {
            try
            {
                foreach (PrZaltalio p in lines)
                {
                    Execute((Connection)RS.ActiveConnection, "Insert into SaleLog_Prepare(I, LogId, TxnID, CC, Pos, Pump, P, SalePrice, PreTaxPrice, VATRate, VATAmt, ETax, ProductAmt, Wshift, RetTime, RetAmt, RetQty, LogTime, StartTime, EndTime, LogType, PumpTranType, MerchantID, TerminalID, PayRefNo, PayAmt, SendBRITETORAmt, PayQty, PayPrice, PayMethod, BritetorID, RemainingAmt, PayType, ReturnAmt, VehicleNo, ZaltalioRefID, TRType, SysD, SysV, Module, N1, N2, N3) " +
                        "Select ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 0, ?, ?, 1, 2, ?, ?, ? Where Not Exists (Select 1 From SaleLog_Prepare Where LogId = ? And PayMethod = ?)",
                        VALLENEX.Utilities.Utils.getSeqSaleLog(ref RS), p.LogID, txnId.ToString(), stationCode3, posId, p.PumpId, p.productId, p.SalePrice, p.giaTrThue, p.perVAT * 100, p.tienThue, p.thueBVMT, p.dispamt - p.tienThue,
                        wShiftId, p.RetTime, p.RetAmt, p.RetQty, p.LogTime, p.StartTime, p.EndTime, logType, p.PumpTranType, p.MerchantID, p.TerminalID, p.PayRefNo, p.dispamt, p.SendBRITETORAmt, p.soluong, p.donGia, p.PayMethod,
                        britetorId, p.RemainingAmt, p.PayType, p.ReturnAmt, p.licenseId, trType, localsetting.SQLgetDate(), p.creditCustId, p.TimeTran, p.custQuotaId, p.LogID, p.PayMethod);
                }
            }
            catch (Exception e)
            {
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("UpdateSaleLogPrepare", txnId + ": " + e));
            }
        }

        /// <summary>
        /// Runs sql on conn with its "?" markers bound to values in order.
        /// </summary>
        internal static Recordset Execute(Connection conn, string sql, params object[] values)
        {
            var cmd = new Command { ActiveConnection = conn, CommandType = CommandTypeEnum.adCmdText, CommandText = sql };
            foreach (object v in values)
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 0, v ?? DBNull.Value));
            object none = Type.Missing;
            return cmd.Execute(out _, ref none);
        }
    }
}
