/*
 * Creates a sale transaction and then its invoice for a point of sale and shift, and offers two
 * lookups on an ADODB recordset: whether a shift is open at a given time, and which company a POS
 * belongs to. createAllNORVOVAN calls EGASTT.createZaltalioTransaction first, then calls
 * CreateInvoice on a ServiceEINVVNPT built from the unit that step resolved. Both steps return
 * pipe-delimited strings whose first field is a status code. The lookups open the caller's
 * recordset and close it in finally, so the same recordset can be reused.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Linq;
using ADODB;
using System.Security.Cryptography;
using Newtonsoft.Json;
using VALLENEX.Model;


namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {

        public static string createAllNORVOVAN(string trType, string trTab, List<PrZaltalio> listPrZaltalio, string plxid, string taxOrQHNSCode, string cust, string address, string email, string posID, string wShiftID, Connection conn, ref StringBuilder sbLog, decimal txnId, long tranDate, string tranType, string M = "2", long custId = 0, string plxidType = "2", string phoneAndCCCD = "", VehicleInfo vehicleInfo = null,bool isXDS = true)
        {
            EGASTT cZaltalioTT = new EGASTT(posID, wShiftID, conn, tranDate, txnId);
            string resultCreateZaltalioTransaction = cZaltalioTT.createZaltalioTransaction(trType, 1, trTab, listPrZaltalio, plxid, taxOrQHNSCode, cust, address, email, sbLog, tranType, M, custId, plxidType, phoneAndCCCD, vehicleInfo, isXDS);
            string[] rs = resultCreateZaltalioTransaction.Split('|');
            string status = rs[0];
            string ttSoCT = ""; string soTuCT = ""; string phanHoi = "";
            // "OKC" means fields 1 to 3 hold ttSoCT, soTuCT and phanHoi; any other status returns
            // the sale result unchanged and no invoice is attempted.
            if (status == "OKC")
            {
                ttSoCT = rs[1]; soTuCT = rs[2]; phanHoi = rs[3];
            }
            else
            {
                return resultCreateZaltalioTransaction;
            }

            // Built from the unit resolved by the sale step, so it must come after
            // createZaltalioTransaction.
            ServiceEINVVNPT cInvMisa = new ServiceEINVVNPT(cZaltalioTT.Unit, posID, wShiftID, conn, sbLog, ttSoCT, trTab);
            string resultCreateInvoice = cInvMisa.CreateInvoice(trType, ttSoCT, trTab, sbLog);
            string[] result = resultCreateInvoice.Split('|');
            string stt = result[0];
            string invNo = "", invDate = "", MaTCGP = "", ngayPH = "", ltPH = "", ttThaiPH = "", invExtra = "";
            if (stt == "OKH")
            {
                // Fields 4 and 5 of an "OKH" result are not copied, and at least ten fields must
                // be present.
                invNo = result[1]; invDate = result[2]; MaTCGP = result[3]; ngayPH = result[6]; ltPH = result[7]; ttThaiPH = result[8]; invExtra = result[9];
                return "OK|" + ttSoCT + "|" + soTuCT + "|" + invNo + "|" + invDate + "|" + MaTCGP + "|" + ngayPH + "|" + ltPH + "|" + ttThaiPH + "|" + invExtra + "|" + phanHoi;
            }
            else
            {
                // The substring starts at the first pipe, so "ERR|a|b" becomes
                // "ERR|ttSoCT|soTuCT|a|b|phanHoi".
                return stt + "|" + ttSoCT + "|" + soTuCT + resultCreateInvoice.Substring(resultCreateInvoice.IndexOf('|')) + "|" + phanHoi;
            }

        }



        public static bool WShiftIsOpening(string wShiftID, Recordset RS, long D, ref string msg)
        {
            int wstatus = -1;
            try
            {
                // A null CloseDate is replaced by D, so a shift that is not yet closed matches any
                // D from WDate on; a non-numeric wShiftID throws in long.Parse and ends in the
                // catch.
                string sql = string.Format(@"Select WStatus From WShift Where I={0} And WDate <= {1} And {1} <= COALESCE(CloseDate,{1})", long.Parse(wShiftID), D);
                RS.Open(sql);
                if (!RS.EOF)
                {
                    // A null WStatus becomes -1 and counts as closed; only 0 counts as open.
                    wstatus = (RS.Fields["WStatus"].Value is DBNull) ? -1 : int.Parse(RS.Fields["WStatus"].Value.ToString());
                    if (wstatus != 0)
                    {
                        msg = "Ca tại ZALTALIO đang đóng!";
                    }
                }
                else
                {
                    msg = "Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.";
                }
            }
            catch
            {
                msg = "Kiểm tra ca gặp lỗi!";
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            // The result is true only for status 0, and msg is left untouched in that case.
            return wstatus == 0;
        }

        public static string getCompanyIdByPosId(string PosId, Recordset RS)
        {
            try
            {
                // The company is matched on the first three characters of the POS code.
                string sql = @"SELECT TOP 1 CC.I, CC.C, CC.N from MD.Company CC inner join CHXD.POS Pos on CC.C = Left(Pos.C,3) And POS.I = " + long.Parse(PosId);
                RS.Open(sql);
                if (!RS.EOF)
                {
                    return RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                }
                // This exception is swallowed by the empty catch below, so a missing match, like
                // any query error, returns "".
                throw new Exception("Khong map duoc Company tu CHXD (PosId = " + PosId + ")");
            }
            catch { }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return "";
        }
    }

}
