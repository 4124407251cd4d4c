/*
 * Turns a pump transaction's lines into documents and records the outcome. create411, create701,
 * createE422, createTT2 and createTT3 each build a document, either in-process or through
 * CallZaltalioCreateTransaction depending on serverConfig.createTransactionYourSelf. Each then
 * parses the '|'-separated reply and hands batch and number back through ref parameters. On
 * success create411, create701 and createE422 store the reference on PayLog; on failure they pass
 * the lines to MarkToSaleLogPrePare. Other helpers write line amounts to PayLog, map placeholder
 * plates to vehicle info and trim a plate's trailing letter. checkCreditLimit412ESC checks a debt
 * limit through WebUtility.ESC.CheckCreditNew.
 */
using ADODB;
using Common.Utilities;
using VALLENEX;
using ServerManager.Repositories;
using VALLENEX.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Text;
using VALLENEX.Utilities;

namespace ServerManager.Controller
{
    public partial class CMDPumpCompleteRequest
    {
        /// <summary>
        /// Writes each line's dispamt into CalAmt of its PayLog row. An empty list returns before
        /// any transaction is opened.
        /// </summary>
        public static void UpdateRetAmtToPaylog(List<PrZaltalio> lstPrZaltalio, Connection conn)
        {
            if (!lstPrZaltalio.Any()) return;
            try
            {
                StringBuilder queryUPdate = new StringBuilder();
                foreach (PrZaltalio zaltalio in lstPrZaltalio)
                {
                    // All updates go into one batch so they commit or roll back together.
                    queryUPdate.Append($"Update Paylog set CalAmt = {zaltalio.dispamt} Where I = {zaltalio.paylogId};");
                }

                conn.BeginTrans();
                {
                    conn.Execute(queryUPdate.ToString(), out var _);
                    conn.CommitTrans();
                }
            }
            catch (Exception e)
            {
                // A failed batch is rolled back and only logged; the caller is not told.
                conn.RollbackTrans();
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest", "UpdateRetAmtToPaylog Err: " + e.ToString()));
            }
        }

        /// <summary>
        /// Three outcomes are possible. britetorIdType "1" with no plate gives VehicleInfo(3, 2,
        /// 2). A plate starting with "00XX0000" under type "1" or "2" maps to a vessel kind.
        /// Anything else gives null.
        /// </summary>
        public static VehicleInfo BuildVehicleInfo(string britetorIdType, string vehicleNo)
        {
            VehicleInfo vehicleInfo = null;

            if (britetorIdType == "1" && string.IsNullOrEmpty(vehicleNo))
            {
                vehicleInfo = new VehicleInfo(3, 2, 2);
                return vehicleInfo;
            }

            // The prefix is compared on the upper-cased plate, so lower-case input matches too.
            if (vehicleNo.ToUpper().StartsWith("00XX0000"))
            {
                if (britetorIdType == "1" || britetorIdType == "2")
                {
                    int vhtId = 2;
                    // Example: "00xx00003" upper-cases to "00XX00003" and selects TauKeo. A suffix
                    // outside 1 to 6 keeps vhtId 2.
                    switch (vehicleNo.ToUpper())
                    {
                        case "00XX00001":
                            vhtId = (int)NORVOVAN_EnumVhc.TauDanhBat;
                            break;

                        case "00XX00002":
                            vhtId = (int)NORVOVAN_EnumVhc.TauMay;
                            break;

                        case "00XX00003":
                            vhtId = (int)NORVOVAN_EnumVhc.TauKeo;
                            break;

                        case "00XX00004":
                            vhtId = (int)NORVOVAN_EnumVhc.TauBo;
                            break;

                        case "00XX00005":
                            vhtId = (int)NORVOVAN_EnumVhc.TauLap;
                            break;

                        case "00XX00006":
                            vhtId = (int)NORVOVAN_EnumVhc.Tau;
                            break;

                        default:
                            vhtId = 2;
                            break;
                    }

                    int typeVhc = 1;
                    // Type "1" is marked Fishing and "2" NonFishing; capacity is Ste in both
                    // cases.
                    if (britetorIdType == "1")
                    {
                        typeVhc = (int)NORVOVAN_EnumVhcType.Fishing;
                    }
                    else
                    {
                        typeVhc = (int)NORVOVAN_EnumVhcType.NonFishing;
                    }

                    return vehicleInfo = new VehicleInfo(typeVhc, (int)NORVOVAN_EnumVhcCap.Ste, vhtId);
                }
            }

            return vehicleInfo;
        }

