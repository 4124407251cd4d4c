/*
 * Runs one transaction-creation call against the database named by the ZaltalioSqlCon connection
 * string, and holds static helpers for due dates and vehicle invoice limits. Main opens an ADODB
 * connection, binds the shared recordset to it, builds one price line and prints what
 * createZaltalioTransaction returns, followed by the text gathered in its StringBuilder.
 * getDueDate and getDueDate2 read a customer's credit terms and amortization tiers for a point of
 * sale and turn them into a "d/M/yyyy 23:59" due date. KSHD decides whether a plate-identified
 * invoice may be issued by counting that plate's earlier invoices in time windows around the
 * transaction, with collectTran and collectTranByGroup doing the counting. The helpers run their
 * queries through a recordset the caller passes in, opening and closing it query by query, and
 * build SQL text by concatenation through EscapeSql, SqlNumber, SqlNumberList and SqlTableName.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using VALLENEX.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ADODB;
using System.Globalization;
using System.Web;
namespace VALLENEX
{
    public class Program
    {
        /// <summary>
        /// Recordset bound to the connection in Main; getDueDate, getDueDate2, KSHD and getBSXColor
        /// take a recordset parameter named RS, which hides this field inside those methods, so
        /// they use whatever recordset the caller hands them.
        /// </summary>
        static ADODB.Recordset RS = new ADODB.Recordset();

        private static void Main(string[] args)
        {
            ADODB.Connection cnn = new ADODB.Connection();
            // Indexing a connection string name that is absent from the configuration yields null,
            // so the ConnectionString access throws before any connection is tried.
            String constr = System.Configuration.ConfigurationManager.ConnectionStrings["ZaltalioSqlCon"].ConnectionString;
            // Empty user and password defer to the connection string; the -1 options value leaves
            // the connect mode unspecified, so Open returns only once the connection is ready.
            cnn.Open(constr, "", "", -1);
            // Binding here lets later RS.Open calls pass only the SQL text and still run on this
            // connection.
            RS.ActiveConnection = cnn;
            Console.WriteLine("DB Connected");

            var cusCode = "T2011";
            var TrType = "ORD";

            var sb = new StringBuilder();
            List<Model.PrZaltalio> LstPrZaltalio = new List<Model.PrZaltalio>();

            // Looks up the id for code "0800001" in MD.P over this connection; the result becomes
            // the first argument of the only price line built below.
            var PriceUpldID = Utils.getIdByC("MD.P", "0800001", cnn);

            LstPrZaltalio.Add(new Model.PrZaltalio(PriceUpldID, new decimal(0), new decimal(99000), "Card1", "1", "123123"));

            var trDate = "7/10/2025 9:33";
            // DateTimeParse takes the date string by ref and returns the numeric timestamp that
            // the EGASTT constructor receives as its fourth argument.
            EGASTT TMLagacy = new EGASTT("212063", "25100701-1" ,cnn, JALBEZA.localsetting.DateTimeParse(ref trDate), new decimal(123123123) );
            // The StringBuilder is handed to the call and printed on the next line, so any text
            // the call appends to it appears after the returned value.
            Console.WriteLine(TMLagacy.createZaltalioTransaction(TrType, 1, cusCode, LstPrZaltalio, "000012345", "","", "", "", sb, "1", "2", 0, "2", "", null, true));
            Console.WriteLine(sb.ToString());
            // Console.ReadKey throws when input is redirected, so the pause happens only in an
            // interactive console.
            if (!Console.IsInputRedirected) Console.ReadKey();
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a '...' SQL literal, e.g. it's
        /// becomes it''s; null passes through as null.
        /// </summary>
        private static String EscapeSql(String value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Parses as a long with the invariant culture and writes it back, so only an optionally
        /// signed integer with surrounding spaces survives, e.g. " 42 " gives "42"; any other text
        /// throws FormatException, null throws ArgumentNullException and values beyond the long
        /// range throw OverflowException.
        /// </summary>
        private static String SqlNumber(String value)
        {
            return long.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Normalises a comma-separated id list item by item, e.g. "1, 2,3" gives "1,2,3"; an empty
        /// string splits into one empty item, which SqlNumber rejects with an exception.
        /// </summary>
        private static String SqlNumberList(String value)
        {
            return String.Join(",", value.Split(',').Select(v => SqlNumber(v)));
        }

        /// <summary>
        /// Brackets each dot-separated part after trimming spaces and any outer brackets, doubling
        /// a ] inside a name, e.g. "dbo.T2011" and "[dbo].[T2011]" both give "[dbo].[T2011]".
        /// </summary>
        private static String SqlTableName(String value)
        {
            return String.Join(".", value.Split('.').Select(p => "[" + p.Trim().Trim('[', ']').Replace("]", "]]") + "]"));
        }

        /// <summary>
        /// Returns "" when no Cust2POS row matches or no tier yields a pay day; otherwise a
        /// d/M/yyyy date with " 23:59" appended. RiskCat receives the matched row's category, or ""
        /// when none matched.
        /// </summary>
        public static string getDueDate(long custID, String TrType, long D, String POS, ADODB.Recordset RS, out String RiskCat, bool getReal = false)
        {
            var DueDate = "";
            RiskCat = "";
            try
            {
                // D is a timestamp in seconds; integer division by 86400 drops the time of day,
                // e.g. 1720000000 becomes 1719964800, and that day start is what DateFrom and
                // DateTo are compared against.
                double D1 = ((int)D / 86400) * 86400;
                // TrDate keeps only the calendar date from DateStrVN, so all day-of-month checks
                // below use the transaction's day.
                DateTime TrDate = DateTime.ParseExact(JALBEZA.localsetting.DateStrVN(D),
                                 "d/M/yyyy", CultureInfo.InvariantCulture);
                DateTime D2;
                int E1 = 100, GoodsDueDate = 100;
                int DCheck;
                int DPayCheck;
                bool GetValue = false;
                // Rows come back in ascending cutoff day, with a cutoff of 0 or less sorted as 50
                // so it follows every fixed day; the loop depends on this order because E1 carries
                // the previous row's cutoff into the next iteration.
                String SQL = "Select PricingGrp,CPeriod,ArmotizationRule,ArmRuleDetails.toDate,PayDate,Cust2POS.I, RiskCategory From Cust2POS " +
                    "Left Join ArmRuleDetails On ArmotizationRule=ArmRuleDetails.FK " +
                    "Where RiskCategory=[=CNOTAM] And Cust=" + custID + " And POS=" + SqlNumber(POS) +
                    " And Role=(select top 1 CreditArea from BOS.TT where C = '" + EscapeSql(TrType) + "') " +
                    " And DateFrom<=" + D1 + " And DateTo>=" + D1 +
                    " ORDER BY Case When ArmRuleDetails.toDate<=0 Then 50 Else ArmRuleDetails.toDate End";
                // Outside real mode, category 2 rows are tried first and category 1 is the
                // fallback; real mode reads category 1 only. The recordset has to be closed before
                // it can be reopened with the second query.
                if (!getReal)
                {
                    RS.Open(SQL.Replace("[=CNOTAM]", "2"));
                    if (RS.EOF)
                    {
                        RS.Close();
                        RS.Open(SQL.Replace("[=CNOTAM]", "1"));
                    }
                }
                else
                {
                    RS.Open(SQL.Replace("[=CNOTAM]", "1"));
                }
                // Length of the transaction's own month, used to turn relative cutoffs and pay day
                // 31 into real days.
                var MonthDateRange = DateTime.DaysInMonth(TrDate.Year, TrDate.Month);
                if (!RS.EOF)
                {
                    String Cond = "";
                    Cond = RS.Fields["ArmotizationRule"].Value.ToString();
                    // Taken from the first row only; every row of one query shares the category
                    // the placeholder was replaced with.
                    RiskCat = RS.Fields["RiskCategory"].Value.ToString();
                    // A blank amortization rule sends the customer to the fixed-period branch
                    // using CPeriod instead of the tier loop.
                    if (Cond != "")
                    {
                        do
                        {
                            DCheck = int.Parse(RS.Fields["toDate"].Value.ToString());
                            DPayCheck = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            // Cutoff 0 with pay day 31 means month end of the following month,
                            // e.g. a 31/1/2025 transaction: AddMonths clamps to 28/2/2025 and the
                            // due date is "28/2/2025".
                            if (DCheck == 0 && DPayCheck == 31)
                            {
                                D2 = TrDate.AddMonths(1);
                                DueDate = DateTime.DaysInMonth(D2.Year, D2.Month) + "/" + D2.Month + "/" + D2.Year;
                                GetValue = true;
                                break;//31 chot truot den cuoi thang
                            }
                            // A non-positive cutoff counts back from month end, e.g. -2 in a
                            // 30-day month becomes day 28 and 0 becomes day 30.
                            if (DCheck <= 0)
                            {
                                DCheck = MonthDateRange + DCheck;
                            }
                            // Pay day 31 means the last day of this month, and a cutoff of 31 is
                            // clamped the same way so 30-day and 28-day months still compare
                            // correctly.
                            if (DPayCheck == 31)
                            {
                                DPayCheck = MonthDateRange;
                                if (DCheck == 31)
                                {
                                    DCheck = MonthDateRange;
                                }
                            }
                            // The first tier whose cutoff covers the transaction day and whose pay
                            // day is not before that cutoff fixes the due date in the same month,
                            // e.g. cutoff 15, pay day 20, transaction on the 10th of July 2025
                            // gives "20/7/2025".
                            if (TrDate.Day <= DCheck && DPayCheck >= DCheck)
                            {
                                DueDate = DPayCheck + "/" + TrDate.Month + "/" + TrDate.Year;
                                GetValue = true;
                                break;
                            }
                            // GoodsDueDate keeps the smallest raw PayDate seen so far, read again
                            // from the field so a 31 is not replaced by the month length; 100
                            // means none yet.
                            if (int.Parse(RS.Fields["PayDate"].Value.ToString()) < GoodsDueDate)
                            {
                                GoodsDueDate = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            }
                            // When the day lies after the previous cutoff and within this one,
                            // this tier's pay day is taken even if larger; E1 starts at 100, so
                            // the first tier never matches here. Example: tiers (cutoff 10, pay
                            // 25) and (cutoff 20, pay 5) with a transaction on the 15th end with
                            // GoodsDueDate 5, giving the 5th of next month.
                            if (TrDate.Day <= DCheck && TrDate.Day > E1)
                            {
                                GoodsDueDate = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            }
                            // E1 stores the adjusted cutoff, so a relative or clamped day is what
                            // the next tier compares against.
                            E1 = DCheck;
                            RS.MoveNext();
                        } while (!RS.EOF);
                        // GoodsDueDate still at 100 means no tier produced a pay day, and DueDate
                        // then stays empty. Otherwise the pay day is placed in the following
                        // month, and a pay day past that month's end is clamped to its length.
                        if (!GetValue && GoodsDueDate < 100)
                        {
                            D2 = TrDate.AddMonths(1);
                            if (GoodsDueDate > DateTime.DaysInMonth(D2.Year, D2.Month))
                            {
                                GoodsDueDate = DateTime.DaysInMonth(D2.Year, D2.Month);
                            }
                            DueDate = GoodsDueDate + "/" + D2.Month + "/" + D2.Year;
                        }
                    }
                    else//No Amortization Rule
                    {
                        // No rule: due date is the transaction date plus CPeriod days, formatted
                        // by AyDate.
                        TrDate = TrDate.AddDays(int.Parse(RS.Fields["CPeriod"].Value.ToString()));
                        DueDate = JALBEZA.localsetting.AyDate(ref TrDate);
                    }
                }
            
            }
            catch (Exception ex)
            {
                // Every failure, such as a blank or non-numeric toDate or PayDate reaching
                // int.Parse, is rethrown as a plain Exception whose message carries the full
                // original text; the finally block still closes the recordset before it leaves the
                // method.
                throw new Exception("Loi khi get tranDate" + ex.ToString());
            }
            finally
            {
                // Closing here, whether or not a result was found, leaves the caller's recordset
                // ready for its next Open.
                if (RS.State != 0) { RS.Close(); }
            }
            // Only a found date gets the end-of-day time, so an empty result stays empty for the
            // caller to test.
            if (!string.IsNullOrEmpty(DueDate)) { DueDate += " 23:59"; }

            return DueDate;
        }
        /// <summary>
        /// Same query order, fallback and tier rules as getDueDate, but it neither selects nor
        /// returns the risk category; the two bodies are separate copies, so a change to one leaves
        /// the other as it was.
        /// </summary>
        public static String getDueDate2(long custID, String TrType, long D, String POS, ADODB.Recordset RS, bool getReal = false)
        {
            var DueDate = "";
            try
            {
                double D1 = ((int)D / 86400) * 86400;
                DateTime TrDate = DateTime.ParseExact(JALBEZA.localsetting.DateStrVN(D),
                                 "d/M/yyyy", CultureInfo.InvariantCulture);
                DateTime D2;
                int E1 = 100, GoodsDueDate = 100;
                int DCheck;
                int DPayCheck;
                bool GetValue = false;
                // Identical to the getDueDate query except that RiskCategory is not in the select
                // list; the placeholder is still replaced before each Open.
                String SQL = "Select PricingGrp,CPeriod,ArmotizationRule,ArmRuleDetails.toDate,PayDate,Cust2POS.I From Cust2POS " +
                    "Left Join ArmRuleDetails On ArmotizationRule=ArmRuleDetails.FK " +
                    "Where RiskCategory=[=CNOTAM] And Cust=" + custID + " And POS=" + SqlNumber(POS) +
                    " And Role=(select top 1 CreditArea from BOS.TT where C = '" + EscapeSql(TrType) + "') " +
                    " And DateFrom<=" + D1 + " And DateTo>=" + D1 +
                    " ORDER BY Case When ArmRuleDetails.toDate<=0 Then 50 Else ArmRuleDetails.toDate End";
                if (!getReal)
                {
                    RS.Open(SQL.Replace("[=CNOTAM]", "2"));
                    if (RS.EOF)
                    {
                        RS.Close();
                        RS.Open(SQL.Replace("[=CNOTAM]", "1"));
                    }
                }
                else
                {
                    RS.Open(SQL.Replace("[=CNOTAM]", "1"));
                }

                var MonthDateRange = DateTime.DaysInMonth(TrDate.Year, TrDate.Month);
                if (!RS.EOF)
                {
                    String Cond = "";
                    Cond = RS.Fields["ArmotizationRule"].Value.ToString();

                    if (Cond != "")
                    {
                        do
                        {
                            DCheck = int.Parse(RS.Fields["toDate"].Value.ToString());
                            DPayCheck = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            if (DCheck == 0 && DPayCheck == 31)
                            {
                                D2 = TrDate.AddMonths(1);
                                DueDate = DateTime.DaysInMonth(D2.Year, D2.Month) + "/" + D2.Month + "/" + D2.Year;
                                GetValue = true;
                                break;//31 chot truot den cuoi thang
                            }
                            if (DCheck <= 0)
                            {
                                DCheck = MonthDateRange + DCheck;
                            }
                            if (DPayCheck == 31)
                            {
                                DPayCheck = MonthDateRange;
                                if (DCheck == 31)
                                {
                                    DCheck = MonthDateRange;
                                }
                            }
                            if (TrDate.Day <= DCheck && DPayCheck >= DCheck)
                            {
                                DueDate = DPayCheck + "/" + TrDate.Month + "/" + TrDate.Year;
                                GetValue = true;
                                break;
                            }
                            if (int.Parse(RS.Fields["PayDate"].Value.ToString()) < GoodsDueDate)
                            {
                                GoodsDueDate = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            }
                            if (TrDate.Day <= DCheck && TrDate.Day > E1)
                            {
                                GoodsDueDate = int.Parse(RS.Fields["PayDate"].Value.ToString());
                            }
                            E1 = DCheck;
                            RS.MoveNext();
                        } while (!RS.EOF);
                        if (!GetValue && GoodsDueDate < 100)
                        {
                            D2 = TrDate.AddMonths(1);
                            if (GoodsDueDate > DateTime.DaysInMonth(D2.Year, D2.Month))
                            {
                                GoodsDueDate = DateTime.DaysInMonth(D2.Year, D2.Month);
                            }
                            DueDate = GoodsDueDate + "/" + D2.Month + "/" + D2.Year;
                        }
                    }
                    else//No Amortization Rule
                    {
                        TrDate = TrDate.AddDays(int.Parse(RS.Fields["CPeriod"].Value.ToString()));
                        DueDate = JALBEZA.localsetting.AyDate(ref TrDate);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Loi khi get tranDate" + ex.ToString());
            }
            finally
            {
                if (RS.State != 0) { RS.Close(); }
            }
            if (!string.IsNullOrEmpty(DueDate)) { DueDate += " 23:59"; }
            return DueDate;
        }
        /// <summary>
        /// Returns true when the invoice may be issued, which includes a warning appended to msg,
        /// and false when blocked, when thresholds are missing or when any step throws. Entries
        /// added to msg have the form CODE^text; the missing-threshold branch replaces msg instead
        /// of appending.
        /// </summary>
        public static bool KSHD(ref ADODB.Recordset RS, String posId, String TrTab, String TCode, String lstPrdIdStr, long trDate, String taxCode, String vehicleNo, String vehicleRegColor, ref String msg, String vehicleType = "1")
        {
            try
            {
                var vehicleBlockTime = 0;
                var vehiclegPGrpBlockTime = 0;

                var veihicleCheckStartTime = 0L;
                var veihicleCheckEndTime = 0L;
                var veihicleCheckOverTime = 0L;

                var veihiclePGrpCheckStartTime = 0L;
                var veihiclePGrpCheckOverTime = 0L;

                // All five thresholds come from MD.sysparams through the same recordset before any
                // other query; both block times are hours, as the AddHours calls and the * 3600
                // comparisons show.
                var VEHICLE_CHECK_TRANS_LIST = Utils.getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='VEHICLE_CHECK_TRANS_LIST'");
                var vehicleTimeTmp = Utils.getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='VEHICLE_BLOCK_TIME'");
                var vehiclegPGrpTimeTmp = Utils.getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='VEHICLE_PGRP_BLOCK_TIME'");
                var VEHICLE_MAX_TRANS = Utils.getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='VEHICLE_MAX_TRANS'");
                var VEHICLE_MIN_TRANS = Utils.getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='VEHICLE_MIN_TRANS'");

                int Fuel_Valid_Type = -1;
                int MAX_TRANS, MIN_TRANS;
                String productGroup = "";
                bool Allow_P_only_from_E = false;
                // The appended comma lets the last list entry match, e.g. "ORD,RET" becomes
                // "ORD,RET," which contains "RET,". The check applies only with a plate number and
                // vehicleType "1"; otherwise the method returns true at the end.
                if ((VEHICLE_CHECK_TRANS_LIST + ",").Contains(TCode + ",") && !string.IsNullOrEmpty(vehicleNo) && vehicleType == "1")
                {
                    // All four values must parse as integers; one failure skips every check and
                    // returns false with the "not declared" message.
                    if (int.TryParse(vehicleTimeTmp, out vehicleBlockTime)
                        && int.TryParse(VEHICLE_MAX_TRANS, out MAX_TRANS)
                        && int.TryParse(VEHICLE_MIN_TRANS, out MIN_TRANS)
                        && int.TryParse(vehiclegPGrpTimeTmp, out vehiclegPGrpBlockTime))
                    {
                        // Product group of the invoice being issued, under top group '11'; only
                        // the first row's code is kept.
                        RS.Open(String.Format("Select Distinct G1.C " +
                                              "From v_Pa P1 Inner Join v_Pgrp G1 On P1.Grp1=G1.I And P1.I In ({0}) " +
                                              "Inner Join MD.PTOP T1 ON G1.Parent=T1.I Where T1.C='11'", SqlNumberList(lstPrdIdStr)));
                        if (!RS.EOF)
                        {
                            productGroup = Utils.StrNull(RS.Fields["C"].Value);
                        }
                        if (RS.State != 0) { RS.Close(); }

                        // A blank colour matches rows whose FormatColor IS NULL; with no rule row
                        // Fuel_Valid_Type stays -1.
                        RS.Open(String.Format("Select PGroupCheckRange, FuelType " +
                                              "From MD.UTransRules Where VehicleNo='{0}' And FormatColor {1}", EscapeSql(vehicleNo), string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL" : String.Format("='{0}'", EscapeSql(vehicleRegColor))));
                        if (!RS.EOF)
                        {
                            Fuel_Valid_Type = Utils.CIntNull(RS.Fields["FuelType"].Value);
                        }
                        if (RS.State != 0) { RS.Close(); }

                        // A tax-code rule replaces both thresholds with its own ranges and sets
                        // Allow_P_only_from_E, which later limits counting to invoices carrying
                        // this tax code.
                        if (!string.IsNullOrEmpty(taxCode))
                        {
                            RS.Open(String.Format("Select InvoiceCheckRange, InvoiceWarningRange, InvoiceBlockRange " +
                                                  "From TaxcodeRules Where VehicleNo='{0}' And Taxcode='{1}' And FormatColor {2}", EscapeSql(vehicleNo), EscapeSql(taxCode), string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL" : String.Format("='{0}'", EscapeSql(vehicleRegColor))));
                            if (!RS.EOF)
                            {
                                MAX_TRANS = Utils.CIntNull(RS.Fields["InvoiceBlockRange"].Value);
                                MIN_TRANS = Utils.CIntNull(RS.Fields["InvoiceWarningRange"].Value);
                                Allow_P_only_from_E = true;
                            }
                            if (RS.State != 0) { RS.Close(); }
                        }

                        // TrDate has minute precision because of the "d/M/yyyy H:m" format; the
                        // window ends are built in hours and turned back into timestamps through
                        // DateTimeParse, e.g. block time 24 and 10/7/2025 9:33 give 9/7/2025
                        // 09:33:00 and 11/7/2025 09:33:00.
                        DateTime TrDate = DateTime.ParseExact(JALBEZA.localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);     // trDate of invoice
                        var datestr1 = TrDate.AddHours(-1 * vehicleBlockTime).ToString("d/M/yyyy HH:mm:ss");
                        var datestr2 = TrDate.AddHours(vehicleBlockTime).ToString("d/M/yyyy HH:mm:ss");

                        // The raw trDate closes the left window and opens the right one, so an
                        // invoice at exactly trDate is counted in both.
                        veihicleCheckEndTime = trDate;
                        veihicleCheckStartTime = JALBEZA.localsetting.DateTimeParse(ref datestr1);
                        veihicleCheckOverTime = JALBEZA.localsetting.DateTimeParse(ref datestr2);

                        DateTime TrDate2 = DateTime.ParseExact(JALBEZA.localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);     // trDate of invoice
                        var datestr3 = TrDate2.AddHours(-1 * vehiclegPGrpBlockTime).ToString("d/M/yyyy HH:mm:ss");
                        var datestr4 = TrDate2.AddHours(vehiclegPGrpBlockTime).ToString("d/M/yyyy HH:mm:ss");

                        veihiclePGrpCheckStartTime = JALBEZA.localsetting.DateTimeParse(ref datestr3);
                        veihiclePGrpCheckOverTime = JALBEZA.localsetting.DateTimeParse(ref datestr4);

                        Boolean cont = false;
                        // With no vehicle fuel rule, the products on this invoice must all fall in
                        // one group under '11'; more than one group blocks at once.
                        if (!string.IsNullOrEmpty(lstPrdIdStr) && Fuel_Valid_Type == -1)
                        {
                            RS.Open(String.Format("Select Count(Distinct G.C) From v_Pa P Inner Join v_Pgrp G On P.Grp1=G.I Inner Join MD.PTOP T ON G.Parent=T.I Where T.C='11' And P.I In ({0}) Having Count(Distinct G.C) > 1", SqlNumberList(lstPrdIdStr)));
                            if (!RS.EOF)
                            {
                                msg += "INVOICE_MULTIPLE_PRODUCT_GROUP^Hệ thống chặn phát hành HDDT: Chỉ cho phép phát hành hóa đơn có mặt hàng thuộc cùng nhóm Xăng hoặc Dầu đối với Nhận dạng = Biển số xe;";
                                cont = true;
                            }
                            if (RS.State != 0) { RS.Close(); }
                        }
                        if (!cont)
                        {
                            // Fuel type 1 allows only group '0201' and type 2 forbids it, so the
                            // query searches for a product breaking the rule; any row blocks.
                            if (Fuel_Valid_Type == 1 || Fuel_Valid_Type == 2)
                            {
                                RS.Open(String.Format("Select Distinct G.C From v_Pa P Inner Join v_Pgrp G On P.Grp1=G.I Inner Join MD.PTOP T ON G.Parent=T.I Where T.C='11' And P.I In ({0}) And G.C {1} '0201'", SqlNumberList(lstPrdIdStr), Fuel_Valid_Type == 1 ? "<>" : "="));
                                if (!RS.EOF)
                                {
                                    msg += "INVOICE_NOT_IN_PRODUCT_GROUP^Hệ thống chặn phát hành HDDT (Theo cấu hình KSHĐ): Chỉ cho phép phát hành hóa đơn có mặt hàng thuộc nhóm " + (Fuel_Valid_Type == 1 ? "Xăng" : "Dầu") + " cho Biển số xe = [" + vehicleNo + "]";
                                    cont = true;
                                }
                                if (RS.State != 0) { RS.Close(); }
                            }
                        }
                        // Reached only when the invoice's own products passed, and then compared
                        // with the plate's invoice history.
                        if (!cont)
                        {
                            List<Model.ETran> ListTb1Trans = new List<Model.ETran>();
                            List<String> CritialTransList = new List<String>();
                            List<String> WarningTransList = new List<String>();
                            List<String> CritialGroupList = new List<String>();
                            String SQL;

                            // Lay ra nhanh phuong tien tu doan start den doan end
                            SQL = String.Format("SELECT DISTINCT E3.B, E3.D, G.C, E3.N, E3.I14 Tax\r\n" +
                                                 "                             FROM {0} E3\r\n" +
                                                 "                             INNER JOIN {1} E2 ON E3.B = E2.B\r\n" +
                                                 "                             AND E3.ET = 3 AND E3.Fin = 1\r\n" +
                                                 "                             AND E3.DstId = {2}\r\n" +
                                                 "                             AND E3.D > 1741132799\r\n" + // Ngay dau tien thuc hien hoa đơn điện tử
                                                 "                             AND E3.D BETWEEN {3} AND {4}\r\n" +
                                                 "                             AND E2.E = 7201 AND E2.i10 = 1\r\n" +
                                                 "                             AND E2.i11 = '{5}'\r\n" +
                                                // Trùng Số dòng tăng ca (ICol13) lọc theo Màu Ký hiệu.
                                                 "                             AND E2.i13 {6}\r\n" +
                                                 "                             INNER JOIN {7} E1 ON E3.B = E1.B\r\n" +
                                                 "                             INNER JOIN v_Pa P ON P.I = E1.WaterId\r\n" +
                                                 "                             INNER JOIN v_Pgrp G ON P.Grp1 = G.I\r\n" +
                                                 "                             INNER JOIN MD.PTOP T ON G.PARENT = T.I AND T.C = '11'\r\n" +
                                                 "                             ORDER BY E3.D, G.C", SqlTableName(TrTab), SqlTableName(TrTab), SqlNumber(posId), Math.Min(veihicleCheckStartTime, veihiclePGrpCheckStartTime), Math.Max(veihicleCheckOverTime, veihiclePGrpCheckOverTime), EscapeSql(vehicleNo), string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL" : String.Format("='{0}'", EscapeSql(vehicleRegColor)), SqlTableName(TrTab)
                                                 );
                            // One fetch over the union of both windows, from the earlier start to
                            // the later end, serves the count and group checks alike. Rows are
                            // distinct on B, D, group code, N and tax, so an invoice with products
                            // in two groups gives two rows. The SQL is also written to the
                            // console.
                            Console.WriteLine(SQL);
                            RS.Open(SQL);
                            while (!RS.EOF)
                            {
                                // The product group code from G.C is stored in CustomerCode, which
                                // collectTranByGroup reads; Sequence keeps the raw D timestamp
                                // used in every window comparison below.
                                ListTb1Trans.Add(new Model.ETran
                                {
                                    BranchCode = Utils.StrNull(RS.Fields["B"].Value),
                                    Sequence = Utils.CLngNull(RS.Fields["D"].Value),
                                    TransactionDate = DateTime.ParseExact(JALBEZA.localsetting.DateTimeStrVN(Utils.CLngNull(RS.Fields["D"].Value)), "d/M/yyyy H:m", CultureInfo.InvariantCulture),
                                    CustomerCode = Utils.StrNull(RS.Fields["C"].Value),
                                    CustomerName = Utils.StrNull(RS.Fields["N"].Value),
                                    TaxCode = Utils.StrNull(RS.Fields["Tax"].Value)
                                });
                                RS.MoveNext();
                            }
                            if (RS.State != 0) { RS.Close(); }

                            // Checks the fixed windows [start, trDate] and [trDate, over]; the tax
                            // code is passed only when a tax-code rule was found, and an empty
                            // string turns tax filtering off.
                            collectTran(ListTb1Trans, veihicleCheckStartTime, veihicleCheckEndTime, MIN_TRANS, MAX_TRANS, ref WarningTransList, ref CritialTransList, Allow_P_only_from_E ? taxCode : String.Empty);
                            collectTran(ListTb1Trans, veihicleCheckEndTime, veihicleCheckOverTime, MIN_TRANS, MAX_TRANS, ref WarningTransList, ref CritialTransList, Allow_P_only_from_E ? taxCode : String.Empty);

                            // Distinct invoice timestamps on each side of trDate become candidate
                            // window ends.
                            var listD_Left = ListTb1Trans.Where(t => t.Sequence >= veihicleCheckStartTime && t.Sequence <= veihicleCheckEndTime).Select(t => t.Sequence).ToList().Distinct();
                            var listD_Right = ListTb1Trans.Where(t => t.Sequence >= veihicleCheckEndTime && t.Sequence <= veihicleCheckOverTime).Select(t => t.Sequence).ToList().Distinct();
                            // Each pair with left before right, trDate between them and a span of
                            // at most the block time becomes one more window, catching bursts that
                            // straddle trDate and fit neither fixed window. Example with 24 hours:
                            // invoices at trDate-20h and trDate+3h span 23h, so that window is
                            // counted too.
                            var Dra = listD_Left.SelectMany(left => listD_Right, (left, right) => new { left, right }).Where(a => veihicleCheckEndTime >= a.left && veihicleCheckEndTime <= a.right).Where(a => !(a.left == a.right) && (a.right - a.left) <= vehicleBlockTime * 3600).Select(a => new { a.left, a.right }).ToList().Distinct();

                            foreach (var td in Dra.ToList())
                            {
                                collectTran(ListTb1Trans, td.left, td.right, MIN_TRANS, MAX_TRANS, ref WarningTransList, ref CritialTransList, Allow_P_only_from_E ? taxCode : String.Empty);
                            }

                            // Them dieu kien kiem tra nhom mat hang.
                            if (Fuel_Valid_Type != 3)
                            {
                                // Fuel type 3 skips the group check; otherwise the same fixed and
                                // straddling windows are built from the group block time and fed
                                // to collectTranByGroup.
                                collectTranByGroup(ListTb1Trans, veihiclePGrpCheckStartTime, veihicleCheckEndTime, Fuel_Valid_Type, productGroup, ref CritialGroupList);
                                collectTranByGroup(ListTb1Trans, veihicleCheckEndTime, veihiclePGrpCheckOverTime, Fuel_Valid_Type, productGroup, ref CritialGroupList);

                                var listPGrpD_Left = ListTb1Trans.Where(t => t.Sequence >= veihiclePGrpCheckStartTime && t.Sequence <= veihicleCheckEndTime).Select(t => t.Sequence).ToList().Distinct();
                                var listPGrpD_Right = ListTb1Trans.Where(t => t.Sequence >= veihicleCheckEndTime && t.Sequence <= veihiclePGrpCheckOverTime).Select(t => t.Sequence).ToList().Distinct();
                                var Dra2 = listPGrpD_Left.SelectMany(left => listPGrpD_Right, (left, right) => new { left, right }).Where(a => veihicleCheckEndTime >= a.left && veihicleCheckEndTime <= a.right).Where(a => !(a.left == a.right) && (a.right - a.left) <= vehiclegPGrpBlockTime * 3600).Select(a => new { a.left, a.right }).ToList().Distinct();

                                foreach (var td in Dra2.ToList())
                                {
                                    collectTranByGroup(ListTb1Trans, td.left, td.right, Fuel_Valid_Type, productGroup, ref CritialGroupList);
                                }
                            }

                            // Priority is group conflict, then block count, then warning; only the
                            // first two set cont, so only they make the method return false.
                            if (CritialGroupList.Count > 0)
                            {
                                cont = true;
                                // The group block time is shown in days by integer division, e.g.
                                // 72 hours shows 3 and 36 shows 1.
                                msg += "MULTIPLE_PRODUCT_GROUP^" + String.Format("Hệ thống chặn phát hành HDDT: Trong {0} ngày gần nhất, chỉ cho phép phát hành hóa đơn mặt hàng Xăng hoặc Dầu. BKS [{1}] đã phát hành các hóa đơn sau: [{2}]", vehiclegPGrpBlockTime / 24, vehicleNo, string.Join(",", CritialGroupList.ToArray()));
                            }
                            else if (CritialTransList.Count > 0)
                            {
                                cont = true;
                                msg += "TOO_MANY_INVOICES_FOR_SAME_VEHICLE^" + String.Format("Hệ thống chặn phát hành HDDT {0}: Trong {1} giờ gần nhất, cho phép phát hành tối đa {2} hóa đơn mặt hàng Xăng hoặc Dầu. BKS[{3}] đã phát hành {4} hóa đơn sau: [{5}]",
                                                   Allow_P_only_from_E ? "(Theo cấu hình KSHĐ)" : "", vehicleBlockTime, MAX_TRANS, vehicleNo, CritialTransList.Count, string.Join(",", CritialTransList.ToArray()));
                            }
                            else if (WarningTransList.Count > 0)
                            {
                                // A warning leaves cont false, so the method returns true and the
                                // caller finds WARNING_TO_CONTINUE in msg.
                                msg += "WARNING_TO_CONTINUE^" + String.Format("Hệ thống cảnh báo {0}: Trong {1} giờ gần nhất, cho phép phát hành tối đa {2} hóa đơn mặt hàng Xăng hoặc Dầu. BKS[{3}] đã phát hành {4} hóa đơn sau: [{5}]",
                                            Allow_P_only_from_E ? "(Theo cấu hình KSHĐ)" : "", vehicleBlockTime, MAX_TRANS, vehicleNo, WarningTransList.Count, string.Join(",", WarningTransList.ToArray()));
                            }
                            
                            return !cont;
                        }
                        // Reached when one of the invoice's own product checks already set cont,
                        // so this returns false.
                        return !cont;
                    }
                    else
                    {
                        msg = "Chưa khai báo thông số kiểm soát phương tiện";
                        return false;
                    }
                }
                // The control does not apply to this transaction code, plate or vehicle type, so
                // issuing is allowed and msg is untouched.
                return true;
            }
            catch (Exception exc)
            {
                // Any failure, such as an empty or non-numeric product id list rejected by
                // SqlNumberList, is appended to msg and treated as blocked.
                msg += "Lỗi khi check Kiểm soát hoá đơn: " + exc.ToString();
                return false;
            }
        }
        /// <summary>
        /// Counts distinct B codes with Sequence in [fromDate, toDate], inclusive at both ends,
        /// optionally only those with the given tax code. Union builds a new list, so the lists are
        /// passed by ref to hand the result back and stay free of duplicates across windows.
        /// </summary>
        private static void collectTran(List<Model.ETran> listTrans, Int64 fromDate, Int64 toDate, int MIN_TRANS, int MAX_TRANS, ref List<String> WarningTransList, ref List<String> CritialTransList, String tax = "")
        {
            List<String> list;
            if (string.IsNullOrEmpty(tax))
            {
                list = listTrans.Where(t => t.Sequence >= fromDate && t.Sequence <= toDate).Select(t => t.BranchCode).Distinct().ToList();
            }
            else
            {
                list = listTrans.Where(t => t.Sequence >= fromDate && t.Sequence <= toDate && t.TaxCode == tax).Select(t => t.BranchCode).Distinct().ToList();
            }

            // The critical test comes first, so a window meeting both thresholds only lands in the
            // critical list; e.g. MIN 2 and MAX 3: three distinct codes are critical, two are a
            // warning, one is ignored.
            if (list.Count >= MAX_TRANS)
                CritialTransList = CritialTransList.Union(list).ToList();
            else if (list.Count >= MIN_TRANS)
                WarningTransList = WarningTransList.Union(list).ToList();
        }

        /// <summary>
        /// Flags a window as mixing product groups and, when it does, adds every B code in that
        /// window to CritialGroupList, passed by ref because Union replaces the list.
        /// </summary>
        private static void collectTranByGroup(List<Model.ETran> listTrans, Int64 fromDate, Int64 toDate, int FuelValidType, String ProductGroup, ref List<String> CritialGroupList)
        {
            var listWarningTb1Trans = listTrans.Where(t => t.Sequence >= fromDate && t.Sequence <= toDate).Select(t => t.BranchCode).Distinct().ToList();
            // Group codes seen in the window plus the current invoice's group, filtered by fuel
            // type: type 1 keeps groups other than '0201', type 2 keeps only '0201', any other
            // value keeps all. E.g. type -1, window groups {A} and current group B give {A, B},
            // two groups, so the window is flagged.
            var tmpList = listTrans.Where(t => t.Sequence >= fromDate && t.Sequence <= toDate).Select(t => t.CustomerCode).Distinct().Union(new List<String>() { ProductGroup }).Where(g => FuelValidType == 1 ? g != "0201" : FuelValidType == 2 ? g == "0201" : true).Distinct().ToList();

            if (tmpList.Count > 1)
            {
                CritialGroupList = CritialGroupList.Union(listWarningTb1Trans).ToList();
            }
        }

        /// <summary>
        /// Reads the plate colour code and may shorten the caller's plate: a trailing letter is
        /// removed from bsx and mapped straight to a code, while a plate ending in a digit stays as
        /// it is and is looked up.
        /// </summary>
        public static String getBSXColor(ref ADODB.Recordset RS, String posId, ref String bsx)
        {
            try
            {
                // An empty or null plate makes Last throw, which the catch turns into "1".
                var lastChar = bsx.Last();
                if (!Char.IsDigit(lastChar))
                {
                    bsx = bsx.Substring(0, bsx.Length - 1);
                    // Example: "51A12345V" leaves bsx as "51A12345" and returns "4"; any letter
                    // other than D, V or X returns "1".
                    switch (lastChar)
                    {
                        case 'D':
                            return "3";
                        case 'V':
                            return "4";
                        case 'X':
                            return "2";
                        default:
                            return "1";
                    }
                }
                else
                {
                    // Takes I13 from this POS's newest T2011 row with E 7201, I10 1 and I11 equal
                    // to the plate, the same columns KSHD filters on; a null I13 becomes '1'.
                    return Utils.getSQLValDefault(RS, String.Format("Select Top 1 COALESCE(I13, '1') from T2011 where DstId = {0} And E = '7201' And I10 = 1 And I11 = '{1}' Order by D desc", SqlNumber(posId), EscapeSql(bsx)));
                }
            }
            catch
            {
                // Every failure, including a non-numeric posId rejected by SqlNumber, falls back
                // to colour code "1".
                return "1";
            }
        }

        public static int AddTest(int a, int b)
        {
            return a + b;
        }
    }
}
