/*
 * Static helpers for an ADODB-backed app. They run ad-hoc SQL through caller-supplied Recordsets,
 * convert DBNull values, validate and reformat identifier and plate strings, compute a price with
 * discounts, and call a remote vehicle-type service. The SQL helpers all follow the same pattern:
 * open the Recordset, read the first row, and close it in a finally block, so one Recordset can be
 * reused across calls. FormatBSX relies on GetVehicleTypeFromBRITETOR, which builds its checksum
 * through EncryptRSASHA and reads its settings through getSQLValDefault.
 */
using ADODB;
using BosBase;
using JALBEZA;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using VALLENEX.Model;

namespace VALLENEX.Utilities
{
    /// <summary>
    /// Holds no fields, so calls share no state; callers own each Recordset, its connection and its
    /// lifetime, except in getIdByC.
    /// </summary>
    public class Utils
    {
        public static long getCustIdFromBritetorIdOrTax(string britetorId, Recordset RS,bool MDFirst = false, bool onlyMD = false, bool onlyCC = false)
        {
            try
            {
                string tbName = "v_Customer";
                string order = "";
                // onlyMD wins over onlyCC, and both ignore MDFirst. The PartyType ordering applies
                // only to the combined view.
                if (onlyMD)
                {
                    tbName = "MD.Customer";
                }
                else if (onlyCC)
                {
                    tbName = "Customer";
                }
                else if (MDFirst)
                {
                    order = "Order by PartyType";
                }
                else
                {
                    order = "Order by PartyType desc";
                }
                // One value is compared against both britetorId and TaxCode, with single quotes
                // doubled. A null id becomes an empty string. A NULL CustomerRole counts as role
                // 1.
                RS.Open(string.Format("Select top 1 I from {0} where (britetorId ='{1}' Or TaxCode = '{1}') And COALESCE(CustomerRole, 1) = 1 {2}",tbName,(britetorId ?? "").Replace("'", "''"), order));
                // Reading a field when no row exists raises an ADO error, which the catch turns
                // into 0, so "no match" and "failure" look the same to callers.
                return Convert.ToInt64(RS.Fields["I"].Value is DBNull ? 0 : long.Parse(RS.Fields["I"].Value.ToString()));
            }
            catch 
            {
                return 0;
            }
            finally
            {
                // State 0 is the closed state; closing only when open keeps the finally block from
                // throwing after a failed Open.
                if(RS.State != 0)
                {
                    RS.Close();
                }
            }
        }