        /// <summary>
        /// payInfoStr holds '^'-separated parts: name, passport, full name and a fourth part. When
        /// Utils.CheckMST accepts the fourth part it replaces taxNumber; otherwise it is appended
        /// to the full name after '-'. Example: "A^B^C^X" gives full name "C-X" when X is rejected,
        /// and full name "C" with taxNumber "X" when it is accepted.
        /// </summary>
        public static void create411(string trType, string trTab, List<PrZaltalio> listPrZaltalio, string britetorId, string wsId, Recordset RS, Connection connE, BigInteger txnid, string tranType, long ayTransDate, string sendBritetorStatus, string payInfoStr, string taxNumber, string britetorIdType, string licenseId, ref bool isOK, ref string batch, ref string trNumber, ref string linkRef, ref string refCode, ref string SysU, ref StringBuilder sbLog)
        {
            string[] tachTTTT = payInfoStr.Split('^');
            string nameGetForCompany = "";
            string customerName = "";
            string customerFullName = "";
            string customerAddress = "";
            string passport = "";
            string resultZaltalio = "";
            if (tachTTTT.Length >= 1)
                customerName = tachTTTT[0];
            if (tachTTTT.Length >= 2)
                passport = tachTTTT[1];
            if (tachTTTT.Length >= 3)
                customerFullName = tachTTTT[2];
            if (tachTTTT.Length >= 4)
            {
                nameGetForCompany = tachTTTT[3];
                if (Utils.CheckMST(nameGetForCompany)) taxNumber = nameGetForCompany;
                else customerFullName += "-" + nameGetForCompany;
            }

            // Vehicle data is built from the identifier type and the plate held in licenseId.
            VehicleInfo info = Utils.BuildVehicleInfo(britetorIdType, licenseId);

            // The document is built in-process when the config flag is set; otherwise it is
            // requested through CallZaltalioCreateTransaction.
            if (SocketManager.serverConfig.createTransactionYourSelf)
            {
                resultZaltalio = ServiceEINVVNPT.createAllNORVOVAN(trType, trTab, listPrZaltalio, britetorId, taxNumber, customerName, passport, customerAddress, SocketManager.StationCode, wsId, connE, ref sbLog, decimal.Parse(txnid.ToString()), ayTransDate, tranType, "2", 0, britetorIdType, customerFullName, info, true);
            }
            else resultZaltalio = ServerManager.Utilities.Utils.CallZaltalioCreateTransaction(true, wsId, ayTransDate, txnid, trType, 1, listPrZaltalio, britetorId, taxNumber, customerName, passport, customerAddress, tranType, ref sbLog, britetorIdType, customerFullName, info);
            // "OK" carries batch at 1, number at 2, refCode at 6, linkRef at 9 and SysU at 10.
            // "ERRH" is also treated as success, with refCode, linkRef and SysU one position
            // earlier. Any other reply records the lines through MarkToSaleLogPrePare with log
            // type 4.
            string[] tachResult = resultZaltalio.Split('|');
            if (tachResult[0] == "OK")
            {
                isOK = true;
                batch = tachResult[1];
                trNumber = tachResult[2];
                linkRef = tachResult[9];
                refCode = tachResult[6];
                SysU = tachResult[10];
                // Stores refCode and batch against the PayLog rows of txnid.
                ServerManager.Utilities.Utils.UpdateVocherToPayLog(refCode, batch, txnid, listPrZaltalio, ayTransDate, false, true, sendBritetorStatus, tranType);
            }
            else if (tachResult[0] == "ERRH")
            {
                isOK = true;
                batch = tachResult[1];
                trNumber = tachResult[2];
                linkRef = tachResult[8];
                refCode = tachResult[5];
                SysU = tachResult[9];
                ServerManager.Utilities.Utils.UpdateVocherToPayLog(refCode, batch, txnid, listPrZaltalio, ayTransDate, false, true, sendBritetorStatus, tranType);
            }
            else MarkToSaleLogPrePare(connE, RS, listPrZaltalio, txnid, wsId, britetorId, trType, 4);
        }

