/*
 * Turns one batch of source-document rows into an electronic invoice, posts it to a web service
 * and writes the outcome back to the database. The shared recordset first reads a header from the
 * first row and then line rows while column B equals batch, adding up the amounts. The collected
 * values build the invoice model and the request XML, which may be switched to the Ext pattern and
 * series. The service reply becomes an UPDATE on TrTab, followed by an EINVLog insert. Each stage
 * sets failed and an errorCode, and later stages are skipped once failed is set, but the
 * write-back and the log insert run after every stage outcome.
 */
using ADODB;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using VALLENEX.Model;
using VALLENEX.Utilities;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        /// <summary>
        /// Returns res|errorCode|errMsg|invkey_h|inc7update|isrecreate|einv_uchk. On success res is
        /// itself "OKH|einvPattern|seri|number", so a successful result has three more
        /// pipe-separated fields than a failed one, which starts with "ERRH". sqlCommand must
        /// return the batch's rows first and contiguously, with the header values on the first row.
        /// The recordset field is opened and closed several times in sequence, so it must not be
        /// open when this is called.
        /// </summary>
        public string createInvoiceNORVOVAN(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {
            // Stays "ERRH" unless the service answers "OK"; a number recovered later through the
            // listInvByCusFkey lookup still leaves it as "ERRH".
            string res = "ERRH";
            string invkey = "";
            string invkey_h = "";
            string respXML = "";
            string errMsg = "";
            string sqlUpdateFlag = "";
            string pn = "";
            xmlCreateInvNORVOVAN xmlCreate = null;
            // Set locally to 30, 31, 32, 33, 38 or 39 by the stages below; otherwise it is taken
            // from the service reply, or from the lookup as 400, 999 or 1000.
            int errorCode = -1;
            // Both stay 1 unless the write-back (inc7update) or the EINVLog insert (isrecreate)
            // throws; the caller receives them as the fifth and sixth returned fields.
            int inc7update = 1, isrecreate = 1;
            // Becomes "1" when the row has a CusCode, so the flag follows CusCode even when
            // MDCusCode or EinvCustCode supplied cusCode.
            string idt = "0";
            string cusCode = "", cusName = "", buyer = "", cusAddr = "", ship_tel = "", txvat = "", qhnsCode = "", payMethod = "",
                vatRateStr = "", invDes = "", invDate = "", invType = "", compName = "", compAddr = "", businessLocation = "", locationAddr = "",
                locationName = "", docNo = "", compParent = "", docDate = "", invFlag = "", shift = "", email = "", locationCode = "";
            // Numeric InvDate; the shift check subtracts invDateNum % 86400 from it to get the
            // start of its day, e.g. 90000 becomes 86400.
            long invDateNum = 0;
            string vehicle_no = "";
            int vatRate;
            string custType = "", nhanDang = "", cccd = "", docType = "";
            List<PrNORVOVAN> prs = new List<PrNORVOVAN>();
            string sumTotalStr = "", sumVatStr = "", sumTongTien = "", sumTongTienBangChu = "";
            // Set when the Ext pattern and series were chosen; for error 20 or 21 it selects the
            // message about the fallback range being exhausted.
            bool extInv = false;
            double sumAmount, sumTotal, sumVatAmount;
            try
            {
                // Once true, the XML, posting and reply-parsing stages are skipped, leaving the
                // sqlUpdateFlag set by the failing stage for the write-back.
                bool failed = false;
                try
                {
                    try
                    {
                        // Any exception from the query or from reading the header and lines is
                        // caught at the errEg handler, which records the failure and fetches the
                        // fallback update and key.
                        recordset.Open(sqlCommand);
                        if (!recordset.EOF)
                        {
                            try
                            {
                                // Precedence: MDCusCode with an "MD." prefix, then EinvCustCode
                                // unchanged, then COMPANYC + "." + CusCode, else "". Example: only
                                // CusCode 123 present with COMPANYC 5 gives "5.123".
                                cusCode = recordset.Fields["MDCusCode"].Value is DBNull
                                    ? (recordset.Fields["EinvCustCode"].Value is DBNull
                                        ? (recordset.Fields["CusCode"].Value is DBNull ? "" : COMPANYC + "." + recordset.Fields["CusCode"].Value.ToString())
                                        : recordset.Fields["EinvCustCode"].Value.ToString())
                                    : "MD." + recordset.Fields["MDCusCode"].Value.ToString();
                                idt = recordset.Fields["CusCode"].Value is DBNull ? "0" : "1";
                                // Under TT32 the CusName and Buyer columns are swapped between
                                // cusName and buyer; every other version reads them directly.
                                cusName = EInvVer != EinvVersion.TT32 ? Utils.StrNull(recordset.Fields["CusName"].Value) : Utils.StrNull(recordset.Fields["Buyer"].Value);
                                buyer = EInvVer != EinvVersion.TT32 ? Utils.StrNull(recordset.Fields["Buyer"].Value) : Utils.StrNull(recordset.Fields["CusName"].Value);
                                cusAddr = recordset.Fields["CusAddr"].Value is DBNull ? "" : recordset.Fields["CusAddr"].Value.ToString();
                                ship_tel = recordset.Fields["CusPhone"].Value is DBNull ? "" : recordset.Fields["CusPhone"].Value.ToString();
                                txvat = recordset.Fields["CusTaxCode"].Value is DBNull ? "" : recordset.Fields["CusTaxCode"].Value.ToString();
                                // Under TT78 a tax code rejected by Utils.CheckMST is blanked and
                                // the invoice still goes out without it.
                                if (EInvVer == EinvVersion.TT78 && !VALLENEX.Utilities.Utils.CheckMST(txvat))
                                {
                                    txvat = "";
                                }
                                payMethod = recordset.Fields["PAYMETHOD"].Value is DBNull ? "" : recordset.Fields["PAYMETHOD"].Value.ToString();
                                // The cast truncates, e.g. 8.5 becomes 8. A zero rate is sent as
                                // -2, both in vatRateStr and in the rate given to every line.
                                vatRate = (int)Utils.CDblNull(recordset.Fields["pvat"].Value);
                                if (vatRate == 0) vatRate = -2;
                                vatRateStr = vatRate.ToString();
                                invDes = recordset.Fields["Remarks"].Value is DBNull ? "" : recordset.Fields["REMARKS"].Value.ToString();
                                invDate = recordset.Fields["InvDate"].Value is DBNull ? "" : VALLENEX.Utilities.WebUtils.DateTimeStrVN(recordset.Fields["InvDate"].Value.ToString());
                                invType = "1";
                                compName = CompName;
                                compAddr = CompAddr;
                                locationName = posName;
                                businessLocation = BusinessLocationCode;
                                locationAddr = posAddr;
                                // The document number carries the COMPANYC prefix, e.g. COMPANYC 5
                                // and DocNo 77 give "5.77".
                                docNo = recordset.Fields["DocNo"].Value is DBNull ? "" : COMPANYC + "." + recordset.Fields["DocNo"].Value.ToString();
                                compParent = CompParent;
                                docDate = recordset.Fields["DocDate"].Value is DBNull ? "" : VALLENEX.Utilities.WebUtils.DateTimeStrVN(recordset.Fields["DOCDATE"].Value.ToString());
                                invFlag = "1";
                                shift = WSHIFT;
                                email = recordset.Fields["email"].Value is DBNull ? "" : recordset.Fields["email"].Value.ToString();
                                if (EInvVer == EinvVersion.TT78 && !VALLENEX.Utilities.Utils.CheckMail(email))
                                {
                                    email = "";
                                }
                                locationCode = posC;
                                // long.Parse throws on a non-integer InvDate, which sends control
                                // to the handler that sets errorCode 30.
                                invDateNum = recordset.Fields["InvDate"].Value is DBNull ? 0 : long.Parse(recordset.Fields["InvDate"].Value.ToString());
                                // The encoded key is sent as the invoice key and later used to
                                // look the invoice up; under TT78 it gets a trailing "*". invkey
                                // below keeps the raw value for the WHERE clauses.
                                invkey_h = recordset.Fields["InvKey"].Value is DBNull ? "" : VALLENEX.Utilities.WebUtils.EINVEncode(long.Parse(recordset.Fields["INVKEY"].Value.ToString()));
                                if (!string.IsNullOrEmpty(invkey_h) && EInvVer == EinvVersion.TT78)
                                {
                                    invkey_h += "*";
                                }
                                invkey = recordset.Fields["InvKey"].Value is DBNull ? "" : recordset.Fields["InvKey"].Value.ToString();
                                pn = recordset.Fields["N"].Value is DBNull ? "" : recordset.Fields["N"].Value.ToString();
                                vehicle_no = recordset.Fields["VehicleNo"].Value is DBNull ? "" : recordset.Fields["VehicleNo"].Value.ToString();
                                // These columns are optional. A failure is only logged, and any
                                // value not yet read stays "" (so custType or nhanDang left empty
                                // turns the event check off).
                                try
                                {
                                    docType = recordset.Fields["T"].Value is DBNull ? "" : recordset.Fields["T"].Value.ToString();
                                    custType = recordset.Fields["CustType"].Value is DBNull ? "" : Utils.CLngNull(recordset.Fields["CustType"].Value).ToString();
                                    nhanDang = recordset.Fields["NhanDang"].Value is DBNull ? "" : Utils.CLngNull(recordset.Fields["NhanDang"].Value).ToString();
                                    cccd = recordset.Fields["CCCD"].Value is DBNull ? "" : recordset.Fields["CCCD"].Value.ToString();
                                }
                                catch (Exception ex)
                                {
                                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Lấy thông tin tab Người nhận gặp lỗi:\r\n{ex.ToString()}\r\n");
                                }
                                // QHNSCode is optional in the same way; when it is missing it
                                // stays "".
                                try
                                {
                                    qhnsCode = recordset.Fields["QHNSCode"].Value is DBNull ? "" : recordset.Fields["QHNSCode"].Value.ToString();
                                }
                                catch (Exception ex)
                                {
                                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Lấy thông tin QHNS từ sqlCommand gặp lỗi:\r\n{ex.ToString()}\r\n");
                                }
                                sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Lay xong thong tin chung cua chung tu ZALTALIO\r\n");
                                // The sums are reset here because the locals are only assigned
                                // inside this branch.
                                sumAmount = 0;
                                sumTotal = 0;
                                sumVatAmount = 0;
                                // Stops at the first row whose B differs from batch, or at EOF, so
                                // rows of another batch after the first row of this batch are
                                // never read.
                                while (!recordset.EOF && batch == recordset.Fields["B"].Value.ToString())
                                {
                                    string lineType = Utils.StrNull(recordset.Fields["T"].Value);
                                    string pCode = recordset.Fields["PCode"].Value is DBNull ? "" : recordset.Fields["PCode"].Value.ToString();
                                    string pName = recordset.Fields["PName"].Value is DBNull ? "" : recordset.Fields["PName"].Value.ToString();
                                    // Lines of type INVC are sent with an empty unit.
                                    string pUnit = Utils.StrNull(recordset.Fields["T"].Value) == "INVC" ? "" : Utils.StrNull(recordset.Fields["PUnit"].Value);
                                    string qty = recordset.Fields["PQty"].Value is DBNull ? "" : recordset.Fields["PQty"].Value.ToString().Replace(",", ".");
                                    string price = recordset.Fields["PPrice"].Value is DBNull ? "" : recordset.Fields["PPrice"].Value.ToString().Replace(",", ".");
                                    // Lines of type 416 or 411 keep their sign and all others use
                                    // the absolute value. Under TT32, Inv_Amount comes from PTotal
                                    // and Inv_Total from PAmount, always as absolute values.
                                    // Example: a non-TT32 type 411 line with PAmount -100 sends
                                    // -100, while a type 401 line sends 100.
                                    double Inv_Amount = EInvVer != EinvVersion.TT32
                                        ? (lineType != "416" && lineType != "411" ? Math.Abs(Utils.CDblNull(recordset.Fields["PAmount"].Value)) : Utils.CDblNull(recordset.Fields["PAmount"].Value))
                                        : Math.Abs(Utils.CDblNull(recordset.Fields["PTotal"].Value));
                                    double Inv_VATAmount = lineType != "416" && lineType != "411"
                                        ? Math.Abs(Utils.CDblNull(recordset.Fields["PVATAmount"].Value))
                                        : Utils.CDblNull(recordset.Fields["PVATAmount"].Value);
                                    double Inv_Total = EInvVer != EinvVersion.TT32
                                        ? (lineType != "416" && lineType != "411" ? Math.Abs(Utils.CDblNull(recordset.Fields["PTotal"].Value)) : Utils.CDblNull(recordset.Fields["PTotal"].Value))
                                        : Math.Abs(Utils.CDblNull(recordset.Fields["PAmount"].Value));
                                    string isSum = Utils.CDblNull(recordset.Fields["isSum"].Value).ToString();
                                    string itemType = Utils.CDblNull(recordset.Fields["PType"].Value).ToString();
                                    // Numbers are turned into text with the current culture and
                                    // any decimal comma is replaced by ".", so the request always
                                    // uses a dot separator.
                                    var prNORVOVAN = new PrNORVOVAN(pCode, pName, pUnit, qty, price, Inv_Amount.ToString().Replace(",", "."), isSum, itemType, vatRate.ToString(), Inv_Total.ToString().Replace(",", "."), Inv_VATAmount.ToString().Replace(",", "."));
                                    prs.Add(prNORVOVAN);
                                    // The totals add the raw signed column values, not the
                                    // absolute values sent per line. Example: two non-416/411
                                    // lines of 100 and -30 are sent as 100 and 30, but sumAmount
                                    // is 70.
                                    sumAmount += Utils.CDblNull(recordset.Fields["PAmount"].Value);
                                    sumTotal += Utils.CDblNull(recordset.Fields["PTotal"].Value);
                                    sumVatAmount += Utils.CDblNull(recordset.Fields["PVATAmount"].Value);
                                    recordset.MoveNext();
                                }
                                sumTotalStr = sumTotal.ToString().Replace(",", ".");
                                sumVatStr = sumVatAmount.ToString().Replace(",", ".");
                                // The amount total feeds both the numeric total and its
                                // spelled-out form below.
                                sumTongTien = sumAmount.ToString().Replace(",", ".");
                                try
                                {
                                    sumTongTienBangChu = VALLENEX.Utilities.WebUtils.numberToWord(sumTongTien);
                                }
                                catch (Exception ext)
                                {
                                    // The exception is logged and rethrown, so a conversion
                                    // failure ends up as errorCode 30.
                                    sbLog.Append(string.Format("[ERR] numberToWord error, sumTongTien raw = [{0}], amount = [{1}]\r\n", sumAmount, sumTongTien));
                                    sbLog.Append(ext.ToString() + "\r\n");
                                    throw;
                                }
                                try
                                {
                                    // Wrapping docType in commas prevents partial matches; for
                                    // example "41" is not found because ",41," does not occur in
                                    // ",401,416,". Every listed field must be non-empty, with
                                    // custType "3" and nhanDang "1".
                                    if (",401,416,".Contains("," + docType + ",") && !string.IsNullOrEmpty(buyer) && !string.IsNullOrEmpty(cccd) && !string.IsNullOrEmpty(vehicle_no) && !string.IsNullOrEmpty(ship_tel) && custType == "3" && nhanDang == "1")
                                    {
                                        // docDate must be in the d/M/yyyy H:m:s text that
                                        // DateTimeStrVN produced; a parse failure is caught below,
                                        // only logged, and leaves buyer unchanged.
                                        DateTime dt = DateTime.ParseExact(docDate, "d/M/yyyy H:m:s", CultureInfo.InvariantCulture);
                                        DateTime dt_dt = dt.Date;
                                        // A second recordset on the same connection reads the
                                        // parameters without moving or closing the main recordset.
                                        ADODB.Recordset ts = new ADODB.Recordset() { ActiveConnection = recordset.ActiveConnection };
                                        // The start and end dates are stored as dd/MM/yyyy text
                                        // and the amount threshold as a number; a missing or
                                        // malformed value throws and skips the event check.
                                        DateTime dt_start = DateTime.ParseExact(Utils.getSQLValDefault(ts, "select sysvalue from MD.sysparams where C='EVENT_DUTHUONG_START_DATE'"), "dd/MM/yyyy", CultureInfo.InvariantCulture);
                                        DateTime dt_end = DateTime.ParseExact(Utils.getSQLValDefault(ts, "select sysvalue from MD.sysparams where C='EVENT_DUTHUONG_END_DATE'"), "dd/MM/yyyy", CultureInfo.InvariantCulture);
                                        double dt_gtre = Convert.ToDouble(Utils.getSQLValDefault(ts, "select sysvalue from MD.sysparams where C='EVENT_DUTHUONG_INV_AMOUNT'"));
                                        if (ts.State != 0)
                                            ts.Close();

                                        // The date range is inclusive on the calendar date and the
                                        // total must reach the threshold; then, e.g., buyer "A"
                                        // with cccd "0123" becomes "A / 0123".
                                        if (dt_dt >= dt_start && dt_dt <= dt_end && sumAmount >= dt_gtre)
                                        {
                                            buyer += " / " + cccd;
                                        }
                                    }
                                }
                                catch (Exception ext)
                                {
                                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Kiểm tra chương trình quay số gặp lỗi:\r\n{ext.ToString()}\r\n");
                                }
                                sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Lay xong thong tin hang hoa cua chung tu ZALTALIO\r\n");
                            }
                            catch (Exception err)
                            {
                                // Set before throwing so that the outer errEg handler keeps 30
                                // instead of 31.
                                errorCode = 30;
                                sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Loi xu ly du lieu lay tu chung tu ZALTALIO\r\n{err?.ToString()}\r\n");
                                throw new Exception("Loi xu ly du lieu lay tu chung tu ZALTALIO");
                            }
                        }
                        else
                        {
                            // An empty result is reported as 31, and the errEg handler passes this
                            // exception's message on as errMsg.
                            errorCode = 31;
                            sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Khong lay duoc du lieu tu chung tu ZALTALIO (Select khong ra du lieu)\r\n");
                            throw new Exception("Khong lay duoc du lieu tu chung tu ZALTALIO");
                        }
                    }
                    catch (Exception errEg)
                    {
                        // After this line errorCode is always 30 or 31, so errMsg takes the
                        // exception message; a query failure from recordset.Open is reported as
                        // 31.
                        errorCode = errorCode != 30 ? 31 : errorCode;
                        errMsg = (errorCode == 30 || errorCode == 31) ? errEg.Message : "Loi truy van du lieu chung tu ZALTALIO";
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Khong lay duoc du lieu tu chung tu ZALTALIO\r\n{errEg?.ToString()}\r\n");
                        // The fallback update and key come from getSqlUpdate and getInvKey using
                        // TrTab and batch, so the write-back and the returned key still have
                        // values after a read failure.
                        sqlUpdateFlag = getSqlUpdate(TrTab, batch, recordset);
                        invkey_h = getInvKey(TrTab, batch, recordset);
                        if (!string.IsNullOrEmpty(invkey_h) && EInvVer == EinvVersion.TT78)
                        {
                            invkey_h += "*";
                        }
                        failed = true;
                    }
                }
                finally
                {
                    // Closes the query before the shift lookups reopen the same recordset.
                    if (recordset.State != 0)
                        recordset.Close();
                }

                if (!failed)
                {
                    try
                    {
                        VALLENEX.Model.InvoiceNORVOVAN obj = new VALLENEX.Model.InvoiceNORVOVAN(cusCode, cusName, buyer, cusAddr, ship_tel, txvat, payMethod, prs,
                            sumTotalStr, vatRateStr, sumVatStr, sumTongTien, sumTongTienBangChu, invDes, invDate, invType, compName, compAddr, locationName,
                            docNo, compParent, docDate, invFlag, shift, email, locationCode, batch, idt, vehicle_no, qhnsCode, businessLocation, locationAddr);
                        VALLENEX.Model.InvsNORVOVAN invs = new VALLENEX.Model.InvsNORVOVAN(invkey_h, obj);
                        try
                        {
                            // The Ext series is used when a later shift exists on this POS, or
                            // when the date from AyDate is after the start of the invoice's day.
                            bool used_ext_inv = false;
                            if (!string.IsNullOrEmpty(shift))
                            {
                                string max_wdate = "";
                                // The shift's WDate is read as text and pasted into the next query
                                // as the lower bound for later shifts.
                                recordset.Open("Select WDate From WShift Where I=" + shift);
                                if (!recordset.EOF)
                                {
                                    max_wdate = Utils.StrNull(recordset.Fields[0].Value);
                                }
                                recordset.Close();
                                if (!string.IsNullOrEmpty(max_wdate))
                                {
                                    recordset.Open("Select WDATE From WShift Where WDate>" + max_wdate + " And POS=" + POS);
                                    if (!recordset.EOF)
                                    {
                                        used_ext_inv = true;
                                    }
                                    recordset.Close();
                                }
                            }
                            string ayd = JALBEZA.localsetting.AyDate();
                            // DateParse turns the AyDate text into the same numeric scale as
                            // invDateNum, so the two can be compared directly.
                            if (JALBEZA.localsetting.DateParse(ref ayd) > invDateNum - invDateNum % 86400)
                            {
                                used_ext_inv = true;
                            }
                            // The switch also needs ExtSeri, ExtPattern and ExtSeriId != -1. It
                            // overwrites the shared CurrInvPattern and CurrInvSeri fields, which
                            // then feed the XML and the success update and stay changed after this
                            // call.
                            if (used_ext_inv && !string.IsNullOrEmpty(ExtSeri) && !string.IsNullOrEmpty(ExtPattern) && ExtSeriId != -1)
                            {
                                CurrInvPattern = ExtPattern;
                                CurrInvSeri = ExtSeri;
                                extInv = true;
                            }
                        }
                        finally
                        {
                            if (recordset.State != 0)
                                recordset.Close();
                        }
                        // Account and user credentials plus the current pattern and series go into
                        // the request object that produces the posted parameters.
                        xmlCreate = new VALLENEX.Model.xmlCreateInvNORVOVAN(acctN, acctP, invs, usrN, usrP, CurrInvPattern, CurrInvSeri, "0");
                        Console.WriteLine(xmlCreate);
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Tao xml thanh cong\r\n");
                    }
                    catch (Exception errCreXml)
                    {
                        // Any failure while building the model, choosing the series or creating
                        // the XML is reported as 32, with an update from getSqlUpdate.
                        errorCode = 32;
                        errMsg = "Lỗi tạo dữ liệu xml cho HĐĐT";
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Khong tao duoc xml\r\n{errCreXml?.ToString()}\r\n");
                        sqlUpdateFlag = getSqlUpdate(TrTab, batch, recordset);
                        failed = true;
                    }
                }
                if (!failed)
                {
                    try
                    {
                        string createParams = xmlCreate.getCreateParams();
                        // Retries while the reply is empty and the shared timeCnt is above zero.
                        // timeCnt is decremented on every attempt and not restored here, so once
                        // it reaches 0 no call is made, respXML stays "" and the empty-reply
                        // branch sets 38. errMsg is passed by reference and keeps the service's
                        // last error text.
                        while (timeCnt-- > 0 && respXML == "") respXML = VALLENEX.Utilities.WebUtils.CallWebService(ref endPointPublish, ref xmlns, ref createFunc,
                                                        ref createParams, timeOut, ref errMsg);
                        // Both passwords are masked before the parameters are logged.
                        string paramsLog = createParams ?? "";
                        if (!string.IsNullOrEmpty(acctP)) paramsLog = paramsLog.Replace(acctP, "******");
                        if (!string.IsNullOrEmpty(usrP)) paramsLog = paramsLog.Replace(usrP, "******");
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}POST HDDT XML:\r\n");
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}{paramsLog}\r\n");
                        // This line is written even when every attempt returned an empty reply.
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}POST HDDT thanh cong\r\n");
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}URL service: {endPointPublish}\r\n");
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Web service tra ve: {respXML}\r\n");
                    }
                    catch (Exception errCreHddt)
                    {
                        errorCode = 33;
                        errMsg = "Lỗi trong quá trình POST HĐĐT";
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Khong POST duoc HDDT\r\n{errCreHddt?.ToString()}\r\n");
                        sqlUpdateFlag = getSqlUpdate(TrTab, batch, recordset);
                        failed = true;
                    }
                }
                if (!failed)
                {
                    if (respXML != "")
                    {
                        // A successful response has the form "OK:" followed by parts holding the
                        // pattern, then ";seri-" and parts separated by "_". Index 1 of those
                        // parts is the invoice number and index 2 is the value passed to
                        // NORVOVANDate2AyDate. Any other prefix is treated as an error code.
                        string[] frg = respXML.Split(':');
                        // Example: "OK:P;S-a_12_d" gives seri "S", number "12" and date text "d".
                        // res reports the einvPattern field, while the update stores
                        // CurrInvPattern.
                        if (frg[0].Equals("OK"))
                        {
                            string[] phl = frg[1].Split('-');
                            string[] spl = phl[0].Split(';');
                            string[] psp = phl[1].Split('_');
                            string ivNum = psp[2];
                            string publishDate = VALLENEX.Utilities.WebUtils.NORVOVANDate2AyDate(ref ivNum);
                            long ay_dt = JALBEZA.localsetting.DateParse(ref publishDate);
                            string ivSeri = spl[1];
                            // Under TT32 the number is formatted by EInvNumber to einvLength;
                            // other versions store it as returned.
                            string ivNo = (EInvVer == EinvVersion.TT32 ? VALLENEX.Utilities.WebUtils.EInvNumber(psp[1], einvLength) : psp[1]);
                            // Marks every key in invkey with U4=0, "seri|pattern" in i11, the
                            // number in i12 and the publish date in i5. Under TT78 it also writes
                            // i8=-1 and i9=1, otherwise null. SqlText doubles quotes in the text
                            // values.
                            sqlUpdateFlag = "Update " + TrTab + " Set U4=0, i11=N'" + SqlText(ivSeri) + "|" + SqlText(CurrInvPattern) + "', i12=N'" + SqlText(ivNo) + "', i5=" + ay_dt.ToString() + ", i8=" + (EInvVer == EinvVersion.TT78 ? "-1" : "null") + ", i9=" + (EInvVer == EinvVersion.TT78 ? "1" : "null") + " Where I In (" + invkey + ")";
                            res = "OKH|" + einvPattern + "|" + spl[1] + "|" + ivNo;
                            errorCode = 0;
                            errMsg = "";
                            sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Xu ly du lieu khi tao thanh cong. Tao xong cau lenh update\r\n");
                        }
                        else
                        {
                            sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Xu ly khi loi tra ve\r\n");
                            // The code is the text after the first ':' up to the first space, e.g.
                            // "ERR:13 dup" gives 13. When TryParse fails errorCode becomes 0, and
                            // a reply without ':' throws here and ends in the errorCode 39
                            // handler.
                            int.TryParse(frg[1].Split(' ')[0], out errorCode);
                            // Listed codes replace errMsg. For other codes errMsg keeps the
                            // service's text, and the GetErrMsg fallback below is used only when
                            // that text is empty.
                            switch (errorCode)
                            {
                                case -1:
                                    errMsg = "Loi khi gui yeu cau toi Web Service. Kiem tra lai URL service, thông tin xac thuc (User/password)";
                                    break;
                                case 0:
                                    errMsg = "Loi ket noi gateway.";
                                    break;
                                case 1:
                                    errMsg = "Tai khoan dang nhap sai hoac khong co quyen.";
                                    break;
                                case 3:
                                    errMsg = "Loi du lieu, dinh dang xml khong dung.";
                                    break;
                                case 5:
                                    errMsg = "Khong phat hanh duoc hoa don. (Kiem tra du lieu gui len web service)";
                                    break;
                                case 6:
                                    errMsg = "Dai hoa don khong du de phat hanh theo lo gui.";
                                    break;
                                case 7:
                                    errMsg = "User name khong phu hop, khong tim thay company tuong ung cho user.";
                                    break;
                                case 10:
                                    errMsg = "Lo co so hoa don vuot qua so luong cho phep (5000 hoa don).";
                                    break;
                                case 13:
                                    errMsg = "FKey tao hoa don bi trung.";
                                    break;
                                case 22:
                                    errMsg = "Loi ngay giao dịch lon hon ngay ky so hoa don.";
                                    break;
                            }
                            // The default error update sets U4=3 and i11 'EINVERROR'; the branches
                            // below may replace it.
                            sqlUpdateFlag = "Update " + TrTab + " Set U4=3, i11='EINVERROR', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + ", i8=" + (EInvVer == EinvVersion.TT78 ? "-1" : "null") + " Where I=" + invkey;
                            // For 13 and 5 the invoice may already exist, so it is looked up by
                            // invkey_h. If a number is found, the error update is replaced by the
                            // same success-style update used for an "OK" reply.
                            if (errorCode == 13 || errorCode == 5)
                            {
                                String funcName = "listInvByCusFkey";
                                string param = string.Format("<key>{0}</key><userName>{1}</userName><userPass>{2}</userPass>", invkey_h, usrN, usrP);
                                string respXML2 = VALLENEX.Utilities.WebUtils.CallWebService(ref urllistInvByCusFkey, ref xmlns, ref funcName, ref param, timeOut, ref errMsg);
                                // At most the first 100 characters of the lookup reply are logged.
                                sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Tra cứu hoá đơn:[{respXML2.Substring(0, Math.Min(respXML2.Length, 100))}]\r\n");
                                if (!string.IsNullOrEmpty(respXML2))
                                {
                                    // The reply is HTML-decoded so that ExtractToken can find the
                                    // publishDate, serial, invNum and StatusTax values.
                                    respXML2 = System.Web.HttpUtility.HtmlDecode(respXML2);
                                    string codeResp = respXML2;
                                    int idx = respXML2.IndexOf(":");
                                    if (idx > 0)
                                    {
                                        // The parsed text stops one character before the ':', e.g.
                                        // "ERR:5" yields "ER"; a failed TryParse sets errorCode to
                                        // 0.
                                        int.TryParse(respXML2.Substring(0, idx - 1), out errorCode);
                                    }
                                    // Any reply not starting with "ERR" is read as invoice data.
                                    if (codeResp.Substring(0, 3) != "ERR")
                                    {
                                        string ngayky = VALLENEX.Utilities.WebUtils.ExtractToken(respXML2, "publishDate");
                                        string publishday = VALLENEX.Utilities.WebUtils.NORVOVANDate2AyDate(ref ngayky);
                                        string serial = VALLENEX.Utilities.WebUtils.ExtractToken(respXML2, "serial");
                                        string invNumber = (EInvVer == EinvVersion.TT32 ? VALLENEX.Utilities.WebUtils.EInvNumber(VALLENEX.Utilities.WebUtils.ExtractToken(respXML2, "invNum"), einvLength) : VALLENEX.Utilities.WebUtils.ExtractToken(respXML2, "invNum"));
                                        long ay_date = VALLENEX.Utilities.WebUtils.DateParse(ref publishday);
                                        string statustax = VALLENEX.Utilities.WebUtils.ExtractToken(respXML2, "StatusTax");
                                        if (!string.IsNullOrEmpty(invNumber))
                                        {
                                            // A numeric StatusTax goes into i8 under TT78, e.g.
                                            // "2" gives i8=2, while a non-numeric value gives
                                            // i8=null.
                                            string taxState = long.TryParse(statustax, out long taxStateNum) ? taxStateNum.ToString() : "null";
                                            sqlUpdateFlag = "Update " + TrTab + " Set U4=0, i11=N'" + SqlText(serial) + "|" + SqlText(CurrInvPattern) + "', i12=N'" + SqlText(invNumber) + "', i5=" + ay_date.ToString() + ", i8=" + (EInvVer == EinvVersion.TT78 ? taxState : "null") + ", i9=" + (EInvVer == EinvVersion.TT78 ? "1" : "null") + " Where I In (" + invkey + ")";
                                        }
                                        else
                                        {
                                            // The lookup answered but no invNum was found, so the
                                            // error update from above stays.
                                            errorCode = 999;
                                            errMsg = "E-Invoice không tạo được số hóa đơn!";
                                        }
                                    }
                                    else if (codeResp == "ERR:")
                                    {
                                        // A bare "ERR:" reply is reported as 400; any other ERR
                                        // reply takes the number after its first ':'.
                                        errorCode = 400;
                                    }
                                    else
                                    {
                                        int.TryParse(respXML2.Split(':')[1], out errorCode);
                                    }
                                }
                                else
                                {
                                    // An empty lookup reply is reported as 1000 and the default
                                    // error update stays.
                                    errorCode = 1000;
                                    errMsg = "Yêu cầu quá hạn xử lý!";
                                }
                            }
                            else if (errorCode == 21 || errorCode == 20)
                            {
                                // Codes 20 and 21 write the same error update. The message then
                                // depends on whether the Ext series was already in use or no
                                // backup pattern, series and id are configured; otherwise errMsg
                                // stays as it was.
                                sqlUpdateFlag = "Update " + TrTab + " Set U4=3, i11='EINVERROR', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + ", i8=" + (EInvVer == EinvVersion.TT78 ? "-1" : "null") + " Where I=" + invkey;
                                if (extInv)
                                {
                                    errMsg = "Hết dải xử lý sự cố khi phát hành lại hóa đơn. Thông báo VPCTY.";
                                }
                                else if (string.IsNullOrEmpty(BkpPattern) || string.IsNullOrEmpty(BkpSeri) || BkpSeriId == -1)
                                {
                                    errMsg = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                }
                            }
                            else if (errorCode == 22)
                            {
                                // Code 22 stores U4=22 instead of 3.
                                errMsg = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn.";
                                sqlUpdateFlag = "Update " + TrTab + " Set U4=22, i11='EINVERROR', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + ", i8=" + (EInvVer == EinvVersion.TT78 ? "-1" : "null") + " Where I=" + invkey;
                            }
                            else
                            {
                                // Because the switch above already filled errMsg for its listed
                                // codes, GetErrMsg only fills unlisted codes that came back
                                // without error text.
                                errMsg = string.IsNullOrEmpty(errMsg) ? VALLENEX.Utilities.WebUtils.GetErrMsg(errorCode) : errMsg;
                            }
                        }
                    }
                    else
                    {
                        sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Khong co du lieu truy van tra ve\r\n");
                        // An empty reply after all retries stores the N value (pn) in i12 along
                        // with the error marker, and the failure is reported as 38.
                        sqlUpdateFlag = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(pn) + "', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + ", i8=" + (EInvVer == EinvVersion.TT78 ? "-1" : "null") + " Where I In (" + invkey + ")";
                        errMsg = "Khong nhan duoc phan hoi tu E-Invoice server.";
                        errorCode = 38;
                    }
                }

                // Runs after every stage outcome with whichever sqlUpdateFlag was set last. A
                // non-numeric batch throws at Int64.Parse and is caught below like a failed
                // update.
                try
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Update nguoc vao chung tu goc\r\n");
                    bool bEG = true;
                    string errCode = "", errDesc = "";
                    string switchData = "U";
                    long C = Int64.Parse(batch);
                    // The batch number and the "U" switch go with the statement; every argument is
                    // passed by reference, as SQLExec requires.
                    JALBEZA.databasesys.SQLExec(ref recordset, ref sqlUpdateFlag, ref bEG, ref errCode, ref errDesc, ref TrTab, ref C, ref switchData);
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Update vao chung tu goc thanh cong\r\n");
                }
                catch (Exception updCFerr)
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Loi khi update vao chung tu goc\r\n{updCFerr?.ToString()}\r\n");
                    // The 0 reaches the caller as the fifth returned field.
                    inc7update = 0;
                }

                try
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Tao ban ghi log vao EInvLog\r\n");
                    // The remark joins res and errorCode with no separator, then "|" and errMsg
                    // cut to 150 characters, e.g. "ERRH38|Khong nhan...". The sqlUpdateFlag
                    // variable is reused to hold this INSERT.
                    sqlUpdateFlag = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + batch + "," +
                    errorCode.ToString() + "," + JALBEZA.localsetting.SQLgetDate().ToString() + ", N'" + SqlText(res + errorCode.ToString() + "|" + (errMsg.Length > 150 ? errMsg.Substring(0, 150) : errMsg)) + "' ,2," + COMPANYC
                    + "," + POS + ",'I'," + SysU + "," + JALBEZA.localsetting.SQLgetDate().ToString() + ")";
                    bool bEG = true;
                    string errCode = "", errDesc = "";
                    string switchData = "I";
                    string Name = "EINVLog";
                    // The EINVLog insert passes C=-1 and the "I" switch instead of a batch number.
                    long C = -1;
                    JALBEZA.databasesys.SQLExec(ref recordset, ref sqlUpdateFlag, ref bEG, ref errCode, ref errDesc, ref Name, ref C, ref switchData);
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Ghi log thanh cong vao EInv\r\n");
                }
                catch (Exception insEinvLogerr)
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Loi khi ghi log vao EInvLog\r\n{insEinvLogerr?.ToString()}\r\n");
                    // The 0 reaches the caller as the sixth returned field.
                    isrecreate = 0;
                }
            }
            catch (Exception errx)
            {
                // Reached by exceptions the stages do not catch themselves, such as a malformed
                // "OK" reply or a failing lookup. It replaces any earlier update, and no EINVLog
                // row is written on this path.
                errorCode = 39;
                errMsg = "Phat sinh loi khac";
                sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Loi phat sinh khac trong qua trinh xy ly HDDT\r\n{errx?.ToString()}\r\n");
                try
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Update nguoc vao chung tu goc\r\n");
                    bool bEG = true;
                    string errCode = "", errDesc = "";
                    string switchData = "U";
                    long C = Int64.Parse(batch);
                    // Unlike the other error updates this one sets i9 but not i8.
                    sqlUpdateFlag = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(pn) + "', i9 = " + (EInvVer == EinvVersion.TT78 ? "1" : "null") + " Where I In (" + invkey + ")";
                    JALBEZA.databasesys.SQLExec(ref recordset, ref sqlUpdateFlag, ref bEG, ref errCode, ref errDesc, ref TrTab, ref C, ref switchData);
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Update vao chung tu goc thanh cong\r\n");
                }
                catch (Exception updCFerr)
                {
                    sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Loi khi update vao chung tu goc\r\n{updCFerr?.ToString()}\r\n");
                    inc7update = 0;
                }
            }
            finally
            {
                // Ensures the shared recordset is closed even if the 39 handler's own write-back
                // threw.
                if (recordset.State != 0)
                    recordset.Close();
            }

            // The same values that form the returned string are logged here.
            sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Soat lai - ErrCode:{errorCode}, ErrMsg:{errMsg}  \r\n");
            sbLog.Append($"{DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ")}Chuoi tra ve tu tao HDDT: {res}|{errorCode}|{errMsg}|{invkey_h}|{inc7update}|{isrecreate}|{einv_uchk}  \r\n");
            // einv_uchk is appended unchanged as the last field.
            return res + "|" + errorCode + "|" + errMsg + "|" + invkey_h + "|" + inc7update + "|" + isrecreate + "|" + einv_uchk;
        }

        /// <summary>
        /// Doubles single quotes for the N'...' literals and turns null into "", e.g. "a'b" becomes
        /// "a''b".
        /// </summary>
        private static string SqlText(string value)
        {
            return (value ?? "").Replace("'", "''");
        }
    }
}
