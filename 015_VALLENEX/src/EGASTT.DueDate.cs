/*
 * Works out when a customer's transaction at a point of sale falls due, using the credit rules
 * valid on the transaction day. getDueDate looks up the credit area for the transaction type and
 * reads the customer's matching rule rows through the caller's Recordset. It then either walks
 * day-of-month windows or adds a fixed credit period. The result is a date string with " 23:59"
 * appended, or empty when nothing applies.
 */
using System;
using System.Linq;
using ADODB;
using JALBEZA;
using VALLENEX.Utilities;

using System.Globalization;


namespace VALLENEX
{
    public partial class EGASTT
    {
        #region Main functions
        #region getDueDate
        /// <summary>
        /// getDueDate
        /// </summary>
        /// <param name="custID"></param>
        /// <param name="TrType"></param>
        /// <param name="D"></param>
        /// <param name="POS"></param>
        /// <param name="RS"></param>
        /// <param name="RiskCat"></param>
        /// <param name="getReal"></param>
        /// <returns></returns>
        public static string getDueDate(long custID, string TrType, long D, string POS, Recordset RS, out string RiskCat, bool getReal = false)
        {

            string DueDt = "";
            RiskCat = "";
            try
            {
                // Rounds D down to a multiple of 86400, the start of its day in seconds, so
                // DateFrom and DateTo are compared against whole days. For example, 90000 becomes
                // 86400.
                long LD = (int)D / 86400 * 86400;
                DateTime TransDt = DateTime.ParseExact(localsetting.DateStrVN(D), "d/M/yyyy", CultureInfo.InvariantCulture);
                DateTime nextDate;

                // MinNo stays 100 until a pay day is recorded, so 100 means no fallback. CurrNo
                // holds the previous row's cutoff and starts at 100, so the first row never passes
                // the window test below.
                int MinNo = 100;
                int CurrNo = 100;
                int ToDay, NextDay;
                // Has31 marks that the loop found a due date, whatever the day.
                bool Has31 = false;

                // A CreditArea of "-1" adds no Role filter to the query.
                string sCreditArea = Utils.getSQLVal(RS, "Select Top 1 CreditArea from BOS.TT where C = '" + (TrType ?? "").Replace("'", "''") + "'");


                // Rows are ordered by cutoff day, and non-positive cutoffs are sorted as 50, after
                // every real day of the month.
                string strQuery = @"Select  1 As RiskCategory, PricingGrp,CPeriod,ArmotizationRule,COALESCE(ARMD.toDate,0) toDate,COALESCE(PayDate,0) PayDate,cust2POS.Role, creditI,Cust2POS.I From v_Cust2POS Cust2POS Left Join v_ArmRuleDetails ARMD On ArmotizationRule=ARMD.FK "
                        + "Where Cust=" + custID + " And POS='" + (POS ?? "").Replace("'", "''") + "'" + (sCreditArea != "-1" ? string.Format(" And Role={0}", sCreditArea) : "") + " And DateFrom<=" + LD + " And DateTo>=" + LD + " ORDER BY Case When ARMD.toDate<=0 Then 50 Else ARMD.toDate End";

                // Unless getReal is set, the query is opened with 2 first and reopened with 1 when
                // that yields no rows.
                if (!getReal)
                {
                    RS.Open(strQuery.Replace("[=CNOTAM]", "2"));
                    if (RS.EOF == true)
                    {
                        if (RS.State != 0) { RS.Close(); }
                        RS.Open(strQuery.Replace("[=CNOTAM]", "1"));
                    }
                }
                else
                {
                    RS.Open(strQuery.Replace("[=CNOTAM]", "1"));
                }
                int TranDays = DateTime.DaysInMonth(TransDt.Year, TransDt.Month);

                if (RS.EOF == false)
                {
                    RiskCat = RS.Fields["RiskCategory"].Value.ToString();

                    if (RS.Fields["ArmotizationRule"].Value.ToString() != "")
                    {
                        while (RS.EOF == false)
                        {
                            ToDay = Int32.Parse(RS.Fields["toDate"].Value.ToString());
                            NextDay = Int32.Parse(RS.Fields["PayDate"].Value.ToString());

                            // A cutoff of 0 with pay day 31 means payment on the last day of next
                            // month, so a January transaction is due at the end of February.
                            if (ToDay == 0 && NextDay == 31)
                            {
                                //Neu den ngay hien tai tra lai trong thang ke cuoi cua thang hien tai
                                nextDate = TransDt.AddMonths(1);
                                DueDt = DateTime.DaysInMonth(nextDate.Year, nextDate.Month) + "/" + nextDate.Month + "/" + nextDate.Year;
                                Has31 = true;
                                break;
                            }
                            // Non-positive cutoffs count back from the end of the transaction
                            // month: -3 in a 30-day month gives 27.
                            if (ToDay <= 0)
                            {
                                ToDay = TranDays + ToDay;
                            }
                            // Pay day 31 means the month's last day, so both it and a cutoff of 31
                            // are clamped to this month's length.
                            if (NextDay == 31)
                            {
                                NextDay = TranDays;
                                if (ToDay == 31) { ToDay = TranDays; }
                            }
                            // The transaction falls in this window and the pay day is not before
                            // the cutoff, so it is due this month. Day 10 with cutoff 15 and pay
                            // day 20 gives 20/M/yyyy.
                            if (TransDt.Day <= ToDay && NextDay >= ToDay)
                            {
                                DueDt = NextDay + "/" + TransDt.Month + "/" + TransDt.Year;
                                Has31 = true;
                                break;
                            }
                            else
                            {
                                if (Int32.Parse(RS.Fields["PayDate"].Value.ToString()) < MinNo)
                                {
                                    MinNo = Int32.Parse(RS.Fields["PayDate"].Value.ToString());
                                }
                                // A day after the previous cutoff but within this one belongs to
                                // this window, whose pay day then moves to next month; it replaces
                                // the smallest pay day.
                                if (TransDt.Day <= ToDay && TransDt.Day > CurrNo)
                                {
                                    MinNo = Int32.Parse(RS.Fields["PayDate"].Value.ToString());
                                }

                                CurrNo = ToDay;
                            }
                            RS.MoveNext();
                        }
                        // With no match, the chosen pay day falls in next month and is clamped to
                        // that month's length: 31 in a 30-day month gives 30.
                        if (Has31 == false && MinNo < 100)
                        {
                            //Nếu không có ngày nào nhỏ hơn thì ngày trả lại của tháng sau
                            nextDate = TransDt.AddMonths(1);
                            if (MinNo > DateTime.DaysInMonth(nextDate.Year, nextDate.Month))
                            {
                                MinNo = DateTime.DaysInMonth(nextDate.Year, nextDate.Month);
                            }
                            DueDt = MinNo + "/" + nextDate.Month + "/" + nextDate.Year;
                        }
                    }
                    else {
                        // Without an amortization rule, only the first row is used, and the due
                        // date is CPeriod days after the transaction.
                        nextDate = TransDt.AddDays(Int32.Parse(RS.Fields["CPeriod"].Value.ToString()));
                        DueDt = localsetting.AyDate(ref nextDate);
                    }
                }
            }
            catch (Exception exc)
            {
                throw new Exception("Loi khi get tranDate" + exc.ToString());
            }
            finally
            {
                // The caller's Recordset is closed here on both success and failure.
                if (RS.State != 0) { RS.Close(); }
            }
            // An empty result is returned without the time suffix.
            if (!string.IsNullOrEmpty(DueDt))
            {
                DueDt = DueDt + " 23:59";
            }
            return DueDt;
        }
        #endregion
        #endregion
    }
}