        public static string getIdByC(string tableName, string C, ADODB.Connection conn)
        {
            ADODB.Recordset RS = new ADODB.Recordset();
            RS.ActiveConnection = conn;
            try
            {
                // tableName is concatenated as is, so it must be a table name the caller controls.
                // Only C has its quotes doubled.
                RS.Open("SELECT TOP 1 I FROM " + tableName + " WHERE C = '" + (C ?? "").Replace("'", "''") + "'");
                if (!RS.EOF)
                {
                    return RS.Fields["I"].Value.ToString();
                }
                else
                {
                    return "";
                }
            }
            catch (Exception e)
            {
                return "";
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
        }

        /// <summary>
        /// Returns the first column of the first row as text. An empty result, DBNull or an
        /// exception yields defaultValue, which by default is the literal SQL word "null", so the
        /// result can be spliced straight into SQL.
        /// </summary>
        public static string getSQLVal(Recordset RS, string qry, string defaultValue = "null")
        {
            string RES = defaultValue;
            try
            {
                RS.Open(qry);
                if (!RS.EOF)
                {
                    RES = (RS.Fields[0].Value is DBNull) ? defaultValue : (RS.Fields[0].Value.ToString());
                }
                // The finally block still closes RS before this value reaches the caller.
                return RES;
            }
            catch (Exception e)
            {
                Console.WriteLine("XXX");
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return RES;
        }

        /// <summary>
        /// Same contract as getSQLVal, but the default is "" and failures are silent. The settings
        /// readers below rely on this for missing keys.
        /// </summary>
        public static string getSQLValDefault(Recordset RS, string qry, string defaultValue = "")
        {
            string RES = defaultValue;
            try
            {
                RS.Open(qry);
                if (!RS.EOF)
                {
                    RES = (RS.Fields[0].Value is DBNull) ? defaultValue : (RS.Fields[0].Value.ToString());
                }
            }
            catch
            {
                //Do nothing
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return RES;
        }

        /// <summary>
        /// Inserts a row stamped with the server date into the sequence table and returns the
        /// generated ID from the OUTPUT clause as text.
        /// </summary>
        public static string getSeqSaleLog(ref Recordset RS)
        {
            try
            {
                RS.Open("Insert into CHXD.SaleLog_Seq OUTPUT inserted.ID values(GetDate());");
                return RS.Fields[0].Value.ToString();
            }
            catch (Exception e)
            {
                // Unlike the other helpers, this one rethrows: callers cannot go on without a
                // sequence value.
                throw new Exception("Lỗi lấy I trong SaleLog_Seq: " + e.ToString());
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
        }

        /// <summary>
        /// Maps DBNull to ""; any other object uses ToString, so a plain null throws
        /// NullReferenceException.
        /// </summary>
        public static string StrNull(object s)
        {
            if (s is DBNull)
                return "";
            return s.ToString();
        }

        public static double CDblNull(object s)
        {
            if (s is DBNull) return 0;
            return Convert.ToDouble(s);
        }

        /// <summary>
        /// DBNull gives 0; otherwise Convert.ToInt64 applies, which rounds fractional values, so
        /// 2.5 gives 2 and 3.5 gives 4.
        /// </summary>
        public static long CLngNull(object s)
        {
            if (s is DBNull) return 0;
            return Convert.ToInt64 (s);
        }

        /// <summary>
        /// Uses an unboxing cast rather than Convert, so only a boxed int works. A boxed long,
        /// short or decimal throws InvalidCastException.
        /// </summary>
        public static int CIntNull(object s)
        {
            if (s is DBNull)
                return 0;
            return (int)s;
        }

        /// <summary>
        /// DBNull gives 0; otherwise the value goes through Convert.ToDecimal.
        /// </summary>
        public static decimal DecimNull(object s)
        {
            if (s is DBNull)
                return 0;
            return Convert.ToDecimal(s);
        }

        /// <summary>
        /// Accepts a 12-digit string outright. Otherwise it needs length 10, or length 14 with '-'
        /// at index 10, plus three trailing digits and a weighted checksum over the first nine
        /// characters. A null argument throws inside CheckCCCD.
        /// </summary>
        public static bool CheckMST(string mST)
        {
            if (CheckCCCD(mST)) return true;
            bool isValid = false;
            if (mST.Length != 14 && mST.Length != 10)
                return false;
            if (mST.Length == 14)
            {
                // For length 14 this is index 10, so the shape is ten checked characters, '-',
                // then three digits.
                if (mST[mST.Length - 4].Equals('-') == false) // (_XXX)
                    return false;
            }
            int len = mST.Length;
            // Only the last three characters are checked as digits. The first nine feed GetInt,
            // which gives non-digits out-of-range values instead of rejecting them.
            if (Char.IsNumber(mST[len - 1]) == false
                || Char.IsNumber(mST[len - 2]) == false
                || Char.IsNumber(mST[len - 3]) == false)
                return false;

            // Example for "1234567893": 31+58+69+76+85+78+49+40+27 = 513, and 513 % 11 = 7. Then
            // 10 - 7 = 3 equals the tenth digit, so it is valid, while "1234567890" fails.
            int tmp = GetInt(mST[0]) * 31
                + GetInt(mST[1]) * 29
                + GetInt(mST[2]) * 23
                + GetInt(mST[3]) * 19
                + GetInt(mST[4]) * 17
                + GetInt(mST[5]) * 13
                + GetInt(mST[6]) * 7
                + GetInt(mST[7]) * 5
                + GetInt(mST[8]) * 3;

            if (Math.Abs(10 - tmp % 11) == GetInt(mST[9]))
                isValid = true;

            return isValid;
        }

        /// <summary>
        /// True only for exactly 12 characters that are all digits. A null argument throws on
        /// Length.
        /// </summary>
        public static bool CheckCCCD(string cccd)
        {
            return (cccd.Length == 12 && cccd.All(char.IsDigit));
        }

        /// <summary>
        /// Needs exactly seven digits with a nonzero first digit: "1000000" passes, "0123456"
        /// fails, and null or "" returns false.
        /// </summary>
        public static bool CheckQHNS(string qhns)
        {
            if (string.IsNullOrEmpty(qhns)) return false;
            return (System.Text.RegularExpressions.Regex.IsMatch(qhns, @"^[1-9][0-9]{6}$"));
        }

        /// <summary>
        /// Subtracts the char code of '0' (48), so '0'..'9' give 0..9, while 'A' gives 17 and '-'
        /// gives -3.
        /// </summary>
        public static int GetInt(char ss)
        {
            return Convert.ToInt32(ss) - 48;
        }

        
        public static bool CheckMail(string mail)
        {
            bool isValid = true;
            string[] MailArr = mail.Split(',');
            foreach(string e in MailArr)
            {
                isValid = isValid && CheckMailRegex(e);
            }
            return isValid;
        }

        public static bool CheckMailRegex(string mail)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(mail,
                @"^\w+([\.-]?\w+)*@\w+([\.-]?\w+)*(\.\w{2,3})+$");
        }

        /// <summary>
        /// Builds an N-prefixed SQL Unicode literal with quotes doubled, e.g. O'Neil becomes
        /// N'O''Neil'. Null or "" becomes the bare word null.
        /// </summary>
        public static string valOrNull(string obj)
        {
            if (obj == null || obj == "")
                return "null";
            return "N'" + obj.Replace("'", "''") + "'";
        }

        /// <summary>
        /// Finds the ZaltalioRefId of a SaleLog row whose txnid matches in absolute value, so 123
        /// and -123 both match. Returns "" when nothing is found, the value is DBNull, or the query
        /// fails.
        /// </summary>
        public static string getTransByTxnid(Recordset RS, decimal txnid, string payMethod = "")
        {
            try
            {
                string condition = "";
                if (string.IsNullOrEmpty(payMethod))
                {
                    condition = string.Format("Select ZaltalioRefId from SaleLog Where abs(txnid) = {0};", txnid);
                }
                else
                {
                    // payMethod is placed verbatim inside IN (...), so the caller must pass a
                    // ready SQL list. Rows with a NULL Module count as module 3 and need no
                    // PayMethod match.
                    condition = string.Format("Select ZaltalioRefId from SaleLog Where abs(txnid) = {0} and (COALESCE(Module,3) = 3 Or (Module = 2 and PayMethod in ({1})));",
                   txnid, payMethod);
                }
                RS.Open(condition);
                if (!RS.EOF)
                {
                    return RS.Fields["ZaltalioRefId"].Value is DBNull ? "" : RS.Fields["ZaltalioRefId"].Value.ToString();
                }
            }
            catch
            {
                //Do nothing
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return "";
        }

        /// <summary>
        /// Like the overload above, but payMethod is required and trType adds a second condition.
        /// It applies only inside the module-2 branch and has its quotes doubled.
        /// </summary>
        public static string getTransByTxnid(Recordset RS, decimal txnid, string payMethod, string trType)
        {
            try
            {
                string condition = "";
                condition = string.Format("Select ZaltalioRefId from SaleLog Where abs(txnid) = {0} and (COALESCE(Module,3) = 3 Or (Module = 2 and PayMethod in ({1}) And trType = '{2}'));",
                   txnid, payMethod, (trType ?? "").Replace("'", "''"));
                RS.Open(condition);
                if (!RS.EOF)
                {
                    return RS.Fields["ZaltalioRefId"].Value is DBNull ? "" : RS.Fields["ZaltalioRefId"].Value.ToString();
                }
            }
            catch
            {
                //Do nothing
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return "";
        }

        /// <summary>
        /// Bo lay i
        /// </summary>
        /// <param name="custId"></param>
        /// <param name="posId"></param>
        /// <param name="tranDate"></param>
        /// <param name="productid"></param>
        /// <param name="RS"></param>
        /// <returns></returns>
        public static decimal getPrice412ESC(long custId, long posId, long tranDate, long productid , ADODB.Recordset RS, ref string RefI)
        {
            // Computes a unit price as the latest list price minus any applicable discount, using
            // one RS for every query. It sets RefI to the matched price row's I, and returns 0
            // with RefI unchanged when nothing matches or any step fails.
            decimal price = 0;
            try
            {

                // Truncates the timestamp to the start of its day: 100000 becomes 86400. This day
                // value is then checked against the DateFrom/DateTo range.
                long D = ((int)tranDate / 86400) * 86400;
                string discountCond = "";
                string T = "411";
                string CT412 = "";
                string T412 = "";
                string DLevel = "0";
                // The role filter comes from a settings row keyed by T; when the value is "-1", no
                // Role condition is added.
                string role = getSQLVal(RS, "Select Top 1 CreditArea from BOS.TT where C = '"+T+"'");
                
                // role = -1, tưng ứng với lấy ko căn theo role
                string TkhoanSql = "Select PricingGrp,CPeriod,ArmotizationRule,ARMD.toDate,PayDate,cust2POS.Role, Cust2POS.I, creditI, Cust2POS.DLevel From v_Cust2POS Cust2POS Left Join v_ArmRuleDetails ARMD On ArmotizationRule=ARMD.FK Where [=CNOTAM] And Cust=" + custId + " And POS=" + posId + (role != "-1" ?  string.Format(" And Role={0}" , role) : "")
                                + " And DateFrom<=" + D + " And DateTo>=" + D + " ORDER BY Case When ARMD.toDate<=0 Then 50 Else ARMD.toDate End";
                // Tries terms with RiskCategory=2 first and uses the others only when none exist.
                // The ORDER BY puts non-positive toDate rows after dated rows up to 50.
                RS.Open(TkhoanSql.Replace("[=CNOTAM]", "RiskCategory=2")); // chinh sach thanh toan cho khach hang
                if (RS.EOF)
                {
                    RS.Close();
                    RS.Open(TkhoanSql.Replace("[=CNOTAM]", "RiskCategory<>2")); // chinh sach thanh toan cho khach hang
                }

                if (!RS.EOF)
                {
                    // Only the first row's credit reference, discount level and pricing group are
                    // kept.
                    CT412 = RS.Fields["creditI"].Value is DBNull ? "" : RS.Fields["creditI"].Value.ToString(); // hop dong thi uu tien hon
                    DLevel = RS.Fields["DLevel"].Value is DBNull ? "0" : RS.Fields["DLevel"].Value.ToString();
                    if (!(RS.Fields["PricingGrp"].Value is DBNull)) T412 = RS.Fields["PricingGrp"].Value.ToString();
                }
                RS.Close();
                // A missing or "-1" pricing group falls back to the customer's own PricingGrp
                // through a subquery.
                if (T412 != "" && T412 != "-1")
                {
                    discountCond = " And srcID=" + T412;
                }
                else
                {
                    discountCond = " And srcID=(Select PricingGrp from v_Customer Where I=" + custId + ")";
                }
                string ClP142 = "13110";
                string CdP142 = "101015";
                string CwP142 = "51111";

                // For each (waterClass, srcID, dstID, waterID) this selects the most recent final
                // PC1/PC3 price dated on or before tranDate that has not expired (i10 null or not
                // earlier than tranDate).
                string Sql412 = "Select TPrice.* From TPrice Inner Join (Select waterClass, srcID, dstID, waterID, Max(D) As MD From TPrice Where T In ('PC1','PC3') And Fin = 1 And D<=" + tranDate.ToString() + " And (i10 Is Null Or i10>=" + tranDate.ToString() + ") Group By waterClass, srcID, dstID, waterID) MaxDate On TPrice.D=MaxDate.MD And TPrice.waterClass=MaxDate.waterClass And TPrice.srcID=MaxDate.SrcID And TPrice.dstID=maxDate.dstId And TPrice.waterID=maxDate.waterID And Fin = 1 And TPrice.T In ('PC1','PC3')";
                string T412Sql = "";
                // DLevel "0" takes the latest final PC8 discount for this product at the POS's MAR
                // destination. Any other level takes the contract discount linked through creditI.
                if (DLevel == "0")
                {
                    T412Sql = "Select waterId As DisWater, i2 As Dis From TPrice Inner Join (Select waterId As water2,Max(D) as D2 From TPrice Where T='PC8' And Fin = 1 And D<=" + tranDate.ToString() + discountCond + " And (i10 Is Null Or i10>=" + tranDate.ToString() + ") And (dstID=(Select MAR From POS Where I=" + posId + ") And waterID=" + productid + ") Group By waterID)M2 On waterId=water2 And D=D2 Where T='PC8' And Fin = 1 And D<=" + tranDate.ToString() + discountCond + " And dstID=(Select MAR From POS Where I=" + posId + ") And (i10 Is Null Or i10>=" + tranDate.ToString() + ")";
                }
                else
                {
                    T412Sql = "Select P As DisWater, Discount As Dis From v_CustContractDiscount Where FK=" + CT412;
                }
                // kiem tra xem co o tram ko neu k can o tat ca
                string dstConditional = " (Select Grp from POS Where I= " + posId + ") ";
                // kiem tra xem co o tram ko neu k can o tat ca
                string Sql411 = "Select i7- Coalesce(Dis,0) price, TPL.I refI  From (" + Sql412 + ") TPL LEFT JOIN ("+T412Sql+")Dis On waterID=DisWater Inner Join v_Pa On waterID=v_Pa.I Inner Join MD.PGrp1 On v_Pa.Grp1=PGrp1.I Where srcClass='" + ClP142 + "' And dstClass='" + CdP142 + "' And waterClass='" + CwP142 + "'[=SRCMATCH]  And (dstID=-1 Or dstID=" + dstConditional + ") And waterID=" + productid;
                // The first attempt restricts the source to the pricing group chosen above. The
                // POS's Grp or the wildcard -1 is accepted as destination.
                RS.Open(Sql411.Replace("[=SRCMATCH]", discountCond));
                // When nothing matches for the specific source, the wildcard source -1 is tried.
                if (RS.EOF)
                {
                    RS.Close();
                    RS.Open(Sql411.Replace("[=SRCMATCH]", " And SrcID=-1"));
                }

                if (!RS.EOF)
                {
                    RefI = RS.Fields["refI"].Value is DBNull ? "" : RS.Fields["refI"].Value.ToString();
                    // price is i7 minus the discount, with a missing discount treated as 0: i7
                    // 20000 and Dis 500 give 19500.
                    price = Convert.ToDecimal(RS.Fields["price"].Value is DBNull ? (decimal)0 : Convert.ToDecimal(RS.Fields["price"].Value.ToString()));
                }
               
                RS.Close();
                return price;
            }
            catch
            {
                //Do nothing
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            // Reached only after an exception, so price is whatever was set before the failure,
            // normally 0.
            return price;
        }

        /// <summary>
        /// Checks already-formatted plates against four layouts, e.g. "29A-123.45", "29AB-1234",
        /// "29-123-AB-12" and "AB-12-34".
        /// </summary>
        public static bool CheckBSX(string r)
        {
            if (System.Text.RegularExpressions.Regex.IsMatch(r, @"^[0-9]{2}[A-Z]{1,2}-[0-9]{3}\.[0-9]{2}$") ||
                System.Text.RegularExpressions.Regex.IsMatch(r, @"^[0-9]{2}[A-Z]{1,2}-[0-9]{4}$")) // Xe may
            {
                return true;
            }
            else if (System.Text.RegularExpressions.Regex.IsMatch(r, @"^[0-9]{2}-[0-9]{3}-[A-Z]{2}-[0-9]{2}$"))
            {
                return true;
            }
            else if (System.Text.RegularExpressions.Regex.IsMatch(r, @"^[A-Z]{2}-[0-9]{2}-[0-9]{2}$"))
            {
                return true;
            }
            else if (string.IsNullOrEmpty(r))
            {
                // An empty string passes here. A null argument throws in Regex.IsMatch before
                // reaching this check.
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true and normalises bSX when it fits a known plate layout, either already
        /// formatted or rebuilt from its letters and digits. Returns false and leaves bSX unchanged
        /// otherwise. It may set bsxColor and append to log.
        /// </summary>
        public static bool FormatBSX(ref string bSX, string britetorId, ref Recordset RS, ref string log,ref string bsxColor, bool isTH_BHTQ = false, bool isCar = true)
        {
            // Compact form used for auto-formatting: "29a 123-45" becomes "29A12345".
            string sValue = System.Text.RegularExpressions.Regex.Replace(bSX, "[^A-Za-z0-9]", "").ToUpper();
            string[] patterns = new string[] {
                    @"^[0-9]{2}[A-Z]{1}-[0-9]{3}\.[0-9]{2}$",  // Xe may
                    @"^[0-9]{2}[A-Z]{2}-[0-9]{3}\.[0-9]{2}$",
                    @"^[0-9]{2}[A-Z]{1,2}-[0-9]{4}$",
                    @"^[0-9]{2}-[0-9]{3}-[A-Z]{2}-[0-9]{2}$",
                    @"^[A-Z]{2}-[0-9]{2}-[0-9]{2}$",
                    @"^[0-9]{2}-[A-Z]{1}[0-9A-Z]{1}-[0-9]{3}\.[0-9]{2}$",
                    @"^[0-9]{2}-[A-Z]{1}[0-9]{1}-[0-9]{4}$",
                     @"^[0-9]{2}-[0-9]{3}-[A-Z]{2}-[0-9]{3}$",
                    @"^[A-Z]{1}[0-9]{2}-[0-9]{3}\.[0-9]{2}$",};

            string[] patternAutoFormat = new string[] { 
                    @"^([0-9]{2})([A-Z]{1})([0-9]{3})([0-9]{2})$",  // Xe may
                    @"^([0-9]{2})([A-Z]{2})([0-9]{3})([0-9]{2})$",
                    @"^([0-9]{2})([A-Z]{1,2})([0-9]{4})$",
                    @"^([0-9]{2})([0-9]{3})([A-Z]{2})([0-9]{2})$",
                    @"^([A-Z]{2})([0-9]{2})([0-9]{2})$",
                    @"^([0-9]{2})([A-Z]{1}[0-9A-Z]{1})([0-9]{3})([0-9]{2})$",
                    @"^([0-9]{2})([A-Z]{1}[0-9]{1})([0-9]{4})$",
                    @"^([0-9]{2})([0-9]{3})([A-Z]{2})([0-9]{3})$",
                    @"^([A-Z]{1}[0-9]{2})([0-9]{3})([0-9]{2})$",};
            string typeBSXWhite = "3";
            // Already-formatted input only has its case raised. Index 4 is the two-letter layout,
            // which defaults the colour to "3" when the caller gave none.
            for (int i = 0; i < patterns.Length; i++)
            {
                if (System.Text.RegularExpressions.Regex.IsMatch(bSX.ToUpper(), patterns[i]))
                {
                    bSX = bSX.ToUpper();
                    if (i == 4 && string.IsNullOrEmpty(bsxColor))
                    {
                        bsxColor = typeBSXWhite;
                    }
                    return true;
                }
            }
            // The first matching compact pattern wins, so the order of patternAutoFormat decides
            // ambiguous inputs.
            for (int i = 0; i < patternAutoFormat.Length; i++)
            {
                if (System.Text.RegularExpressions.Regex.IsMatch(sValue, patternAutoFormat[i]))
                {
                    var match = System.Text.RegularExpressions.Regex.Match(sValue, patternAutoFormat[i]);
                    switch (i)
                    {
                        case 0:
                        case 6:
                            // Eight characters like "29A12345" fit both layout 0 and layout 6.
                            // "29A-123.45" is chosen when there is no britetorId, for a car under
                            // isTH_BHTQ, or when the remote lookup returns 2. Otherwise
                            // "29-A1-2345" is chosen. The lookup is reached only when isTH_BHTQ is
                            // false and a britetorId is present.
                            if (string.IsNullOrEmpty(britetorId) ||
                                (isTH_BHTQ & isCar) ||
                                (!isTH_BHTQ
                                && !string.IsNullOrEmpty(britetorId)
                                && GetVehicleTypeFromBRITETOR(bSX, britetorId, ref RS, ref log) == 2))
                            {
                                match = System.Text.RegularExpressions.Regex.Match(sValue, patternAutoFormat[0]);
                                bSX = match.Groups[1].Value + match.Groups[2].Value + "-" + match.Groups[3].Value + "." + match.Groups[4].Value;
                            }
                            else
                            {
                                match = System.Text.RegularExpressions.Regex.Match(sValue, patternAutoFormat[6]);
                                bSX = match.Groups[1].Value + "-" + match.Groups[2].Value + "-" + match.Groups[3].Value;
                            }
                            break;
                        case 1:
                            // "29AB12345" becomes "29AB-123.45".
                            bSX = match.Groups[1].Value + match.Groups[2].Value + "-" + match.Groups[3].Value + "." + match.Groups[4].Value;
                            break;
                        case 2:
                            // "29A1234" becomes "29A-1234".
                            bSX = match.Groups[1].Value + match.Groups[2].Value + "-" + match.Groups[3].Value;
                            break;
                        case 3:
                        case 7:
                            // "29123AB12" becomes "29-123-AB-12". Layout 7 is the same but with
                            // three trailing digits.
                            bSX = match.Groups[1].Value + "-" + match.Groups[2].Value + "-" + match.Groups[3].Value + "-" + match.Groups[4].Value;
                            break;
                        case 4:
                            // "AB1234" becomes "AB-12-34", with the same default colour as the
                            // already-formatted case.
                            bSX = match.Groups[1].Value + "-" + match.Groups[2].Value + "-" + match.Groups[3].Value;
                            if (string.IsNullOrEmpty(bsxColor))
                            {
                                bsxColor = typeBSXWhite;
                            }
                            break;
                        case 5:
                            // "29A112345" becomes "29-A1-123.45", since the digit after the letter
                            // rules out layout 1.
                            bSX = match.Groups[1].Value + "-" + match.Groups[2].Value + "-" + match.Groups[3].Value + "." + match.Groups[4].Value;
                            break;
                        case 8:
                            // "A1212345" becomes "A12-123.45".
                            bSX = match.Groups[1].Value + "-" + match.Groups[2].Value + "." + match.Groups[3].Value;
                            break;
                        default:
                            break;
                    }
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Hàm lấy thông tin loại phương tiện theo biển số và số PLXID duyệt phiếu 
        /// Sử dụng trong trường hợp biển số xe không xác định được qua regex
        /// Đánh giá logEvent để xem có bị lỗi hay phát sinh dịch vụ ở chỗ nào ko
        /// có step "Request Bien so"
        /// </summary>
        /// <param name="bSX"></param>
        /// <param name="britetorId"></param>
        /// <param name="RS"></param>
        /// <param name="log"></param>
        /// <returns></returns>
        public static int GetVehicleTypeFromBRITETOR(string bSX, string britetorId, ref Recordset RS, ref string log)
        {
            // Every path that does not get statusCode "00" returns 2, including a missing token,
            // an HTTP error or an unparsable reply. log accumulates request and response text for
            // each step.
            string err = "";
            bSX = System.Text.RegularExpressions.Regex.Replace(bSX, "[^A-Za-z0-9]", "").ToUpper();
            try
            {
                string url = "";
                string webrespond = "";
                string token = "";
                string tokenBRITETOR = "";
                int timeout = 0;
                try
                {
                    // The stored timeout is never allowed below 3000, and a missing or non-numeric
                    // setting also yields 3000.
                    timeout = Math.Max(
                        Convert.ToInt32(getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='KTM_BRITETOR_TIMEOUT'")),
                        3000);
                }
                catch
                {
                    timeout = 3000;
                }
                url = getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='KTM_PLXID_URL_GET_TOKEN'");
                tokenBRITETOR = getSQLValDefault(RS, "select tempFile from MD.rpttemps where C = 'KTM_PLXID_TOKEN'");
                // Authentication is attempted only when both the URL and the stored credential
                // exist. A credential that fails BUtils.AyDeCompress is sent as an empty body.
                if (!string.IsNullOrEmpty(url) && !string.IsNullOrEmpty(tokenBRITETOR))
                {
                    try
                    {
                        tokenBRITETOR = BUtils.AyDeCompress(ref tokenBRITETOR);
                    }
                    catch
                    {
                        tokenBRITETOR = "";
                    }
                    log += string.Format("Auth GetVehicleTypeFromBRITETOR ({0})", url);
                    webrespond = WebUtils.webRequest(url, (tokenBRITETOR), "", "POST", "application/json", timeout, ref err);
                    log += string.Format("\r\nRes Auth GetVehicleTypeFromBRITETOR: {0} ", (err));
                    if (err == "")
                    {
                        try
                        {
                            // Expects data.accessToken in the reply; any other shape leaves token
                            // empty, which skips the vehicle request.
                            token = JObject.Parse(webrespond)["data"].SelectToken("accessToken").ToString();
                        }
                        catch { /*do nothing*/ }
                    }
                }
                if (!string.IsNullOrEmpty(token))
                {
                    string whole = "";
                    url = getSQLValDefault(RS, "select sysvalue from MD.sysparams where C='KTM_BRITETOR_URL_GET_VEHICLETYPE'");
                    string PLXSCKey = getSQLValDefault(RS, "select tempFile from MD.rpttemps where C = 'KTM_BRITETOR_SCKEY_GEN'");
                    try
                    {
                        PLXSCKey = BUtils.AyDeCompress(ref PLXSCKey);
                    }
                    catch
                    {
                        PLXSCKey = "";
                    }
                    // The checksum input joins five fields with '|', in this order. The key takes
                    // part in the hash but is not sent in the JSON body.
                    string encryptData = string.Format("{0}|{1}|{2}|{3}|{4}", localsetting.SQLgetDate(), 
                        System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                        britetorId,
                        bSX,
                        PLXSCKey);
                    whole = JObject.FromObject(new {
                        requestId = localsetting.SQLgetDate(), requestDate = System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), britetorId = britetorId, licensePlate = bSX, checkSum = (EncryptRSASHA(encryptData, ref RS)) }).ToString();
                    log += string.Format("\r\nGetVehicleTypeFromBRITETOR ({0}): {1}", url, whole);

                    // Sends the bearer token obtained above together with the same timeout.
                    webrespond = WebUtils.webRequest(url, (whole), token, "POST", "application/json", timeout, ref err);
                    log += string.Format("\r\nRes GetVehicleTypeFromBRITETOR: {0}", (webrespond));
                    if (err == "")
                    {
                        try
                        {
                            JObject temp = JObject.Parse(webrespond);
                            if (temp["statusCode"].ToString() == "00")
                            {
                                // vehicleType must be an integer string; a parse failure goes to
                                // the catch and returns 2.
                                return Convert.ToInt32((temp["vehicleType"]).ToString());
                            }
                        }
                        catch
                        {
                            return 2;
                        }
                    }
                    log += string.Format("\r\nErr msg: " + (err), "");
                    return 2; //not found
                }
            }
            catch(Exception e)
            {
                log += string.Format("\r\nErr msg: " + (e.Message), "");
                return 2; //Not Found
            }
            return 2;
        }

        /// <summary>
        /// Hashes rawData with SHA-256 into 64 lowercase hex characters and passes that text to
        /// WebUtils.RSA.Encode with a PEM public key. Any failure returns the string "ERR".
        /// </summary>
        public static string EncryptRSASHA(string rawData, ref Recordset RS, string RSA_PUBLIC_KEY = "")
        {
            try
            {
                string hash = "";
                using (var sha256 = System.Security.Cryptography.SHA256.Create())
                {
                    // The hash is computed over the UTF-8 bytes of rawData.
                    var hashBytes = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(rawData));
                    var builder = new System.Text.StringBuilder();
                    for (var i = 0; i < hashBytes.Length; i++)
                    {
                        builder.Append(hashBytes[i].ToString("x2"));
                    }
                    hash = builder.ToString();
                }

                
                // With no key argument, the key is read from a stored JSON blob at field
                // RSA_BRITETOR_PUBLIC_KEY_PEM. A failed load leaves the key empty, and the RSA
                // step then decides the outcome.
                if (string.IsNullOrEmpty(RSA_PUBLIC_KEY))
                {
                    string RSAKTM = getSQLValDefault(RS, "select tempFile from MD.rpttemps where C = 'KTM_PARAMS'");
                    try
                    {
                        RSAKTM = BUtils.AyDeCompress(ref RSAKTM);
                        if (!string.IsNullOrEmpty(RSAKTM))
                        {
                            RSA_PUBLIC_KEY = JObject.Parse(RSAKTM)["RSA_BRITETOR_PUBLIC_KEY_PEM"].ToString();
                        }
                    }
                    catch
                    {
                        RSAKTM = "";
                    }
                }
                var RSAKEY = new global::WebUtils.RSA(
                            RSA_PUBLIC_KEY,
                            global::WebUtils.RSA_PEM.PEM_TYPE.PUBLIC);

                return RSAKEY.Encode(hash);
            }
            catch
            {
                //Nothing
            }
            return "ERR";
        }

        /// <summary>
        /// Returns a VehicleInfo only for the two cases below and null otherwise. A null vehicleNo
        /// throws unless britetorIdType is "1".
        /// </summary>
        public static VehicleInfo BuildVehicleInfo(string britetorIdType, string vehicleNo)
        {
            VehicleInfo vehicleInfo = null;
            // Type "1" with no plate gets fixed values (3, 2, 2) without looking at the plate.
            if (britetorIdType == "1" && string.IsNullOrEmpty(vehicleNo))
            {
                vehicleInfo = new VehicleInfo(3,2,2);
                return vehicleInfo;
            }
            // Only placeholder plates with this prefix are mapped; any other plate returns null
            // even for types "1" and "2".
            if (vehicleNo.ToUpper().StartsWith("00XX0000"))
            {
                if (britetorIdType == "1" || britetorIdType == "2")
                {
                    int britetorType = 2;
                    // The suffixes 1 to 6 map to types 3 to 8, and anything else, including
                    // "00XX0000" itself, maps to 2.
                    switch (vehicleNo.ToUpper())
                    {
                        case "00XX00001": britetorType = 3; break;//"TOTO";
                        case "00XX00002": britetorType = 4; break; //"XCT2";
                        case "00XX00003": britetorType = 5; break; //"CTAU2";
                        case "00XX00004": britetorType = 6; break;//"XELANGT4";
                        case "00XX00005": britetorType = 7; break;//"TQ5";
                        case "00XX00006": britetorType = 8; break;//"TQ30";
                        default : britetorType = 2; break;//"XM";
                    }
                    int actionType = 1;
                    // The type decides the first constructor value: "1" gives 3 and "2" gives 1.
                    if (britetorIdType == "1")
                    {
                        actionType = 3; //Thu cong + Mac dinh loai xe la xe may, loai dich vu la phat
                    }
                    else //britetorIdType == 2 thi TQU
                    {
                        actionType = 1;
                    }

                    return vehicleInfo = new VehicleInfo(actionType, 2, britetorType);
                }
            }
            return vehicleInfo;
        }
    }
}
