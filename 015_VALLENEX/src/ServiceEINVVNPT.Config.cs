/*
 * Loads the electronic-invoice settings for the current POS into this object's fields, running
 * every query in turn through the shared ADO recordset RS. Credentials and endpoints come first
 * from key/value rows in EINVInfo, are then overwritten by the signing row in EINVSign, and, when
 * transaction B has a header row, the endpoints are replaced again by version-specific URLs while
 * the invoice pattern and series come from a configurable SQL template. Store and company details
 * follow, and the required credentials and URLs are then checked. Any failure is stored in the
 * exception field instead of being thrown, so callers must check that field after the call.
 */
using System;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.IO.Compression;
using System.Reflection;
using ADODB;
using VALLENEX.Utilities;
using BosBase;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        /// <summary>
        /// Later steps overwrite fields set by earlier ones, so the order of the queries decides
        /// which source wins; each step closes RS before the next Open because the one recordset is
        /// reused throughout.
        /// </summary>
        public void readConfigEINVVNPT(StringBuilder sbLog)
        {
            try
            {
                // This inner try turns any failure in the config, version and series steps into
                // one exception whose message carries the original text.
                try
                {
                    // COMPANY is resolved first because the company-level version query and the
                    // company lookup further down both filter on it.
                    COMPANY = getCompanyIdByPosId(POS, RS);
                    string strSQL = "Select C, N From EINVInfo";
                    RS.Open(strSQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                    // Each row is a key in C with its value in N; unknown keys are ignored, and a
                    // repeated key keeps the value from the last row read.
                    while (!RS.EOF)
                    {
                        switch (RS.Fields["C"].Value.ToString())
                        {
                            case "einv_user":
                                usrN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_upass":
                                // Password values are passed through BUtils.TBTDecrypt before use,
                                // while a DBNull value becomes an empty string and fails the
                                // credential check at the end.
                                usrP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_acctn":
                                acctN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_acctp":
                                acctP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_url":
                                endPointPublish = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_url1":
                                endPointCheck = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_url2":
                                endPointCancel = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_timeout":
                                // A null timeout falls back to 5000 and a null count to 3; a
                                // non-numeric value makes int.Parse throw, which the inner catch
                                // wraps.
                                timeOut = RS.Fields["N"].Value is DBNull ? 5000 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_len":
                                einvLength = RS.Fields["N"].Value is DBNull ? 0 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_xmlns":
                                // Unlike the other keys, a null xmlns keeps whatever value the
                                // field already held.
                                xmlns = RS.Fields["N"].Value is DBNull ? xmlns : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_timecnt":
                                timeCnt = RS.Fields["N"].Value is DBNull ? 3 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_pattern":
                                einvExPattern = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_seri":
                                einvExSeri = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_tt":
                                einvExTT = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_taxcode":
                                // The einv_taxcode value goes into eSign, which is later
                                // substituted into the version URLs and must be non-empty at the
                                // final check.
                                eSign = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_uchk":
                                einv_uchk = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                        }
                        RS.MoveNext();
                    }
                    RS.Close();
                    // The full join on the constant TT = 1 pairs the POS-specific row S1 with the
                    // default row S2 (pos null), so Coalesce takes each column from S1 when
                    // present and from S2 otherwise; for example, S1.VAR1 null and S2.VAR1 'x'
                    // gives AcctP 'x'. AcctN has no '' fallback, so it is DBNull when both rows
                    // lack N.
                    strSQL = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, "
                         + "Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, "
                         + "Coalesce(S1.VAR3, S2.VAR3, '') As UserP From("
                         + "Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS
                         + ") S1 Full Join("
                         + "Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                    RS.Open(strSQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                    // When rows come back they overwrite the credentials and eSign read from
                    // EINVInfo; with no rows the EINVInfo values stay, and with several rows the
                    // last one wins.
                    while (!RS.EOF)
                    {
                        eSign = RS.Fields["C"].Value.ToString();
                        // DBNull.ToString() returns an empty string, so a missing AcctN becomes ""
                        // and is rejected by the check near the end.
                        acctN = RS.Fields["AcctN"].Value.ToString();
                        acctP = BosBase.BUtils.TBTDecrypt(RS.Fields["AcctP"].Value.ToString());
                        usrN = RS.Fields["UserN"].Value.ToString();
                        usrP = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                        RS.MoveNext();
                    }
                    RS.Close();
                    int einv_version = 1;
                    double invDate = 0.0f;
                    // Only when B has a row with ET = 3 in table TTab are the version, URLs and
                    // series loaded; otherwise the endpoints from EINVInfo stay in place and the
                    // series fields are left untouched.
                    RS.Open(String.Format("Select Distinct B, T, D, TT From {0} Where B = {1} And ET = 3", TTab, B), Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        string tt = Utils.StrNull(RS.Fields["TT"].Value);
                        // invDate is the numeric value of D; it is compared with EffDate and
                        // substituted into the series template.
                        invDate = Utils.CDblNull(RS.Fields["D"].Value);
                        string invT = Utils.StrNull(RS.Fields["T"].Value);
                        if (RS.State != (int)ObjectStateEnum.adStateClosed)
                            RS.Close();
                        // The Having clause makes this return a row only when POS has entries of
                        // its own, so EOF chooses between the POS-specific table and the
                        // company-level table.
                        RS.Open(String.Format("Select Count(*) From EInvVersionConfig Where POS = {0} Having Count(*) > 0", POS), Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                        if (!RS.EOF)
                        {
                            RS.Close();
                            // Picks the version whose EffDate is the latest not after invDate; for
                            // example, rows at 100 and 200 with invDate 150 select the row at 100.
                            // When no row matches, the version stays 1.
                            RS.Open(String.Format("Select EInvVersion From EInvVersionConfig Where EffDate = (Select Max(EffDate) From EInvVersionConfig Where POS = {0} And EffDate <= {1}) And POS={0}", POS, invDate), Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                            if (!RS.EOF)
                            {
                                einv_version = int.Parse(Utils.StrNull(RS.Fields["EInvVersion"].Value));
                            }
                        }
                        else
                        {
                            RS.Close();
                            // This is the company-level fallback, which reaches the version table
                            // through MD.Company and matches COMPANY as a quoted string.
                            RS.Open(String.Format("Select EInvVersion From MD.EInvVersionConfig EVC Inner join MD.Company C On C.I=EVC.Company Where EffDate = (Select Max(EffDate) From MD.EInvVersionConfig EVC Inner join MD.Company C On C.I=EVC.Company Where C.I = '{0}' And EffDate <= {1}) And C.I='{0}'", COMPANY, invDate), Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                            if (!RS.EOF)
                            {
                                einv_version = int.Parse(Utils.StrNull(RS.Fields["EInvVersion"].Value));
                            }
                        }
                        if (RS.State != (int)ObjectStateEnum.adStateClosed)
                            RS.Close();
                        // The cast happens even when no version row was found, in which case it
                        // uses the default of 1.
                        EInvVer = (EinvVersion)einv_version;
                        RS.Open(String.Format("Select API, URL From MD.EInvLinks Where EInvVersion={0}", einv_version), Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                        while (!RS.EOF)
                        {
                            EInvFunc eInvFun = (ServiceEINVVNPT.EInvFunc)int.Parse(Utils.StrNull(RS.Fields["API"].Value));
                            // Each URL may hold a {0} placeholder that is filled with eSign, and
                            // the API code selects which field receives it. These URLs replace the
                            // ones from EINVInfo, while UpdateCus, UpdateInvoice and
                            // AdjustInvoiceAction rows are read but not stored.
                            string url = string.Format(Utils.StrNull(RS.Fields["URL"].Value), eSign);
                            switch (eInvFun)
                            {
                                case EInvFunc.ImportAndPublishInv:
                                    endPointPublish = url;
                                    break;
                                case EInvFunc.cancelInv:
                                    endPointCancel = url;
                                    break;
                                case EInvFunc.listInvByCusFkey:
                                    urllistInvByCusFkey = url;
                                    break;
                                case EInvFunc.CrossCheckData:
                                    endPointCheck = url;
                                    break;
                                case EInvFunc.GetMCCQThueByFkeys:
                                    urlGetMCCQThueByFkeys = url;
                                    break;
                                case EInvFunc.UpdateCus:
                                    break;
                                case EInvFunc.UpdateInvoice:
                                    break;
                                case EInvFunc.AdjustInvoiceAction:
                                    break;
                            }
                            RS.MoveNext();
                        }
                        RS.Close();
                        //Lay thong tin so hoa don
                        einvPattern = "01GTKT0/005";
                        einvSeri = "AA/17E";
                        InvSeriId = -1;
                        string sqlSeri = "";
                        try
                        {
                            // The series SQL template is taken from the first matching MD.RptTemps
                            // row and passed through BUtils.AyDeCompress; when no row exists,
                            // sqlSeriTmp is used instead.
                            strSQL = "Select tempFile From MD.RptTemps Where GRP = N'EINV' And CHARINDEX('EINVSQL_SERI',C) > 0";
                            RS.Open(strSQL, Missing.Value, CursorTypeEnum.adOpenUnspecified,
                                LockTypeEnum.adLockUnspecified);
                            if (!RS.EOF)
                            {
                                sqlSeri = (RS.Fields["tempFile"].Value is DBNull ? "" : RS.Fields["tempFile"].Value.ToString());
                                sqlSeri = BUtils.AyDeCompress(ref sqlSeri);
                                sbLog.Append(
                                    DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")
                                    + "Lay xong cau lenh SQL lấy seri!\r\n");
                            }
                            else
                            {
                                sqlSeri = sqlSeriTmp;
                                sbLog.Append(
                                    DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")
                                    + "Chua cau hinh cau lenh SQL lấy seri (EINVSQL_SERI) ở MD.RptTemps, lấy câu lệnh mặc định!\r\n");
                            }
                            // The placeholders are filled with the transaction's values, and
                            // quotes in tt are doubled so that a TT of A'B becomes A''B inside the
                            // SQL literal.
                            sqlSeri = sqlSeri
                                .Replace("[=TRDATE]", invDate.ToString())
                                .Replace("[=TT]", tt.Replace("'", "''"))
                                .Replace("[=POS]", POS.ToString());
                        }
                        catch (Exception exx)
                        {
                            sbLog.Append(
                                    DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")
                                    + "Loi lay cau lenh SQL lay seri!\r\n" + exx + "\r\n");
                            // The detailed exception goes only to the log; the thrown exception
                            // carries a fixed message.
                            throw new Exception("Loi lay cau lenh SQL lay seri");
                        }
                        finally
                        {
                            if (RS.State != (int)ObjectStateEnum.adStateClosed)
                                RS.Close();
                        }
                        // The template's result must contain all ten columns read below; only the
                        // first row is used, and an empty result raises an error.
                        RS.Open(sqlSeri, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                        if (!RS.EOF)
                        {
                            einvPattern = Utils.StrNull(RS.Fields["Pattern"].Value);
                            einvSeri = Utils.StrNull(RS.Fields["Seri"].Value);
                            // Id columns are read through CDblNull and then cast to long.
                            InvSeriId = (long)Utils.CDblNull(RS.Fields["SeriId"].Value);
                            ExtPattern = Utils.StrNull(RS.Fields["ExtPattern"].Value);
                            ExtSeri = Utils.StrNull(RS.Fields["ExtSeri"].Value);
                            ExtSeriId = (long)Utils.CDblNull(RS.Fields["ExtSeriId"].Value);
                            BkpPattern = Utils.StrNull(RS.Fields["BkpPattern"].Value);
                            BkpSeri = Utils.StrNull(RS.Fields["BkpSeri"].Value);
                            BkpSeriId = (long)Utils.CDblNull(RS.Fields["BkpSeriId"].Value);
                            SeriGrpId = (long)Utils.CDblNull(RS.Fields["SeriGrpId"].Value);
                        }
                        else
                        {
                            throw new Exception("Không lấy được seri hoá đơn!");
                        }
                        RS.Close();
                        // CurrInvPattern and CurrInvSeri record the primary pattern and series
                        // chosen for this transaction.
                        CurrInvPattern = einvPattern;
                        CurrInvSeri = einvSeri;
                    }
                }
                catch (Exception ex)
                {
                    // The full ex.ToString() is appended to the prefix, so messages from nested
                    // wrapping accumulate.
                    throw new Exception("Lỗi khi lấy thông số chung để tạo HĐĐT!" + ex.ToString());
                }
                finally
                {
                    // The finally block closes RS on every path, so it is closed before the store
                    // query or before control reaches the outer catch.
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }

                //Thong tin cua hang/cua hang
                try
                {
                    // The POS row supplies the store code, name, address and BusinessLocationCode;
                    // if no row is found, these fields keep their previous values.
                    string strSQL = "Select * From POS Where I=" + POS;
                    RS.Open(strSQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        posC = (RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString());
                        posName = (RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString());
                        posAddr = (RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString());
                        BusinessLocationCode = (RS.Fields["BusinessLocationCode"].Value is DBNull ? "" : RS.Fields["BusinessLocationCode"].Value.ToString());
                    }
                    RS.Close();
                    // COMPANY is matched against the company id and quoted, as in the version
                    // lookup.
                    string strSQLC = "Select C1.*, Coalesce(C2.N,'') As N9, C1.PARENT From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.I='" + COMPANY + "'";
                    // The left join adds the parent company's name as N9 and keeps PARENT for the
                    // check below.
                    RS.Open(strSQLC, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        CompName = RS.Fields["N"].Value is DBNull ? "" : (RS.Fields["N"].Value.ToString());
                        CompAddr = RS.Fields["Address"].Value is DBNull ? "" : (RS.Fields["Address"].Value.ToString());
                        CompParent = RS.Fields["N9"].Value is DBNull ? "" : (RS.Fields["N9"].Value.ToString());
                        // When PARENT is 3, the parent name is replaced by a fixed text.
                        if (RS.Fields["PARENT"].Value is DBNull == false && RS.Fields["PARENT"].Value.ToString() == "3")
                            CompParent = "TỔNG CÔNG TY MẪU";
                    }
                    RS.Close();
                }
                catch
                {
                    // Here the original exception is discarded and only this fixed message is
                    // raised.
                    throw new Exception("Lỗi khi lấy thông tin cửa hàng, công ty");
                }
                finally
                {
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }
                // These checks run after all sources are merged, so a value from EINVInfo,
                // EINVSign or EInvLinks satisfies them; posName in the message comes from the
                // store query.
                if (acctN == "" || acctP == "" || usrN == "" || usrP == "" || eSign == "")
                    throw new Exception("Dữ liệu chữ ký số sai hoặc chưa khai báo chữ ký số cho " + posName);
                if (endPointPublish == "")
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                if (endPointCheck == "")
                    throw new Exception("Chưa khai báo url kiểm tra EInvoice!");
                if (endPointCancel == "")
                    throw new Exception("Chưa khai báo url hủy EInvoice!");

                sbLog.Append(
                    DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")
                    + "Lấy xong thông số cấu hình E-Invoice\r\n");
            }
            catch (Exception exOuter)
            {
                // The exception is stored rather than rethrown, so the method returns normally and
                // callers must inspect the exception field.
                exception = exOuter;
            }
        }
    }
}
