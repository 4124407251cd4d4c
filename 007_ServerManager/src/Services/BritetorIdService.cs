using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ADODB;
using Common.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ServerManager.Models;
using VALLENEX.Model;

namespace ServerManager.Services
{
    /// <summary>
    /// The loyalty (PLXID) service, through 014 PLXID on the station database (its settings are in MD.sysparams).
    /// Each call opens and closes its own connection and logs PLXID's log.
    /// </summary>
    public static class BritetorIdService
    {
        /// <summary>
        /// Sends the transaction. point: the voucher points the service took; custCode: the customer it booked it to.
        /// </summary>
        public static bool SendSingleBritetorTrans(BritetorTransRecord tran, ref string code, ref string msg, ref long point, ref string custCode)
        {
            StringBuilder sbLog = new StringBuilder();
            Connection conn = null;
            try
            {
                DBUtils.OpenDB(ref conn);
                Recordset rs = new Recordset { ActiveConnection = conn };
                if (!PLXID.SendSingleBritetorTrans(ref rs, tran, ref code, ref msg, ref point, ref sbLog)) return false;
                custCode = (string)Answer(sbLog, "SendSingleBritetorTrans")?["data"]?[0]?["txInfo"]?["britetorId"] ?? custCode;
                return true;
            }
            catch (Exception e)
            {
                msg = e.Message;
                sbLog.AppendLine(e.ToString());
                return false;
            }
            finally
            {
                Close(conn, "SendSingleBritetorTrans", sbLog);
            }
        }

        /// <summary>
        /// Sends the transaction and lets PLXID mark the AGAS PayLog rows. On success the point lines are split as PLXID splits the
        /// point row: the voucher points the service took (at most PointSpent) go to voucher416 (payment kind 8, app voucher), the
        /// rest to reward701 (kind 9, points); a line of both kinds is split in proportion (amount and quantity). Empty lists when
        /// the send fails.
        /// </summary>
        public static bool SendSingleBritetorTransAndHandel(BritetorTransRecord tran, List<PrZaltalio> pointLines, out List<PrZaltalio> voucher416, out List<PrZaltalio> reward701)
        {
            voucher416 = new List<PrZaltalio>();
            reward701 = new List<PrZaltalio>();
            StringBuilder sbLog = new StringBuilder();
            Connection conn = null;
            try
            {
                DBUtils.OpenDB(ref conn);
                Recordset rs = new Recordset { ActiveConnection = conn };
                long voucherPoint = 0;
                string code = "", msg = "";
                if (!PLXID.SendSingleBritetorTransAndHandel(ref rs, tran, ref voucherPoint, ref code, ref msg, ref sbLog)) return false;
                decimal share = tran.PointSpent > 0 ? (decimal)Math.Min(tran.PointSpent, Math.Max(voucherPoint, 0)) / tran.PointSpent : 0;
                foreach (PrZaltalio line in pointLines ?? new List<PrZaltalio>())
                {
                    PrZaltalio voucher = JsonConvert.DeserializeObject<PrZaltalio>(JsonConvert.SerializeObject(line));
                    voucher.tranType = "8";
                    voucher.PayMethod = 8;
                    voucher.dispamt = Math.Round(line.dispamt * share, MidpointRounding.AwayFromZero);
                    voucher.soluong = Math.Round(line.soluong * share, 3, MidpointRounding.AwayFromZero);
                    PrZaltalio reward = JsonConvert.DeserializeObject<PrZaltalio>(JsonConvert.SerializeObject(line));
                    reward.tranType = "9";
                    reward.PayMethod = 9;
                    reward.dispamt = line.dispamt - voucher.dispamt;
                    reward.soluong = line.soluong - voucher.soluong;
                    if (share > 0) voucher416.Add(voucher);
                    if (share < 1) reward701.Add(reward);
                }
                return true;
            }
            catch (Exception e)
            {
                sbLog.AppendLine(e.ToString());
                return false;
            }
            finally
            {
                Close(conn, "SendSingleBritetorTransAndHandel", sbLog);
            }
        }

        /// <summary>
        /// Starts the payment (tranType: the payment kind); response is the service's answer (null when there is none).
        /// </summary>
        public static bool InitPayment(BritetorPayment payment, out BritetorPaymentResponse response, string tranType)
        {
            response = null;
            StringBuilder sbLog = new StringBuilder();
            Connection conn = null;
            try
            {
                DBUtils.OpenDB(ref conn);
                Recordset rs = new Recordset { ActiveConnection = conn };
                bool ok = PLXID.InitPayment(ref rs, payment, ref sbLog, tranType);
                response = Answer(sbLog, "InitPayment")?.ToObject<BritetorPaymentResponse>();
                return ok;
            }
            catch (Exception e)
            {
                sbLog.AppendLine(e.ToString());
                return false;
            }
            finally
            {
                Close(conn, "InitPayment", sbLog);
            }
        }

        /// <summary>
        /// The service's answer to a PLXID step, which PLXID gives only in its log ("step - Response: {...}").
        /// </summary>
        private static JObject Answer(StringBuilder sbLog, string step)
        {
            string log = sbLog.ToString(), mark = step + " - Response: ";
            int at = log.LastIndexOf(mark);
            try
            {
                return at < 0 ? null : JObject.Load(new JsonTextReader(new StringReader(log.Substring(at + mark.Length))));
            }
            catch
            {
                return null;
            }
        }

        private static void Close(Connection conn, string step, StringBuilder sbLog)
        {
            SocketManager.threadWriteToFile.Enqueue(new EventLog("BritetorIdService - " + step, sbLog.ToString()));
            if (conn != null) DBUtils.CloseDB(ref conn);
        }
    }
}
