/*
 * Reads the first matching row for a numeric batch from a caller-named table through a
 * caller-supplied ADODB recordset. One method turns it into an encoded invoice key, the other into
 * an UPDATE statement flagging rows as e-invoice errors. Both return an empty string when no row
 * matches or any step throws, and close the recordset afterwards.
 */
using System;
using JALBEZA;
using ADODB;
using System.Web;
using Newtonsoft.Json.Linq;
using VALLENEX.Utilities;
using Newtonsoft.Json;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        private string getInvKey(string TrTab, string batch, Recordset RS)
        {
            string strInvKey = "";
            try
            {
                // The batch goes through long.Parse before being concatenated, so a non-numeric
                // batch throws, is swallowed, and yields "".
                string sql = "Select I INVKEY, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch);                
                RS.Open(sql);
                if (!RS.EOF)
                {                    
                    long invDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    // A null key gives ""; otherwise the numeric key is passed to EINVEncode.
                    strInvKey = RS.Fields["INVKEY"].Value is DBNull ? "" : VALLENEX.Utilities.WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString()));
                }
                else
                {
                    // An empty result set ends here so the empty catch leaves the return value as
                    // "".
                    throw new Exception();
                }
            }
            catch { }
            finally
            {
                // Closing only when open lets the same recordset be reused by the next call.
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
            }
            return strInvKey;
        }
        private string getSqlUpdate(string TrTab, string batch, Recordset RS)
        {
            string strsql = "";
            string inv_id = "";
            string inv_ikey = "";
            try
            {
                string sql = "Select I, N, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch);
                RS.Open(sql);
                if (!RS.EOF)
                {
                    inv_ikey = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    long invDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    inv_id = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                    // Quotes in N are doubled for the SQL literal, e.g. O'Hara becomes 'O''Hara'.
                    // i9 is 1 under TT78, else null.
                    strsql = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + inv_ikey.Replace("'", "''") + "', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + " Where I In (" + inv_id + ")";
                }
                else
                {
                    throw new Exception();
                }
            }
            catch {}
            finally
            {
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
            }
            return strsql;
        }
    }    
}