        /// <summary>
        /// No customer details are sent. Only "OKC" counts as success, with batch, number and SysU
        /// at positions 1 to 3, and the PayLog update gets null in place of a refCode.
        /// </summary>
        public static void createE422(string trType, string trTab, List<PrZaltalio> listPrZaltalio, string britetorId, string wsId, Recordset RS, Connection connE, BigInteger txnid, string tranType, long ayTransDate, string sendBritetorStatus, ref bool isOK, ref string batch, ref string trNumber, ref string SysU, ref StringBuilder sbLog)
        {
            string resultZaltalio = "";
            if (SocketManager.serverConfig.createTransactionYourSelf)
            {
                EGASTT egastt = new EGASTT(SocketManager.StationCode, wsId, connE, ayTransDate, decimal.Parse(txnid.ToString()));
                resultZaltalio = egastt.createZaltalioTransaction(trType, 1, trTab, listPrZaltalio, britetorId, "", "", "", "", sbLog, tranType, "2", 0, "2", "", null, true);
            }
            else
            {
                resultZaltalio = ServerManager.Utilities.Utils.CallZaltalioCreateTransaction(false, wsId, ayTransDate, txnid, trType, 1, listPrZaltalio, britetorId, britetorId, "", "", "", tranType, ref sbLog, "2", "", null);
            }

            string results = sbLog.ToString();
            string[] tachResult = resultZaltalio.Split('|');
            if (tachResult[0] == "OKC")
            {
                batch = tachResult[1];
                trNumber = tachResult[2];
                SysU = tachResult[3];
                isOK = true;
                ServerManager.Utilities.Utils.UpdateVocherToPayLog(null, batch, txnid, listPrZaltalio, ayTransDate, false, true, sendBritetorStatus, tranType);
            }
            else MarkToSaleLogPrePare(connE, RS, listPrZaltalio, txnid, wsId, britetorId, trType, 4);
        }

        /// <summary>
        /// Always builds a TT3 document in T2011. isOK is only ever set to true, so after a failed
        /// reply it keeps whatever value the caller passed, and nothing is recorded.
        /// </summary>
        public static void createTT3(List<PrZaltalio> listPrZaltalio, string britetorId, string wsId, Connection connE, BigInteger txnid, string tranType, long ayTransDate, ref bool isOK, ref string batch, ref string trNumber, ref StringBuilder sbLog)
        {
            string trTab = "T2011";
            string trType = "TT3";
            string resultZaltalio = "";
            if (SocketManager.serverConfig.createTransactionYourSelf)
            {
                EGASTT egastt = new EGASTT(SocketManager.StationCode, wsId, connE, ayTransDate, decimal.Parse(txnid.ToString()));
                resultZaltalio = egastt.createZaltalioTransaction(trType, 3, trTab, listPrZaltalio, britetorId, britetorId, "", "", "", sbLog, tranType, "2", 0, "2", "", null, true);
            }
            else
            {
                resultZaltalio = ServerManager.Utilities.Utils.CallZaltalioCreateTransaction(false, wsId, ayTransDate, txnid, trType, 3, listPrZaltalio, britetorId, britetorId, "", "", "", tranType, ref sbLog, "2", "", null);
            }

            string results = sbLog.ToString();
            string[] tachResult = resultZaltalio.Split('|');
            if (tachResult[0] == "OKC")
            {
                batch = tachResult[1];
                trNumber = tachResult[2];
                isOK = true;
            }
        }

