/*
 * Creates a fuel-sale document for one POS shift and date, passed to the constructor along with
 * the connection and an optional transaction id. createZaltalioTransaction resolves the POS,
 * shift, cashier and customer, and loads the configured entries of the transaction type. It then
 * checks the period, prices and inputs, and fills amounts and tax into the PrZaltalio items in
 * place. It joins insert statements for the header, line, discount, vehicle and sale-log rows into
 * one text for databasesys.TSQLExec. Reads go through OpenQuery, the RS recordset is shared with
 * helpers and closed at the end, and every result is a pipe-delimited string also appended to the
 * caller's log.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using ADODB;
using JALBEZA;
using VALLENEX.Model;
using VALLENEX.Utilities;

namespace VALLENEX
{
    public partial class EGASTT
    {
        /// <summary>The POS code the document is created for.</summary>
        public string POSC;
        /// <summary>The user id of the shift's cashier; the document's and the e-invoice log's SysU.</summary>
        public string Unit = "0";
        /// <summary>
        /// Kept as passed; only the part before the first '-' is looked up as the shift code.
        /// </summary>
        private readonly string wShiftC;
        private readonly Connection conn;
        /// <summary>
        /// Written as the document date D and header i2, and used as the bound for shift, period
        /// and price-validity checks.
        /// </summary>
        private readonly long tranDate;
        /// <summary>
        /// When greater than zero, one SaleLog row per product line links this id to the new batch.
        /// </summary>
        private readonly decimal txnId;
        /// <summary>
        /// Passed by ref to helper checks and to TSQLExec; createZaltalioTransaction closes it in
        /// its finally block.
        /// </summary>
        private Recordset RS;

        /// <summary>wShift is the shift code, optionally followed by "-n"; tranDate is a packed date.</summary>
        public EGASTT(string posC, string wShift, Connection conn, long tranDate, decimal txnId = 0)
        {
            POSC = posC;
            wShiftC = wShift;
            this.conn = conn;
            this.tranDate = tranDate;
            this.txnId = txnId;
            RS = new Recordset { ActiveConnection = conn };
        }

        /// <summary>
        /// One configured entry of the transaction type, read from BOS.T2E joined to its entry,
        /// water class and source class.
        /// </summary>
        private class TranEntry
        {
            public string TT, E, Dir, Fin, SrcClass, WaterClass, AmtSyntax, DisplayAmtSyntax, WaterParamDefs, ParamDefs;
            /// <summary>
            /// Only 3 (header entry) and 1 (product-line entry) are looked for below.
            /// </summary>
            public int ET;
        }

        /// <summary>
        /// Creates the sale document of trType in trTab in one transaction: a header row (ET=3), one
        /// row per product line (ET=1), the vehicle row (E=7201) and a discount row (E=413) per
        /// discounted line, after checking the shift, the accounting period, the tax code, the
        /// prices, the inputs and the invoice control. Returns OKC|batch|number|SysU or ERRC|code|message.
        /// taxOrQHNSCode is "tax code|QHNS code" (either part may be empty); for group 3 it names the
        /// credit customer. Without custId the customer is the one of the loyalty id plxid, if any. phoneAndCCCD is "phone|CCCD".
        /// </summary>
        public string createZaltalioTransaction(string trType, int group, string trTab, List<PrZaltalio> listPrZaltalio, string plxid,
            string taxOrQHNSCode, string cust, string address, string email, StringBuilder sbLog, string tranType, string M = "2",
            long custId = 0, string plxidType = "2", string phoneAndCCCD = "", VehicleInfo VehicleInfo = null, bool isXDS = true)
        {
            // Timestamps each message into sbLog and returns it unchanged, so a result can be
            // logged and returned in one expression.
            Func<string, string> log = s => { sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + s + "\r\n"); return s; };
            // The code is an object so the code string from the period check passes through
            // unchanged.
            Func<object, string, string> err = (code, msg) => log("ERRC|" + code + "|" + msg);
            log("Tạo chứng từ " + trType + " (" + POSC + ", ca " + wShiftC + ", " + localsetting.DateTimeStrVN(tranDate) + ")");
            try
            {
                string posId = Utils.getIdByC("POS", POSC, conn);
                if (posId == "") return err(1, "Không xác định được cửa hàng xăng dầu");

                // A null shift becomes "" and fails the lookup; "12-2" is looked up as "12".
                string wsId = Utils.getIdByC("WShift", (wShiftC ?? "").Split('-')[0], conn);
                string msg = "";
                if (wsId == "") return err(2, "Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.");
                // The shift must be open for tranDate; the reason for a refusal comes back through
                // msg.
                if (!ServiceEINVVNPT.WShiftIsOpening(wsId, RS, tranDate, ref msg)) return err(2, msg);
                Recordset staff = OpenQuery("Select Top 1 U2Staff.U From U2Staff Inner Join WShift On U2Staff.S=WShift.WMan Where WShift.I=?", long.Parse(wsId));
                // Unit is the user linked to the shift's WMan staff, or "0" when there is no row
                // or a null value; it becomes SysU of every inserted row.
                Unit = staff.State != 0 && !staff.EOF && !(staff.Fields[0].Value is DBNull) ? staff.Fields[0].Value.ToString() : "0";

                // "0101|" gives tax code "0101" and empty QHNS; a missing part also leaves qhns
                // empty.
                string[] taxParts = (taxOrQHNSCode ?? "").Split('|');
                string taxCode = taxParts[0].Trim(), qhns = taxParts.Length > 1 ? taxParts[1].Trim() : "";
                // Lookup order: an explicit custId, then the loyalty id, then (outside group 1)
                // the tax code.
                if (custId == 0 && !string.IsNullOrEmpty(plxid)) custId = Utils.getCustIdFromBritetorIdOrTax(plxid, RS);
                // Only group 1 keeps the tax code on the invoice; other groups use it only to find
                // the customer and then clear it, so it is neither format-checked nor written.
                if (group != 1)
                {
                    if (custId == 0 && taxCode != "") custId = Utils.getCustIdFromBritetorIdOrTax(taxCode, RS);
                    taxCode = "";
                }
                if (taxCode != "" && !Utils.CheckMST(taxCode)) return err(3, "Mã số thuế không đúng định dạng!");
                if (qhns != "" && !Utils.CheckQHNS(qhns)) return err(3, "Mã QHNS không đúng định dạng!");
                // Types VOX and 416 also need an address and a customer name.
                if (string.IsNullOrEmpty(address) && (trType == "VOX" || trType == "416")) return err(3, "Địa chỉ trống");
                if (string.IsNullOrEmpty(cust) && (trType == "VOX" || trType == "416")) return err(3, "Tên khách hàng trống");

                var entries = new List<TranEntry>();
                Recordset types = OpenQuery("Select TT.I TT, TTE.C E, T2E.Integration ET, T2E.Dir, T2E.FinVal Fin, S.C SrcClass, W.C WaterClass, " +
                    "Coalesce(TTE.AmtSyntax, 'N,>1,>,>,>,>') AmtSyntax, Coalesce(TTE.DisplayAmtSyntax, 'N,>1,>,>,>,>') DisplayAmtSyntax, " +
                    "Coalesce(TTE.waterparamDefs, '') waterparamDefs, Coalesce(W.ParamDefs, '') ParamDefs From BOS.TT Inner Join BOS.T2E On TT.I=T2E.T " +
                    "Inner Join BOS.TTE On TTE.I=T2E.E Left Join BOS.AY W On W.I=Coalesce(T2E.WaterClass2, TTE.WaterClass) Left Join BOS.AY S On S.I=Coalesce(T2E.SrcClass2, TTE.SrcClass) " +
                    "Where TT.C=? Order By T2E.C", trType);
                // Rows come ordered by T2E.C, so when several entries share an ET the first in
                // that order is used below.
                for (Fields f = types.Fields; !types.EOF; types.MoveNext())
                {
                    entries.Add(new TranEntry
                    {
                        TT = Utils.StrNull(f["TT"].Value), E = Utils.StrNull(f["E"].Value), ET = (int)Utils.CLngNull(f["ET"].Value),
                        Dir = Utils.StrNull(f["Dir"].Value), Fin = Utils.StrNull(f["Fin"].Value), SrcClass = Utils.StrNull(f["SrcClass"].Value), WaterClass = Utils.StrNull(f["WaterClass"].Value),
                        AmtSyntax = Utils.StrNull(f["AmtSyntax"].Value), DisplayAmtSyntax = Utils.StrNull(f["DisplayAmtSyntax"].Value),
                        WaterParamDefs = Utils.StrNull(f["waterparamDefs"].Value), ParamDefs = Utils.StrNull(f["ParamDefs"].Value)
                    });
                }
                TranEntry header = entries.FirstOrDefault(e => e.ET == 3), line = entries.FirstOrDefault(e => e.ET == 1);
                if (header == null || line == null) return err(4, "Chưa khai báo loại giao dịch " + trType);

                string period = OpenFinPeriodCheck(RS, tranDate, posId, trType);
                // A non-empty result is read as code^message with a trailing ';' trimmed:
                // "5^Closed;" returns ERRC|5|Closed.
                if (period != "") return err(period.Split('^')[0], period.Substring(period.IndexOf('^') + 1).TrimEnd(';'));

                string errCode = "";
                foreach (PrZaltalio pr in listPrZaltalio)
                {
                    // Newest PC1 price of the product dated on or before tranDate whose i10 is
                    // null or not earlier than tranDate.
                    Recordset prices = OpenQuery("Select Top 1 I, i1, i3, i4, i7 From TPrice Where T='PC1' And Fin=1 And srcID=-1 And waterID=?" +
                        " And D<=? And (i10 Is Null Or i10>=?) Order By D Desc", long.Parse(pr.productId), tranDate, tranDate);
                    // Lines handled earlier have already been changed in place when this aborts.
                    if (prices.EOF) return err(6, "Không có giá hàng hóa");
                    pr.priceID = Utils.StrNull(prices.Fields["I"].Value);
                    pr.giaTrThue = Utils.DecimNull(prices.Fields["i1"].Value);
                    pr.perVAT = Utils.DecimNull(prices.Fields["i3"].Value);
                    pr.thueBVMT = Utils.DecimNull(prices.Fields["i4"].Value);
                    decimal price = Utils.DecimNull(prices.Fields["i7"].Value);
                    // A caller-supplied unit price overrides the table price and the pre-tax price
                    // is derived from it: donGia 22000, perVAT 0.1, thueBVMT 2000 gives 22000/1.1
                    // - 2000 = 18000.
                    if (pr.donGia != decimal.Zero)
                        pr.giaTrThue = Math.Round(pr.donGia / (1 + pr.perVAT) - pr.thueBVMT, 2, MidpointRounding.AwayFromZero);
                    else
                        pr.donGia = price;
                    // A given amount sets the quantity (3 decimals), which then resets the amount
                    // to whole units: 100000 at 22000 gives 4.545 and back 99990.
                    if (pr.dispamt > decimal.Zero) pr.soluong = Math.Round(pr.dispamt / pr.donGia, 3, MidpointRounding.AwayFromZero);
                    if (pr.soluong > decimal.Zero) pr.dispamt = Math.Round(pr.soluong * pr.donGia, MidpointRounding.AwayFromZero);
                    // Rejects quantities rounding below 0.01, including zero when neither amount
                    // nor quantity was given.
                    if (Math.Round(pr.soluong, 3, MidpointRounding.AwayFromZero) < 0.01m) return err(7, "Số lượng tạo chứng từ < 0.01[" + trType + "]");
                    // Tax is (giaTrThue + thueBVMT) × perVAT × dispamt/donGia: 20000 × 0.1 × 4.545
                    // = 9090, leaving tienHang 90900.
                    pr.tienThue = Math.Round((pr.giaTrThue + pr.thueBVMT) * pr.perVAT * pr.dispamt / pr.donGia, MidpointRounding.AwayFromZero);
                    pr.tienHang = pr.dispamt - pr.tienThue;
                    // Failures accumulate in errCode rather than returning, so every line is
                    // checked before the single code-9 error below.
                    ValidInput("Tiền hàng", line.AmtSyntax, Num(pr.tienHang), ref errCode);
                    ValidInput("Tổng tiền", line.DisplayAmtSyntax, Num(pr.dispamt), ref errCode);
                    if (line.ParamDefs != "" || line.WaterParamDefs != "")
                        ValidInputForI("i6", "Số lượng", line.ParamDefs, line.WaterParamDefs, Num(pr.soluong), ref errCode);
                    // Recomputed only when the caller sent a discount with positive DISP_AMT; the
                    // result replaces pr.Discount.
                    if (pr.Discount != null && pr.Discount.DISP_AMT > 0)
                        pr.Discount = GetDiscountInfo(RS, pr.donGia, tranDate, pr.productId, pr.dispamt, pr.PayMethod, pr.soluong, pr.perVAT, pr.Discount.DiscountValue, pr.Discount.DISP_AMT, sbLog);
                }
                if (errCode != "") return err(9, errCode);

                // Stays 0 without a customer or due date, and is then written as null in header
                // i7.
                long dueDate = 0;
                if (custId > 0)
                {
                    string riskCat, due = getDueDate(custId, trType, tranDate, posId, RS, out riskCat);
                    if (due != "") dueDate = localsetting.DateTimeParse(ref due);
                }

                // The VehicleInfo plate wins, else the first non-empty line plate; the result is
                // upper-cased.
                string plate = (VehicleInfo?.licenseId ?? listPrZaltalio.Select(p => p.licenseId).FirstOrDefault(l => !string.IsNullOrEmpty(l)) ?? "").ToUpper();
                string color = VehicleInfo != null && VehicleInfo.licenseColor != 0 ? ((int)VehicleInfo.licenseColor).ToString() : "";
                // Defaults to 1 when there is no VehicleInfo or its driveType is 0.
                int nhanDang = VehicleInfo != null && VehicleInfo.driveType != 0 ? (int)VehicleInfo.driveType : 1;
                if (plate != "")
                {
                    // The plate is passed by ref to getBSXColor, and its color is used only when
                    // VehicleInfo gave none.
                    string plateColor = getBSXColor(ref RS, posId, ref plate);
                    if (color == "") color = plateColor;
                    msg = "";
                    // Runs only when there is a plate; a false result aborts with code 8, while a
                    // message returned with true is only logged.
                    if (!CheckInvoiceControl(ref RS, posId, trTab, trType, string.Join(",", listPrZaltalio.Select(p => long.Parse(p.productId))), tranDate,
                        taxCode, plate, color, ref msg, nhanDang.ToString()))
                        return err(8, msg);
                    if (msg != "") log(msg);
                }

                // "0901|" gives a phone and an empty CCCD; a missing part is treated as empty
                // below.
                string[] phoneCCCD = (phoneAndCCCD ?? "").Split('|');
                // The ten shared values for B through SysD in column order: posId goes to DstId,
                // and the customer to SrcID or null.
                string common = "[=BATCH], N'" + SqlText(trType) + ".[=RUNNER]', " + tranDate + ", N'" + SqlText(trType) + "', " + header.TT + ", " + posId + ", " +
                    (custId > 0 ? custId.ToString() : "null") + ", " + wsId + ", " + Unit + ", " + localsetting.SQLgetDate();
                // {0} is trTab; "[~@]" fills I, and each row kind appends its own columns after
                // WaterClass.
                const string cols = "Insert into " + "{0}(I, B, N, D, T, TT, DstId, SrcID, WShift, SysU, SysD, E, ET, Dir, Fin, WaterClass, ";
                var sql = new StringBuilder();
                // Only the first line's pay method reaches the header, as null when not positive.
                long payMethod = listPrZaltalio.Select(p => p.PayMethod).FirstOrDefault();
                // Header row: the line totals go to Amt and Dispamt, and argument {13} expands to
                // two values, address to i15 and buyer to i16.
                sql.AppendFormat(cols + "Amt, Dispamt, i2, i4, i7, i13, i14, i15, i16, i17, i18) values([~@]{1}, N'{2}', 3, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15})Œ¿",
                    trTab, common, SqlText(header.E), Sql(header.Dir), Sql(header.Fin), Utils.valOrNull(header.WaterClass),
                    Num(listPrZaltalio.Sum(p => p.tienHang)), Num(listPrZaltalio.Sum(p => p.dispamt)), tranDate, payMethod > 0 ? payMethod.ToString() : "null",
                    dueDate > 0 ? dueDate.ToString() : "null", Utils.valOrNull(cust), Utils.valOrNull(taxCode), Utils.valOrNull(address) + ", " + Utils.valOrNull(VehicleInfo?.buyer),
                    Utils.valOrNull(email), Utils.valOrNull(qhns));
                foreach (PrZaltalio pr in listPrZaltalio)
                {
                    // Line row: WaterID is the product, i1/i3/i4 the pre-tax price, VAT rate and
                    // thueBVMT, i5 the contract, i6 the quantity, i7 the unit price and I8 the
                    // price row.
                    sql.AppendFormat(cols + "SrcClass, WaterID, Amt, Dispamt, i1, i3, i4, i5, i6, i7, I8) values([~@]{1}, N'{2}', 1, {3}, {4}, {5}, {15}, {6}, {7}, {8}, {9}, {10}, {11}, {16}, {12}, {13}, {14})Œ¿",
                        trTab, common, SqlText(line.E), Sql(line.Dir), Sql(line.Fin), Utils.valOrNull(line.WaterClass), long.Parse(pr.productId),
                        Num(pr.tienHang), Num(pr.dispamt), Num(pr.giaTrThue), Num(pr.perVAT), Num(pr.thueBVMT), Num(pr.soluong), Num(pr.donGia), long.Parse(pr.priceID),
                        Utils.valOrNull(line.SrcClass), Utils.valOrNull(pr.ContractNo));
                    // Written when the discount AMT is positive, with Dir -1, the line entry's Fin
                    // and WaterClass, and the line's VAT rate in i3.
                    if (pr.Discount != null && pr.Discount.AMT > 0)
                        sql.AppendFormat(cols + "Amt, Dispamt, i3, I11) values([~@]{1}, N'413', 0, -1, {2}, {3}, {4}, {5}, {6}, {7})Œ¿",
                            trTab, common, Sql(line.Fin), Utils.valOrNull(line.WaterClass), Num(pr.Discount.AMT), Num(pr.Discount.DISP_AMT), Num(pr.perVAT),
                            Utils.valOrNull(pr.Discount.DiscountEventName));
                }
                // Written when a plate or VehicleInfo exists, even with an empty plate: i9 subject
                // type, i10 nhanDang, i11 plate, i13 color, i16 phone, i17 CCCD.
                if (plate != "" || VehicleInfo != null)
                    sql.AppendFormat(cols + "i9, i10, i11, i13, i16, i17) values([~@]{1}, N'7201', 0, 0, {2}, null, {3}, {4}, {5}, {6}, {7}, {8})Œ¿",
                        trTab, common, Sql(header.Fin), VehicleInfo != null && VehicleInfo.subjectType != 0 ? ((int)VehicleInfo.subjectType).ToString() : "null",
                        nhanDang, Utils.valOrNull(plate), Utils.valOrNull(color), Utils.valOrNull(phoneCCCD[0]), Utils.valOrNull(phoneCCCD.Length > 1 ? phoneCCCD[1] : ""));
                // One SaleLog row per line with Module 3, each taking its id from getSeqSaleLog
                // while the text is built.
                if (txnId > 0)
                    foreach (PrZaltalio pr in listPrZaltalio)
                        sql.Append("Insert into SaleLog(I, TxnId, ZaltalioRefId, TrType, PayMethod, Module) values(" + Utils.getSeqSaleLog(ref RS) + ", " + Num(txnId) +
                            ", [=BATCH], N'" + SqlText(trType) + "', " + pr.PayMethod + ", 3)Œ¿");

                // All statements go to TSQLExec as one text; batch and runner come back by ref and
                // form OKC|batch|trType.runner|Unit.
                string statements = sql.ToString(), op = "I", rollBackSql = "", runnerSeq = "TRX_" + trType;
                bool needRollback = true;
                long batch = 0, runner = 0;
                Connection c = conn;
                string result = databasesys.TSQLExec(ref c, ref RS, ref statements, ref needRollback, ref trTab, ref op, ref rollBackSql, ref batch, ref runner, ref runnerSeq);
                // Any non-empty result is a failure whose detail goes only to the log; the caller
                // gets code 10.
                if (result != "")
                {
                    log(result);
                    return err(10, "Lỗi ghi chứng từ");
                }
                return log("OKC|" + batch + "|" + trType + "." + runner + "|" + Unit);
            }
            catch (Exception ex)
            {
                log(ex.ToString());
                // Pipes in the message become '/', so it cannot add fields to ERRC|99|message.
                return err(99, "Lỗi tạo chứng từ: " + ex.Message.Replace("|", "/"));
            }
            finally
            {
                // Runs on every exit, including the early error returns.
                if (RS.State != 0) RS.Close();
            }
        }

        /// <summary>Runs sql on the document's connection with its "?" markers bound to values in order.</summary>
        private Recordset OpenQuery(string sql, params object[] values)
        {
            // Every value, numeric or not, is bound as a wide-char input parameter in the order of
            // the ? markers.
            var cmd = new Command { ActiveConnection = conn, CommandType = CommandTypeEnum.adCmdText, CommandText = sql };
            foreach (object v in values)
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 0, v));
            // Type.Missing for the Parameters argument makes Execute use the parameters appended
            // above.
            object none = Type.Missing;
            return cmd.Execute(out _, ref none);
        }

        /// <summary>
        /// Invariant culture keeps '.' as the decimal separator in SQL text, e.g. "1.5" and never
        /// "1,5".
        /// </summary>
        private static string Num(decimal d) => d.ToString(CultureInfo.InvariantCulture);

        /// <summary>
        /// Empty gives SQL null; other text must parse as a long, or the exception reaches the
        /// outer handler as code 99.
        /// </summary>
        private static string Sql(string number) => string.IsNullOrEmpty(number) ? "null" : long.Parse(number).ToString();
    }
}
