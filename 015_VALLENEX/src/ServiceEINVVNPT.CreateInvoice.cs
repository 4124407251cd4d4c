/*
 * Builds the data query for one e-invoice batch and hands it to the configured provider, turning
 * any failure into a logged error response. A template is looked up in MD.RptTemps for the
 * transaction type through the shared recordset, with SqlEInv as the fallback. Its placeholders
 * are then filled from TrTab, batch and POS, and the recordset is closed. Only when EINVService is
 * "NORVOVAN" is the query passed to createInvoiceNORVOVAN. On any exception, the source voucher is
 * updated through getSqlUpdate, an EINVLog row is inserted, and an ERR string carrying both
 * outcome flags is returned.
 */
using ADODB;
using BosBase;
using JALBEZA;
using System;
using System.Globalization;
using System.Text;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        /// <summary>
        /// Returns the provider's response, or "" when EINVService matches no branch, or
        /// "ERR|29|message|invKey|el|el2" on failure. batch must parse as an integer and TrTab must
        /// have at least one character.
        /// </summary>
        public string CreateInvoice(string TrType, string batch, string TrTab, StringBuilder sbLog)
        {
            string response = "";
            try
            {
                // A stored exception aborts before any query runs, sending control straight to the
                // error path.
                if (exception != null)
                {
                    throw exception;
                }

                string rpt = "";
                try
                {
                    // Doubling single quotes lets TrType sit inside the literal; for example,
                    // TrType "01" matches a template whose C column contains "EINVSQL01".
                    String SQL = $@"Select tempFile From MD.RptTemps Where GRP = N'EINV' And CHARINDEX('EINVSQL{TrType?.Replace("'", "''")}',C) > 0";
                    recordset.Open(SQL);
                    if (!recordset.EOF)
                    {
                        rpt = Convert.ToString(recordset.Fields["tempFile"].Value is System.DBNull ? "" : recordset.Fields["tempFile"].Value.ToString());
                        rpt = BUtils.AyDeCompress(ref rpt);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lay xong cau lenh SQL truy van du lieu\r\n");
                    }
                    else
                    {
                        rpt = SqlEInv;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chua cau hinh cau lenh SQL truy van du lieu o MD.RptTemps, lấy câu lệnh mặc định!\r\n");
                    }

                    long batchNo;
                    // A batch that does not parse throws here, and the inner catch replaces it
                    // with a generic exception.
                    if (!long.TryParse(batch, NumberStyles.Integer, CultureInfo.InvariantCulture, out batchNo))
                    {
                        throw new ArgumentException("Batch khong hop le", "batch");
                    }

                    // Drops the first character of TrTab, so "A123" fills the placeholder with
                    // "123".
                    rpt = rpt.Replace("[=DBYEAR]", TrTab.Substring(1));
                    rpt = rpt.Replace("[=B]", batch);
                    rpt = rpt.Replace("[=POS]", POS);
                }
                catch (Exception e)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi lay cau lenh SQL truy van du lieu!\r\n" + e.ToString() + "\r\n");
                    // The detailed exception goes only to sbLog, so the outer catch and the
                    // response see just this message.
                    throw new Exception("Loi lay cau lenh SQL o rptSQL");
                }
                finally
                {
                    // Closes the shared recordset before the provider call or the error path
                    // reuses it.
                    if (recordset.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        recordset.Close();
                    }
                }

                if (EINVService == "NORVOVAN")
                {
                    response = createInvoiceNORVOVAN(rpt, TrTab, batch, sbLog);
                }
            }
            catch (Exception ex)
            {
                // el and el2 become 0 when the voucher update or the EINVLog insert fails; both
                // are reported in the response.
                int el = 1;
                int el2 = 1;
                string invKey = getInvKey(TrTab, batch, recordset);
                string SQLUpdate = getSqlUpdate(TrTab, batch, recordset);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi trong khi lay thong so cau hinh E-Invoice ");
                try
                {
                    bool NExit = true;
                    string Err = "";
                    string M_Where = "";
                    string P_Action = "U";
                    // If batch is not numeric this throws into the catch below, leaving el at 0.
                    long Line = Int64.Parse(batch);
                    databasesys.SQLExec(ref recordset, ref SQLUpdate, ref NExit, ref Err, ref M_Where, ref TrTab, ref Line, ref P_Action);
                    sbLog.Append("(Da update loi tao vao chung tu goc, ");
                }
                catch
                {
                    sbLog.Append("(Chua update loi tao vao chung tu goc, ");
                    el = 0;
                }

                try
                {
                    // Keeps at most 150 characters and doubles quotes so the message fits inside
                    // the N'' literal.
                    string logMessage = ex.Message.Substring(0, Math.Min(150, ex.Message.Length)).Replace("'", "''");
                    SQLUpdate = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + Int64.Parse(batch, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) + ",29," + localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + logMessage + "' ,2," + COMPANYC + "," + POS + ",'I'," + SysU + "," + localsetting.SQLgetDate().ToString() + ")";
                    bool NExit = true;
                    string Err = "";
                    string M_Where = "";
                    string P_Action = "I";
                    string P_Table = "EINVLog";
                    Int64 P_Line = -1;
                    databasesys.SQLExec(ref recordset, ref SQLUpdate, ref NExit, ref Err, ref M_Where, ref P_Table, ref P_Line, ref P_Action);
                    sbLog.Append("(Da ghi log vao EIvnLog)\r\n" + ex?.ToString() + "\r\n");
                }
                catch
                {
                    el2 = 0;
                    sbLog.Append("(Chua ghi log vào EIvnLog)\r\n" + ex?.ToString() + "\r\n");
                }
                // The response carries the full, untruncated message, unlike the logged copy.
                response = $"ERR|29|{ex.Message}|{invKey}|{el}|{el2}";
            }
            return response;
        }
    }
}