        /// <summary>
        /// Same flow as createTT3 but with document type TT2.
        /// </summary>
        public static void createTT2(List<PrZaltalio> listPrZaltalio, string britetorId, string wsId, Connection connE, BigInteger txnid, string tranType, long ayTransDate, ref bool isOK, ref string batch, ref string trNumber, ref StringBuilder sbLog)
        {
            string trTab = "T2011";
            string trType = "TT2";
            string resultZaltalio = "";
            if (SocketManager.serverConfig.createTransactionYourSelf)
            {
                EGASTT egastt = new EGASTT(SocketManager.StationCode, wsId, connE, ayTransDate, decimal.Parse(txnid.ToString()));
                resultZaltalio = egastt.createZaltalioTransaction(trType, 3, trTab, listPrZaltalio, britetorId, britetorId, "", "", "", sbLog, tranType, "2", 0, "2", "", null, true);
            }
            else
            {
                resultZaltalio = ServerManager.Utilities.Utils.CallZaltalioCreateTransaction(false, wsId, ayTransDate, txnid, trType, 3, listPrZaltalio, britetorId, britetorId, "", "", "", tranType, ref sbLog, "2", "", null);
            }

            string results = sbLog.ToString();
            string[] tachResult = resultZaltalio.Split('|');
            if (tachResult[0] == "OKC")
            {
                batch = tachResult[1];
                trNumber = tachResult[2];
                isOK = true;
            }
        }

        /// <summary>
        /// Works like create411 with three differences: the fourth payInfo part is always appended
        /// to the full name, the reference is saved through
        /// PaylogRepository.UpdateZaltalioRefToPaylog, and the failure log type comes from logType
        /// (4 by default).
        /// </summary>
        public static void create701(string trType, string trTab, List<PrZaltalio> listPrZaltalio, string britetorId, string wsId, Recordset RS, Connection connE, BigInteger txnid, string tranType, long ayTransDate, string payInfoStr, string taxNumber, string britetorIdType, string licenseId, ref bool isOK, ref string batch, ref string trNumber, ref string linkRef, ref string refCode, ref string SysU, ref StringBuilder sbLog, int logType = 4)
        {
            string[] tachTTTT = payInfoStr.Split('^');
            string customerName = "";
            string customerFullName = "";
            string customerAddress = "";
            string passport = "";
            if (tachTTTT.Length >= 1)
                customerName = tachTTTT[0];
            if (tachTTTT.Length >= 2)
                passport = tachTTTT[1];
            if (tachTTTT.Length >= 3)
                customerFullName = tachTTTT[2];
            if (tachTTTT.Length >= 4)
                customerFullName += "-" + tachTTTT[3];
            string resultZaltalio = "";

            VehicleInfo info = Utils.BuildVehicleInfo(britetorIdType, licenseId);
            if (SocketManager.serverConfig.createTransactionYourSelf)
            {
                resultZaltalio = ServiceEINVVNPT.createAllNORVOVAN(trType, trTab, listPrZaltalio, britetorId, taxNumber, customerName, passport, customerAddress, SocketManager.StationCode, wsId, connE, ref sbLog, decimal.Parse(txnid.ToString()), ayTransDate, tranType, "2", 0, britetorIdType, customerFullName, info, true);
            }
            else resultZaltalio = ServerManager.Utilities.Utils.CallZaltalioCreateTransaction(true, wsId, ayTransDate, txnid, trType, 1, listPrZaltalio, britetorId, taxNumber, customerName, passport, customerAddress, tranType, ref sbLog, britetorIdType, customerFullName, info);
            string[] tachResult = resultZaltalio.Split('|');
            // The reply positions are the same as in create411, so "ERRH" again shifts refCode,
            // linkRef and SysU one place earlier.
            if (tachResult[0] == "OK")
            {
                isOK = true;
                batch = tachResult[1];
                trNumber = tachResult[2];
                linkRef = tachResult[9];
                refCode = tachResult[6];
                SysU = tachResult[10];
                PaylogRepository.UpdateZaltalioRefToPaylog(refCode, batch, txnid.ToString(), trType);
            }
            else if (tachResult[0] == "ERRH")
            {
                isOK = true;
                batch = tachResult[1];
                trNumber = tachResult[2];
                linkRef = tachResult[8];
                refCode = tachResult[5];
                SysU = tachResult[9];
                PaylogRepository.UpdateZaltalioRefToPaylog(refCode, batch, txnid.ToString(), trType);
            }
            else MarkToSaleLogPrePare(connE, RS, listPrZaltalio, txnid, wsId, britetorId, trType, logType);
        }

