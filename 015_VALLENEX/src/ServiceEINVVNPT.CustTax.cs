/*
 * Looks up the newest customer details stored against a tax code in a given table, and passes
 * customer tax data on to the string-based invoice creation overload. getMST returns name, address
 * and email joined with "|", or an empty string when no row matches or anything fails, and closes
 * the recordset if it was opened.
 */
using JALBEZA;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Text;
using VALLENEX.Model;
namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        public static string getMST(string mst, string TrTab, ADODB.Connection conn)
        {
            ADODB.Recordset rc = new ADODB.Recordset();
            rc.ActiveConnection = conn;
            string khach = "";
            string diaChi = "";
            string nguoiMua = "";
            string Email = "";
            // Single quotes in mst are doubled, so O'B is queried as O''B; a null mst is treated
            // as an empty code. TOP 1 with Order By D Desc picks the newest matching row.
            string sql = "SELECT TOP 1 I14 mst, I13 khach, I15 diaChi, I16 ngMua, I17 mail FROM " + TrTab + " Where I14='" + (mst ?? "").Replace("'", "''") + "' Order By D Desc";
            try
            {
                rc.Open(sql);
                if (rc.EOF == true)
                {
                    // An empty result goes straight to the catch, so callers get "" both for a
                    // missing row and for an error.
                    throw new Exception();
                }
                else
                {
                    // Both a database null and the text "null" in any letter case become "".
                    khach = (rc.Fields["KHACH"].Value is DBNull || rc.Fields["KHACH"].Value.ToString().ToLower() == "null") ? "" : rc.Fields["KHACH"].Value.ToString();
                    diaChi = (rc.Fields["DIACHI"].Value is DBNull || rc.Fields["DIACHI"].Value.ToString().ToLower() == "null") ? "" : rc.Fields["DIACHI"].Value.ToString();
                    nguoiMua = (rc.Fields["NGMUA"].Value is DBNull || rc.Fields["NGMUA"].Value.ToString().ToLower() == "null") ? "" : rc.Fields["NGMUA"].Value.ToString();
                    Email = (rc.Fields["MAIL"].Value is DBNull || rc.Fields["MAIL"].Value.ToString().ToLower() == "null") ? "" : rc.Fields["MAIL"].Value.ToString();
                    return khach + "|" + diaChi + "|" + Email;
                }
            }
            catch
            {
                return "";
            }
            finally
            {
                // Closing only an open recordset avoids a second error when Open itself failed.
                if (rc.State != 0)
                {
                    rc.Close();
                }
            }
        }

        public static string createAllNORVOVAN(string trType, string trTab, List<PrZaltalio> listPrZaltalio, CustTax custTax, string posID, string wShiftID, ADODB.Connection conn, ref StringBuilder sbLog,
            decimal txnId, long tranDate, string tranType, String M = "2", long custId = 0, String plxidType = "2", String phoneAndCCCD = "", VehicleInfo vehicleInfo = null, bool isXDS = true)
        {
            string britetorId = custTax?.BritetorId ?? "";
            // C# treats null operands as empty in string concatenation, so a null custTax gives
            // "|".
            string taxCode = custTax?.TaxCode + "|" + custTax?.QHNSCode;
            string name = custTax?.Name ?? "";
            string address = custTax?.Address ?? "";
            string email = custTax?.Email ?? "";
            return createAllNORVOVAN(trType, trTab, listPrZaltalio, britetorId, taxCode, name, address, email, posID, wShiftID, conn, ref sbLog,
                txnId, tranDate, tranType, M, custId, plxidType, phoneAndCCCD, vehicleInfo, isXDS);
        }
    }
}
