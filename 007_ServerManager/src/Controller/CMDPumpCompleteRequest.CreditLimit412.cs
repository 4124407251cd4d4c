/*
 * Checks a sale against the customer's debt contract at a station. It finds the customer by
 * britetorId and looks up the unit price through CMDVerifyProductRequest.getPrice412, pricing the
 * sale from quantity when no amount is given. It then reads the best-ranked contract row, with its
 * limits, grace days and Stopper. Stopper decides whether the amount limit is checked against the
 * booked debit balance, the days limit against overdue open documents, or both. One recordset RS
 * is reused for every query, so each step closes it before the next Open. Failures append to
 * reason and return false.
 */
using ADODB;
using JALBEZA;
using Common.Utilities;
using ServerManager.Controller;
using System;
using System.Linq;
using VALLENEX;
using VALLENEX.Utilities;

namespace ServerManager.Controller
{
    public partial class CMDPumpCompleteRequest
    {
        /// <summary>
        /// trTab names the transaction table, and its ledger table is derived by replacing "T" with
        /// "GL" in that name.
        /// </summary>
        public static bool checkCreditLimit412(long tranDate, string trType, string trTab, long posId, string britetorId, long prdId, ref Recordset RS, decimal amount, decimal quantity, ref string reason)
        {
            try
            {

                long customerId = 0;

                // Doubling single quotes keeps britetorId inside the SQL literal, and a null id
                // becomes an empty string.
                string sql = "Select top 1 I from Customer where britetorId = '" + (britetorId ?? "").Replace("'", "''") + "'";
                // This inner try swallows lookup errors, so customerId stays 0 and the check below
                // reports the missing customer.
                try
                {
                    RS.Open(sql, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                    if (!RS.EOF)
                        customerId = (long)VALLENEX.Utilities.Utils.CDblNull(RS.Fields["I"].Value);
                }
                catch { }
                finally
                {
                    // Closing here lets the price lookup reuse RS.
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }

                if (customerId == 0)
                {
                    reason += " Nghiệp vụ BHCN: không xác định được khách gán CHXD";
                    return false;
                }

                decimal unitPrice = 0;
                decimal amtCheck = amount;

                string errors = "";
                // The price is looked up even when an amount is given, and a price of zero or less
                // rejects the sale in either case.
                unitPrice = CMDVerifyProductRequest.getPrice412(customerId, posId, tranDate, prdId, RS, ref errors);

                // Only a missing amount is derived. Example: quantity 12.5 at unit price 20,150
                // gives 251,875, rounded to whole units away from zero.
                if (amount <= 0 && quantity > 0)
                    amtCheck = Math.Round(quantity * unitPrice, MidpointRounding.AwayFromZero);

                if (unitPrice <= 0)
                {
                    reason += "Không có giá 411! ";
                    return false;
                }
                if (amtCheck <= 0)
                {
                    reason += "Giá trị amount không hợp lệ!";
                    return false;
                }

                decimal amount_limit = 0;
                long num_of_day_limit;

                decimal used_amount = 0;

                string gl41 = "131202";
                // DateTo gets 24*60*60-1 = 86,399 added, which lets a tranDate later on the
                // contract's last day still match. With the ORDER BY, the highest RISKCATEGORY row
                // comes first, and only that row is read.
                sql = "Select Cust2POS.I ContractNo, CLimit,CLimitGrace,CPeriodGrace,Stopper From Cust2POS Inner Join v_Customer On Cust2POS.Cust=v_Customer.I "
                    + "Where DateFrom<=" + tranDate + " And DateTo+" + (24 * 60 * 60 - 1) + ">=" + tranDate + " And Cust2POS.Role= (select top 1 I from MD.CreditArea where CAcct = '131202') And Cust2POS.POS=" + posId + " And v_Customer.I = " + customerId + " ORDER BY RISKCATEGORY DESC";

                RS.Open(sql, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                if (!RS.EOF)
                {
                    string contractNo = RS.Fields["ContractNo"].Value + "";

                    string riskStop = RS.Fields["Stopper"].Value + "";
                    // A positive CLimitGrace wins; otherwise the plain CLimit is used. Empty or
                    // null fields parse as 0.
                    amount_limit = decimal.Parse((RS.Fields["CLimitGrace"].Value + "") == "" ? "0" : (RS.Fields["CLimitGrace"].Value + ""));
                    if (amount_limit <= 0)
                        amount_limit = decimal.Parse((RS.Fields["CLimit"].Value + "") == "" ? "0" : (RS.Fields["CLimit"].Value + ""));

                    num_of_day_limit = long.Parse((RS.Fields["CPeriodGrace"].Value + "") == "" ? "0" : (RS.Fields["CPeriodGrace"].Value + ""));

                    // RS is closed here because the account query below reuses it.
                    RS.Close();

                    // Reads the source class of the first integration-1 entry of trType (ordered
                    // by T2E.C). When that row exists and has a value, it replaces the default
                    // gl41 account.
                    string accountFilter = "SELECT TT.I TT, TTE.C E, T2E.Integration ET, T2E.Dir, S.C SrcClass "
                                            + "FROM BOS.TT INNER JOIN BOS.T2E ON TT.I = T2E.T INNER JOIN BOS.TTE ON TTE.I = T2E.E INNER JOIN BOS.AY S ON S.I = Coalesce(T2E.SrcClass2, TTE.SrcClass) "
                                            + "WHERE TT.C = '" + (trType ?? "").Replace("'", "''") + "' And T2E.Integration In (1) Order By T2E.C; ";

                    RS.Open(accountFilter, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        gl41 = (RS.Fields["SrcClass"].Value + "") == "" ? "131202" : (RS.Fields["SrcClass"].Value + "");
                    }
                    RS.Close();


                    // Stopper "1" or "3" turns on the amount check, and "2" or "3" turns on the
                    // days check. Any other value skips both, and the sale passes.
                    if (riskStop == "1" || riskStop == "3")
                    {

                        // Used debt is debit minus credit on the ledger rows whose account starts
                        // with the first five characters of gl41, for this customer and station up
                        // to tranDate. A gl41 shorter than five characters makes Substring throw,
                        // which the outer catch turns into a failure.
                        string cb2_61 = "Select Sum(CnoDr-CnoCr) From " + trTab.Replace("T", "GL")
                                + " GL Inner Join v_Customer Cust On Sub=Cust.I " +
                                " Where Fin = 1 And Left(Acct,5)='" + gl41.Substring(0, 5) + "' And Cust.I=" + customerId + " And DstID=" + posId + " And GL.D<=" + tranDate;

                        RS.Open(cb2_61, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                        if (!RS.EOF)
                            used_amount = decimal.Parse((RS.Fields[0].Value + "") == "" ? "0" : (RS.Fields[0].Value + ""));
                        RS.Close();
                        // Example: limit 100,000,000, used 95,000,000 and amtCheck 6,000,000 give
                        // -1,000,000, so the sale is rejected and the message reports 1,000,000
                        // over the limit.
                        if (amount_limit - used_amount - amtCheck < 0)
                        {
                            reason += "Vượt hạn mức Hợp đồng: " + (amtCheck + used_amount - amount_limit);
                            return false;
                        }

                    }

                    if (riskStop == "2" || riskStop == "3")
                    {
                        // tranDate goes through a d/M/yyyy string so it can be moved back
                        // num_of_day_limit days. DateParse then turns the result back into the
                        // stored form used in the i10 comparison.
                        string tranDateStr = localsetting.DateStrVN(tranDate);
                        DateTime aDate = DateTime.ParseExact(tranDateStr, "d/M/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo);
                        aDate = aDate.AddDays(-num_of_day_limit);
                        string AllowableDate = aDate.ToString("d/M/yyyy");

                        // Counts a document as overdue if it belongs to this customer and station,
                        // is in gl41's class, has i10 before the cutoff, and still has DispAmt not
                        // covered by CM1 children (E 4). A single such row rejects the sale.
                        string cb229_246 = "Select TR.D, TR.N "
                            + "From " + trTab + " TR "
                            + "Inner Join v_Customer Cust On TR.srcID=Cust.I "
                            + "Left Join (Select RefI, Sum(DispAmt) As DispamtChild From " + trTab + " Where T='CM1' And E=4 Group By RefI) ChildTR On TR.I=ChildTR.RefI "
                            + "Where (InvLevel In (3,5) Or T='Z002') And SysS Is Null And DstId=" + posId + " And Cust.I=" + customerId + " And SrcClass=" + gl41 + " And D<=" + tranDate + " And i9 = (select top 1 I from MD.CreditArea where CAcct = '131202') And i10<" + localsetting.DateParse(ref AllowableDate) + " And DispAmt-Coalesce(DispamtChild, 0)>0";

                        RS.Open(cb229_246, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                        if (!RS.EOF)
                        {
                            reason += "Vượt hạn mức Hợp đồng: Số ngày nợ!";
                            return false;
                        }
                        RS.Close();
                    }
                }
                else
                {
                    // No contract row means the customer has no debt arrangement at this station,
                    // so the sale is refused.
                    if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
                    reason += "60|Khách không có công nợ tại cửa hàng.";
                    return false;
                }

                // Reaching here means every enabled check passed.
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including parse errors on contract fields, becomes a rejection
                // and is logged, not rethrown.
                reason += "Xay ra loi trong qua trinh check cong no 411!";
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest - checkCreditLimit412", "Lỗi check công nợ 411: " + ex.ToString()));
                return false;
            }
            finally
            {
                // Leaves RS closed for the caller whichever branch returned.
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
            }
        }
    }
}