        /// <summary>
        /// Drops a single trailing letter. Example: "29A12345B" becomes "29A12345", while
        /// "29A12345" and null or blank input come back unchanged.
        /// </summary>
        public static string CleanLicensePlate(string plate)
        {
            if (string.IsNullOrWhiteSpace(plate))
                return plate;

            if (char.IsLetter(plate[plate.Length - 1]))
                return plate.Substring(0, plate.Length - 1);

            return plate;
        }

        /// <summary>
        /// Resolves the station's POS id and the shift id, taking the shift from the part of WsId
        /// before the first '-' (for example "12-3" looks up "12"). These are passed with the first
        /// three characters of the station code to UpdateSaleLogPrepare.
        /// </summary>
        public static void MarkToSaleLogPrePare(Connection connE, Recordset RS1, List<PrZaltalio> listPrZaltalio, BigInteger txnId, string WsId, string BritetorId, string TrType, int logType = 4)
        {
            string POS = Utils.getIdByC("POS", SocketManager.StationCode, connE);
            string stationCode3 = SocketManager.StationCode.Substring(0, Math.Min(3, SocketManager.StationCode.Length));
            string wShift = Utils.getIdByC("WShift", WsId?.Split('-')[0], connE);
            ServerManager.Utilities.Utils.UpdateSaleLogPrepare(RS1, listPrZaltalio, txnId, stationCode3, POS, wShift, BritetorId, TrType, logType);
        }

