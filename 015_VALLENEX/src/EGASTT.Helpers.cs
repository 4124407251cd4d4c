/*
 * Helpers for the partial class EGASTT. Two methods take the transactions whose Sequence falls in
 * an inclusive window and copy their distinct branch codes into caller-owned warning or critical
 * lists, which are passed by ref and replaced. Two methods strip a trailing letter from a bsx
 * string and turn it into a color code. The rest map a tax code or bank code to simple values, or
 * read one value through a Recordset query.
 */
namespace VALLENEX
{
    using ADODB;
    using JALBEZA;
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography;
    using System.Windows.Forms;
    using VALLENEX.Model;
    using VALLENEX.Utilities;

    public partial class EGASTT
    {
        /// <summary>
        /// Counts distinct BranchCode values in the window, filtered by TaxCode when tax is given.
        /// With MIN_TRANS 2 and MAX_TRANS 5, three branches go to WarningTransList and five go to
        /// CritialTransList; a branch lands in at most one list per call.
        /// </summary>
        private void collectTran(List<ETran> listTrans, long fromDate, long toDate, int MIN_TRANS, int MAX_TRANS, ref List<string> WarningTransList, ref List<string> CritialTransList, string tax = "")
        {
            List<string> list;
            
            if (string.IsNullOrEmpty(tax))
            {
                list = (from t in listTrans where (t.Sequence >= fromDate) && (t.Sequence <= toDate) select t.BranchCode).Distinct<string>().ToList<string>();
            }
            else
            {
                list = (from t in listTrans where ((t.Sequence >= fromDate) && (t.Sequence <= toDate)) && (t.TaxCode == tax) select t.BranchCode).Distinct<string>().ToList<string>();
            }

            // MAX_TRANS is tested first so the critical list wins when both limits are reached.
            // Union also removes duplicates already in the list.
            if (list.Count >= MAX_TRANS)
            {
                CritialTransList = CritialTransList.Union<string>(list).ToList<string>();
            }
            else if (list.Count >= MIN_TRANS)
            {
                WarningTransList = WarningTransList.Union<string>(list).ToList<string>();
            }            
        }

        private void collectTranByGroup(List<ETran> listTrans, long fromDate, long toDate, int FuelValidType, string ProductGroup, ref List<string> CritialGroupList)
        {
            var listItem = (from t in listTrans where (t.Sequence >= fromDate) && (t.Sequence <= toDate) select t.BranchCode).Distinct<string>().ToList<string>();
            // The window's CustomerCode values plus ProductGroup are filtered by FuelValidType: 1
            // drops "0201", 2 keeps only "0201", and any other value keeps all. For example, type
            // 0 with codes {A} and ProductGroup B leaves two groups, so every branch in the window
            // is flagged.
            var list = (from g in (from t in listTrans where (t.Sequence >= fromDate) && (t.Sequence <= toDate) select t.CustomerCode).Union<string>(new List<string>() { ProductGroup }) where (FuelValidType == 1 ? g != "0201" : FuelValidType == 2 ? g == "0201" : true) select g).Distinct<string>().ToList<string>();
            if (list.Count > 1)
            {
                CritialGroupList = CritialGroupList.Union<string>(listItem).ToList<string>();
            }                 
        }

        /// <summary>
        /// A trailing non-digit is cut from bsx, which the caller sees through ref, and mapped
        /// directly with no query. A trailing digit leaves bsx unchanged and triggers the lookup.
        /// Any exception, such as an empty bsx or a non-numeric posId, yields "1".
        /// </summary>
        private string getBSXColor(ref Recordset RS, string posId, ref string bsx)
        {
            try
            {
                char last = bsx.Last<char>();
                string color = "";
                if (!char.IsDigit(last))
                {
                    bsx = bsx.Substring(0, bsx.Length - 1);
                    switch (last)
                    {
                        case 'D':
                            color = "3";
                            break;

                        case 'V':
                            color = "4";
                            break;

                        case 'X':
                            color = "2";
                            break;

                        default:
                            color = "1";
                            break;
                    }
                    return color;
                }
                // posId is parsed to long and quotes in bsx are doubled before both are placed in
                // the SQL text.
                color = Utils.getSQLValDefault(RS, string.Format("Select Top 1 COALESCE(I13, '1') from T2011 where DstId = {0} And E = '7201' And I10 = 1 And I11 = '{1}' Order by D desc", long.Parse(posId), bsx.Replace("'", "''")), null);
                return (string.IsNullOrEmpty(color) ? "1" : color);
            }
            catch
            {
                return "1";
            }
        }

        /// <summary>
        /// Like getBSXColor, but returns the numeric value of a LicenseColor member. U, W and
        /// unknown letters are still cut but give "". A trailing digit, or an empty bsx, also gives
        /// "".
        /// </summary>
        private string getColorFromBSX(ref string bsx)
        {
            try
            {
                char last = bsx.Last<char>();
                string color = "";
                if (!char.IsDigit(last))
                {
                    bsx = bsx.Substring(0, bsx.Length - 1);
                    switch (last)
                    {
                        case 'D':
                            color = LicenseColor.Do.ToString("d");
                            break;

                        case 'T':
                            color = LicenseColor.Trang.ToString("d");
                            break;

                        case 'U':
                        case 'W':
                            break;

                        case 'V':
                            color = LicenseColor.Vang.ToString("d");
                            break;

                        case 'X':
                            color = LicenseColor.Xanh.ToString("d");
                            break;

                        default:
                            break;
                    }
                }
                return color;
            }
            catch
            {
                return "";
            }
        }

        private bool isTaxReal(string taxCode)
        {
            // Only a leading "F" marks the code as not real.
            if (taxCode.StartsWith("F"))
            {
                return false;
            }
            return true;
        }

        private string getDefaultSrcC(string bankCode)
        {
            // The ?. and ToUpper make the match case-insensitive and send null to the default.
            // Every result ends with a comma.
            switch (bankCode?.ToUpper())
            {
                case "BIDV":
                    return "112723,";
                case "VTB":
                    return "112722,";
                default:
                    return "112717,";
            }
        }

        private string getTaiKhoanHachToan(Recordset RS, string destAcc)
        {
            // BankAcct is joined to AY through Val3, and AY.C is returned for the account whose C
            // equals destAcc. A null destAcc becomes an empty literal.
            string sql = $@"
                select AY.C
                from CHXD.BankAcct
                inner join BOS.AY on AY.I = BankAcct.Val3
                where BankAcct.C = '{destAcc?.Replace("'", "''")}'
            ";
            return Utils.getSQLVal(RS, sql, null);
        }
    }
}