        /// <summary>
        /// Kiểm tra hạn mức công nợ cho 411 ESC
        /// </summary>
        public static bool checkCreditLimit412ESC(long tranDate, string trType, string trTab, long posId, string britetorId, long prdId, string prdC, ref Recordset RS, decimal amount, decimal quantity, string licenseid, string posC, string comCode, ref string reason)
        {
            // Unlike checkCreditLimit412, this method replaces reason instead of appending to it,
            // and the final verdict comes from CheckCreditNew.
            try
            {
                long customerId = 0;
                // A result of "null" is turned into "-1", which drops the role filter from the
                // customer query below.
                string ObjectID = Utils.getSQLVal(RS, $"Select top 1 CreditArea from BOS.TT where C = '{trType?.Replace("'", "''")}'");
                if (ObjectID == "null")
                {
                    ObjectID = "-1";
                }

                bool isOK = false;
                // The customer is matched by PLXID. Ordering treats DLevel 0 as 3, so levels 1, 2,
                // 0 are tried in that order, with higher RiskCategory first within a level. Only
                // the first row is used, and its AreaScope "1" sets isOK.
                string curQry = "Select v_Customer.I, v_Customer.TAXCODE, CreditArea.AreaScope "
                + " From v_Cust2POS Cust2POS "
                + " Inner Join v_Customer On Cust2POS.Cust=v_Customer.I "
                + " Inner Join MD.CreditArea On Role=CreditArea.I"
                + " Where DateFrom<=" + tranDate.ToString() + " And DateTo+86399>=" + tranDate.ToString() + (!String.IsNullOrEmpty(ObjectID) && ObjectID != "-1" ? " And Cust2POS.Role=" + ObjectID : "") + " And Cust2POS.POS='" + posId.ToString() + "' And v_Customer.PLXID = '" + britetorId?.Replace("'", "''") + "' Order By (Select Case DLevel When 0 Then 3 Else DLevel End), RiskCategory DESC";
                try
                {
                    RS.Open(curQry, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        customerId = (long)Utils.CDblNull(RS.Fields["I"].Value);
                        Utils.StrNull(RS.Fields["TAXCODE"].Value);
                        isOK = Utils.StrNull(RS.Fields["AreaScope"].Value) == "1";
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.ToString());
                }
                finally
                {
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }

                if (customerId == 0)
                {
                    reason = " Nghiệp vụ BHTQ: không xác định được khách/ khách không có hạn mức công nợ!";
                    return false;
                }
                decimal priceOrder = 0;
                decimal finalAmount = amount;
                string Hop_Dong_Id = "";
                priceOrder = CMDVerifyProductRequest.getPrice412ESC(customerId, posId, tranDate, prdId, RS, ref Hop_Dong_Id);

                // As in checkCreditLimit412, an amount is derived only when none is given:
                // quantity times price, rounded to whole units away from zero.
                if (amount <= 0 && quantity > 0)
                    finalAmount = Math.Round((quantity * priceOrder), MidpointRounding.AwayFromZero);

                if (priceOrder <= 0)
                {
                    reason = "Không có giá 411! ";
                    return false;
                }
                if (finalAmount <= 0)
                {
                    reason = "Giá trị amount không hợp lệ!";
                    return false;
                }


                Dictionary<string, WebUtility.ESC.PProduct> PayProduct = new Dictionary<string, WebUtility.ESC.PProduct>();
                string message = "";
                string resultsMsg = "";
                WebUtility.ESC.PProduct pp = null;
                WebUtility.ESC.QHM qHM = null;
                // The rejection of a price of zero or less above keeps this division defined.
                // Example: 251,875 / 20,150 gives a quantity of 12.5, kept to three decimals.
                WebUtility.ESC.PProduct isNotBuy = new WebUtility.ESC.PProduct(prdC, Math.Round((finalAmount / priceOrder), 3, MidpointRounding.AwayFromZero), priceOrder, finalAmount);
                List<WebUtility.ESC.PProduct> productPuchares = new List<WebUtility.ESC.PProduct>();
                productPuchares.Add(isNotBuy);

                // Carries the same quantity, price and amount as strings for the second product
                // list.
                WebUtility.ESC.EProduct e421Detail = new WebUtility.ESC.EProduct(prdC, Math.Round((finalAmount / priceOrder), 3, MidpointRounding.AwayFromZero).ToString(), priceOrder.ToString(), finalAmount.ToString());
                List<WebUtility.ESC.EProduct> listProduct = new List<WebUtility.ESC.EProduct>();
                listProduct.Add(e421Detail);


                // The returned string is the verdict: empty allows the sale, and any text rejects
                // it with that text as the reason. The message is logged with textarea tags turned
                // into line breaks.
                reason = WebUtility.ESC.CheckCreditNew(ref RS, ref ObjectID, ref tranDate, ref PayProduct, ref qHM, ref resultsMsg, ref message, comCode, posC, licenseid, "", productPuchares, listProduct, britetorId, isOK, false);
                EventLog evnRecord = new EventLog("CMDPumpCompleteRequest - checkCreditLimit412ESC", "CheckCredit: " + message.Replace("<textarea>", "\n\r").Replace("</textarea>", ""));
                SocketManager.threadWriteToFile.Enqueue(evnRecord);
                if (!PayProduct.TryGetValue(prdC, out pp))
                {
                    pp = new WebUtility.ESC.PProduct();
                }

                if (!string.IsNullOrEmpty(reason))
                {
                    return false;
                }
            }
            catch (Exception e)
            {
                // Any exception becomes a rejection with a fixed reason and is queued to the error
                // log.
                reason = "Xay ra loi trong qua trinh check cong no 411!";
                ErrorLog err = new ErrorLog("CMDPumpCompleteRequest - checkCreditLimit412", "Lỗi check công nợ 411: " + e.ToString());
                SocketManager.threadWriteToFile.Enqueue(err);
                return false;
            }
            finally
            {
                // Leaves RS closed whichever branch exits.
                if (RS.State != (int)ObjectStateEnum.adStateClosed)
                    RS.Close();
            }

            // Reached only when CheckCreditNew returned an empty reason.
            return true;
        }
    }
}
