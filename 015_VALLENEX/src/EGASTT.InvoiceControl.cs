/*
 * Decides whether an e-invoice may be issued for a transaction identified by a vehicle plate, and
 * appends coded messages ("CODE^text") explaining a block or a warning. Control applies only to
 * transaction codes listed in a system parameter, with a plate and vehicleType "1". It reads the
 * limits from sysparams, the plate's fuel-type rule and its invoice-count rule, then checks this
 * transaction's products and the plate's other invoices at the same POS in time windows around
 * trDate. Every query runs on the caller's Recordset, opened and closed in turn.
 */
using ADODB;
using System;
using System.Collections.Generic;
using System.Globalization;
using VALLENEX.Utilities;
using JALBEZA;
using VALLENEX.Model;
using System.Linq;

namespace VALLENEX
{
    public partial class EGASTT
    {              
        /// <summary>
        /// Returns true when no check applies or nothing blocks. Returns false on a block, on
        /// missing or non-numeric limit parameters (msg is then set rather than appended to), or on
        /// any exception.
        /// </summary>
        public bool CheckInvoiceControl(ref ADODB.Recordset recordSet, string posId, string TrTab,
             string TCode, string lstPrdIdStr, long trDate,
            string taxCode, string vehicleNo, string vehicleRegColor,
            ref string msg, string vehicleType = "1")
        {
            try
            {
                // Holds the block hours and the window bounds computed below, in the same long
                // time units as trDate; its predicates pick the times used for the extra windows.
                VehicleCheckContext p = new VehicleCheckContext();
                //B1: Check xem có thuộc thuộc đối tượng cần kiểm tra hoá đơn H/B/X bằng các thuộc tính đầu vào
                //B1.1: Get tham số VEHICLE_CHECK_TRANS_LIST
                string VEHICLE_CHECK_TRANS_LIST = Utils.getSQLValDefault(recordSet, "select sysvalue from MD.sysparams where C='VEHICLE_CHECK_TRANS_LIST'");
                // Read as text, so a value that is not a whole number fails the TryParse checks
                // below.
                string VEHICLE_BLOCK_TIME = Utils.getSQLValDefault(recordSet, "select sysvalue from MD.sysparams where C='VEHICLE_BLOCK_TIME'");
                string VEHICLE_PGRP_BLOCK_TIME = Utils.getSQLValDefault(recordSet, "select sysvalue from MD.sysparams where C='VEHICLE_PGRP_BLOCK_TIME'");
                string VEHICLE_MAX_TRANS = Utils.getSQLValDefault(recordSet, "select sysvalue from MD.sysparams where C='VEHICLE_MAX_TRANS'");
                string VEHICLE_MIN_TRANS = Utils.getSQLValDefault(recordSet, "select sysvalue from MD.sysparams where C='VEHICLE_MIN_TRANS'");
                // -1 means the plate has no fuel-type rule. 1 and 2 restrict the product group,
                // and 3 turns off the group check further down.
                int inputRuleProductGrp = -1;
                int InvoiceCheckRange;
                int InvoiceWarningRange;
                string inputRuleProductGrpText = "";
                bool getInvoiceRules = false;

                // Appending a comma to both sides lets the last list entry match too: with list
                // "A1,B2" and TCode "B2", "A1,B2," contains "B2,". A code not found skips every
                // check and returns true.
                if ((VEHICLE_CHECK_TRANS_LIST + ",").Contains(TCode + ","))
                {
                    if (!string.IsNullOrEmpty(vehicleNo) && vehicleType == "1")
                    {
                        // All four limits must parse. The count limits start as VEHICLE_MAX_TRANS
                        // and VEHICLE_MIN_TRANS, which a plate-specific rule may replace.
                        if (Int32.TryParse(VEHICLE_BLOCK_TIME, out p.vehicleBlockTime) &&
                            Int32.TryParse(VEHICLE_MAX_TRANS, out InvoiceCheckRange) &&
                            Int32.TryParse(VEHICLE_MIN_TRANS, out InvoiceWarningRange) &&
                            Int32.TryParse(VEHICLE_PGRP_BLOCK_TIME, out p.vehiclegPGrpBlockTime))
                        {
                            //Get nhóm của hàng hoá
                            recordSet.Open(string.Format(@"Select Distinct G1.C From v_Pa P1 Inner Join v_Pgrp G1 On P1.Grp1=G1.I And P1.I In ({0}) Inner Join MD.PTOP T1 ON G1.Parent=T1.I Where T1.C='11'",
                                lstPrdIdStr));
                            // Only the first group code returned is kept; it is handed to
                            // collectTranByGroup later.
                            if (!recordSet.EOF) { inputRuleProductGrpText = Utils.StrNull(recordSet.Fields["C"].Value); }
                            // Each query closes the recordset before the next Open, since an open
                            // ADODB Recordset cannot be opened again.
                            if (recordSet.State != 0) recordSet.Close();

                            //B1.2: Check các rule Fuel Type - Vehicle
                            recordSet.Open(string.Format(@"Select PGroupCheckRange, FuelType From MD.UTransRules Where VehicleNo='{0}' And FormatColor {1}",
                            EscapeSql(vehicleNo), (string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL" : string.Format("='{0}'", EscapeSql(vehicleRegColor)))));
                            // FuelType comes from the first rule row for this plate and colour; an
                            // empty colour matches rows whose FormatColor is NULL.
                            if (!recordSet.EOF) { inputRuleProductGrp = Utils.CIntNull(recordSet.Fields["FuelType"].Value); }
                            if (recordSet.State != 0) recordSet.Close();

                            //B1.3: Check các rule số transactions Vehicle - Cashier - giờ  trong VEHICLE_BLOCK_TIME giờ
                            recordSet.Open(string.Format(@"Select InvoiceCheckRange, InvoiceWarningRange, InvoiceBlockRange From TaxcodeRules Where VehicleNo='{0}' And Taxcode='{1}' And FormatColor {2} Union All
                                                Select InvoiceCheckRange, InvoiceWarningRange, InvoiceBlockRange From TaxcodeRules Where VehicleNo='{0}' And Taxcode is null And FormatColor {2} Union All
                                                Select InvoiceCheckRange, InvoiceWarningRange, InvoiceBlockRange From MD.TaxcodeRules Where VehicleNo='{0}' And Taxcode='{1}' And FormatColor {2} Union All
                                                Select InvoiceCheckRange, InvoiceWarningRange, InvoiceBlockRange From MD.TaxcodeRules Where VehicleNo='{0}' And Taxcode is null And FormatColor {2}",
                            EscapeSql(vehicleNo), EscapeSql(taxCode),
                            (string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL" : string.Format("='{0}'", EscapeSql(vehicleRegColor)))));
                            // Only the first row of the union is read. The unprefixed table is
                            // listed before MD, and within each the exact tax code comes before
                            // the NULL-tax-code row.
                            if (!recordSet.EOF)
                            {
                                // The maximum comes from the InvoiceBlockRange column, not
                                // InvoiceCheckRange. getInvoiceRules then makes the tax code part
                                // of the counts and adds the configuration marker to the messages.
                                InvoiceCheckRange = Utils.CIntNull(recordSet.Fields["InvoiceBlockRange"].Value);
                                InvoiceWarningRange = Utils.CIntNull(recordSet.Fields["InvoiceWarningRange"].Value);
                                getInvoiceRules = true;
                            }
                            if (recordSet.State != 0) recordSet.Close();
                            //B2: Check
                            string veihicleCheckStartTimeStr, veihicleCheckEndTimeStr, veihicleCheckOverTimeStr;
                            string veihiclePGrpCheckStartTimeStr, veihiclePGrpCheckOverTimeStr;
                            bool IsWarningOrBlock = false;
                            DateTime dt;
                       
                            // trDate goes through its local date-time text parsed to the minute,
                            // so seconds are dropped. With vehicleBlockTime 24, the check window
                            // runs from trDate minus 24 h to trDate, and the over window from
                            // trDate to trDate plus 24 h. The product-group windows are built the
                            // same way from vehiclegPGrpBlockTime.
                            dt = DateTime.ParseExact(localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);
                            dt = dt.AddHours(-1 * p.vehicleBlockTime);
                            veihicleCheckStartTimeStr = dt.ToString("d/M/yyyy HH:mm:ss");
                            dt = DateTime.ParseExact(localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);
                            dt = dt.AddHours(p.vehicleBlockTime);
                            veihicleCheckOverTimeStr = dt.ToString("d/M/yyyy HH:mm:ss");
                            // The end of the check window is the exact trDate, not the
                            // minute-rounded value.
                            p.veihicleCheckEndTime = trDate;
                            p.veihicleCheckStartTime = localsetting.DateTimeParse(ref veihicleCheckStartTimeStr);
                            p.veihicleCheckOverTime = localsetting.DateTimeParse(ref veihicleCheckOverTimeStr);
                            dt = DateTime.ParseExact(localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);
                            dt = dt.AddHours(-1 * p.vehiclegPGrpBlockTime);
                            veihiclePGrpCheckStartTimeStr = dt.ToString("d/M/yyyy HH:mm:ss");
                            dt = DateTime.ParseExact(localsetting.DateTimeStrVN(trDate), "d/M/yyyy H:m", CultureInfo.InvariantCulture);
                            dt = dt.AddHours(p.vehiclegPGrpBlockTime);
                            veihiclePGrpCheckOverTimeStr = dt.ToString("d/M/yyyy HH:mm:ss");
                            p.veihiclePGrpCheckStartTime = localsetting.DateTimeParse(ref veihiclePGrpCheckStartTimeStr);
                            p.veihiclePGrpCheckOverTime = localsetting.DateTimeParse(ref veihiclePGrpCheckOverTimeStr);

                            #region B2.1 Nhiều nhóm của mặt hàng trong cùng 1 giao dịch
                            if (!IsWarningOrBlock)
                            {
                                if (!string.IsNullOrEmpty(lstPrdIdStr) && (inputRuleProductGrp == -1))
                                {
                                    // Runs only when the plate has no fuel-type rule. The HAVING
                                    // clause returns a row only when the products span more than
                                    // one group under parent code '11', and that blocks.
                                    recordSet.Open(string.Format(@"Select Count(Distinct G.C) From v_Pa P Inner Join v_Pgrp G On P.Grp1=G.I Inner Join MD.PTOP T ON G.Parent=T.I Where T.C='11' And P.I In ({0}) Having Count(Distinct G.C) > 1", lstPrdIdStr));
                                    if (!recordSet.EOF)
                                    {
                                        msg += "INVOICE_MULTIPLE_PRODUCT_GROUP^Hệ thống chặn phát hành HDDT: Chỉ cho phép phát hành hóa đơn có mặt hàng thuộc cùng nhóm Xăng hoặc Dầu đối với Nhận dạng = Biển số xe;";
                                        IsWarningOrBlock = true;
                                    }
                                    if (recordSet.State != 0) recordSet.Close();
                                }
                            }
                            #endregion

                            #region B2.2 Có rule loại nhóm của Vehicle thì phải check việc mua hàng theo rule này trước

                            if (!IsWarningOrBlock)
                            {
                                if (inputRuleProductGrp == 1 || inputRuleProductGrp == 2) //1 Xang, 2 Dầu
                                {
                                    // Rule 1 flags any product whose group code is not '0201', and
                                    // rule 2 any whose code is '0201'. One such product blocks the
                                    // invoice, and the message names the plate.
                                    recordSet.Open(string.Format(@"Select Distinct G.C From v_Pa P Inner Join v_Pgrp G On P.Grp1=G.I Inner Join MD.PTOP T ON G.Parent=T.I Where T.C='11' And P.I In ({0}) And G.C {1} '0201'",
                                            lstPrdIdStr, (inputRuleProductGrp == 1 ? "<>" : "=")));
                                    if (!recordSet.EOF)
                                    {
                                        msg += "INVOICE_NOT_IN_PRODUCT_GROUP^Hệ thống chặn phát hành HDDT (Theo cấu hình KSHĐ): Chỉ cho phép phát hành hóa đơn có mặt hàng thuộc nhóm " + (inputRuleProductGrp == 1 ? "Xăng" : "Dầu") + " cho Biển số xe = [" +
                                            vehicleNo + "]";
                                        IsWarningOrBlock = true;
                                    }
                                    if (recordSet.State != 0) recordSet.Close();
                                }
                            }
                            #endregion

                            #region Get tất cả tran cùng format người này đã mua trong khoảng thời gian
                            if (!IsWarningOrBlock)
                            {
                                List<ETran> lETran = new List<ETran>();
                                // Loads the plate's finished invoices at this POS with the same
                                // colour and tax code (empty matched as NULL), over a span
                                // covering both the count windows and the group windows.
                                // CustomerCode receives the product group code G.C, Sequence and
                                // TransactionDate the time D, and CustomerName the N column.
                                recordSet.Open(string.Format(@"SELECT E3.B, E3.D, G.C, E3.N, E3.I14 Tax
                             FROM {0} E3
                             INNER JOIN {1} E2 ON E3.B = E2.B
                             AND E3.ET = 3 AND E3.Fin = 1
                             AND E3.DstId = {2}
                             AND E3.D > 1741132799
                             AND E3.D BETWEEN {3} AND {4}
                             AND E2.E = 7201 AND E2.i10 = 1
                             AND E2.i11 = '{5}'
                             AND E2.i13 {6}
                             AND E3.i14 {7}
                             INNER JOIN {8} E1 ON E3.B = E1.B And E1.ET = 1
                             INNER JOIN v_Pa P ON P.I = E1.WaterId
                             INNER JOIN v_Pgrp G ON P.Grp1 = G.I
                             INNER JOIN MD.PTOP T ON G.PARENT = T.I AND T.C = '11'", TrTab, TrTab, posId, Math.Min(p.veihicleCheckStartTime, p.veihiclePGrpCheckStartTime),
                                    Math.Max(p.veihicleCheckOverTime, p.veihiclePGrpCheckOverTime), EscapeSql(vehicleNo), string.IsNullOrEmpty(vehicleRegColor) ? " IS NULL " : string.Format("='{0}'", EscapeSql(vehicleRegColor)),
                                    string.IsNullOrEmpty(taxCode) ? " IS NULL " : string.Format("='{0}'", EscapeSql(taxCode)), TrTab));
                                while (!recordSet.EOF)
                                {
                                    lETran.Add(new ETran()
                                    {
                                        BranchCode = Utils.StrNull(recordSet.Fields["B"].Value),                                        
                                        Sequence = Utils.CLngNull(recordSet.Fields["D"].Value),
                                        TransactionDate = DateTime.ParseExact(localsetting.DateTimeStrVN(Utils.CLngNull(recordSet.Fields["D"].Value)), "d/M/yyyy H:m",
                                            CultureInfo.InvariantCulture),
                                        CustomerCode = Utils.StrNull(recordSet.Fields["C"].Value),                                        
                                        CustomerName = Utils.StrNull(recordSet.Fields["N"].Value),
                                        TaxCode = Utils.StrNull(recordSet.Fields["Tax"].Value)
                                    });
                                    recordSet.MoveNext();
                                }
                                if (recordSet.State != 0) recordSet.Close();
                                // Keeps one entry per group code and time, so a transaction with
                                // several products of one group counts once; entries are ordered
                                // by time.
                                lETran = lETran.GroupBy(x => new { x.CustomerCode, x.Sequence, x.CustomerName, x.TaxCode, x.TransactionDate }).Select(g => g.First()).OrderBy(g => g.Sequence).ThenBy(g => g.TaxCode).ToList();
                                List<string> lstHDlmit = new List<string>();
                                List<string> lstHDWarning = new List<string>();
                                List<string> lstPGrpChecked = new List<string>();
                                // The same lists collect hits from the window before trDate and
                                // then the window after it. The tax code is passed only when a
                                // plate-specific rule was found.
                                collectTran(lETran, p.veihicleCheckStartTime, p.veihicleCheckEndTime, InvoiceWarningRange, InvoiceCheckRange, ref lstHDlmit, ref lstHDWarning,
                                    getInvoiceRules ? taxCode : "");
                                collectTran(lETran, p.veihicleCheckEndTime, p.veihicleCheckOverTime, InvoiceWarningRange, InvoiceCheckRange, ref lstHDlmit, ref lstHDWarning,
                                    getInvoiceRules ? taxCode : "");
                                //Những D (unixtime) có rule check
                                List<long> listDCouldEnhance = lETran.Where(p.IsInCheckWindow).Select(x => x.Sequence).Distinct().ToList();
                                // Times in the check window are paired with times in the over
                                // window. Each pair that IsWithinBlockTime accepts becomes another
                                // window, so stretches straddling trDate are counted too.
                                List<long> listD_Right = lETran.Where(p.IsInOverWindow).Select(x => x.Sequence).Distinct().ToList();
                                foreach (var wrongPeroid in listDCouldEnhance.SelectMany(d => listD_Right, (left, right) => new { left, right }).Where(p.IsWithinBlockTime).Select(x => new { left = x.left, right = x.right }))
                                {
                                    collectTran(lETran, wrongPeroid.left, wrongPeroid.right, InvoiceWarningRange, InvoiceCheckRange, ref lstHDlmit, ref lstHDWarning,
                                    getInvoiceRules ? taxCode : "");
                                }
                                //Check thêm hóa đơn của nhóm xăng hoặc nhóm dầu trong khoảng thời gian kiểm tra nhóm
                                if (inputRuleProductGrp != 3)
                                {
                                    // Runs for no rule (-1) and for rules 1 and 2; only rule 3
                                    // skips it. The windows and pairs are built like the count
                                    // windows above, using the group block hours.
                                    collectTranByGroup(lETran, p.veihiclePGrpCheckStartTime, p.veihicleCheckEndTime, inputRuleProductGrp, inputRuleProductGrpText, ref lstPGrpChecked);
                                    collectTranByGroup(lETran, p.veihicleCheckEndTime, p.veihiclePGrpCheckOverTime, inputRuleProductGrp, inputRuleProductGrpText, ref lstPGrpChecked);

                                    List<long> listPGrpD_Could = lETran.Where(p.IsInPGroupCheckWindow).Select(x => x.Sequence).Distinct().ToList();
                                    List<long> listPGrpD_Right = lETran.Where(p.IsInPGroupOverWindow).Select(x => x.Sequence).Distinct().ToList();
                                    foreach (var wrongPeroid in listPGrpD_Could.SelectMany(d => listPGrpD_Right, (left, right) => new { left, right })
                                        .Where(p.IsWithinPGroupBlockTime).Select(x => new { left = x.left, right = x.right }))
                                    {
                                        collectTranByGroup(lETran, wrongPeroid.left, wrongPeroid.right, inputRuleProductGrp, inputRuleProductGrpText, ref lstPGrpChecked);
                                    }
                                }
                                // Only one message is added, in this order: a group hit, then
                                // lstHDWarning, both of which block, then lstHDlmit, which warns
                                // but still lets the method return true.
                                if (lstPGrpChecked.Count > 0)
                                {
                                    // The block time is shown in days by integer division: 72
                                    // hours shows 3, and 36 hours shows 1.
                                    msg += String.Format("MULTIPLE_PRODUCT_GROUP^Hệ thống chặn phát hành HDDT: Trong {0} ngày gần nhất, chỉ cho phép phát hành hóa đơn mặt hàng Xăng hoặc Dầu. BKS [{1}] đã phát hành các hóa đơn sau: [{2}]", p.vehiclegPGrpBlockTime / 24, vehicleNo, string.Join(",", lstPGrpChecked));
                                    IsWarningOrBlock = true;
                                }
                                else if (lstHDWarning.Count > 0)
                                {
                                    msg += String.Format("TOO_MANY_INVOICES_FOR_SAME_VEHICLE^Hệ thống chặn phát hành HDDT {0}: Trong {1} giờ gần nhất, cho phép phát hành tối đa {2} hóa đơn mặt hàng Xăng hoặc Dầu. BKS[{3}] đã phát hành {4} hóa đơn sau: [{5}]", getInvoiceRules ? "(Theo cấu hình KSHĐ)" : "", p.vehicleBlockTime, InvoiceCheckRange, vehicleNo, lstHDWarning.Count, string.Join(",", lstHDWarning));
                                    IsWarningOrBlock = true;
                                }
                                else if (lstHDlmit.Count > 0)
                                {
                                    // IsWarningOrBlock stays false here, so the caller gets true
                                    // with the warning text in msg.
                                    msg += String.Format("WARNING_TO_CONTINUE^Hệ thống cảnh báo {0}: Trong {1} giờ gần nhất, cho phép phát hành tối đa {2} hóa đơn mặt hàng Xăng hoặc Dầu. BKS[{3}] đã phát hành {4} hóa đơn sau: [{5}]", getInvoiceRules ? "(Theo cấu hình KSHĐ)" : "", p.vehicleBlockTime, InvoiceCheckRange, vehicleNo, lstHDlmit.Count, string.Join(",", lstHDlmit));
                                }                             
                            }

                            #endregion
                            // False only when one of the checks above set a block.
                            return !IsWarningOrBlock;
                        }
                        else
                        {
                            // This sets msg rather than appending to it, unlike the other paths.
                            msg = "Chưa khai báo thông số kiểm soát phương tiện";
                            return false;
                        }
                    }
                }

                // Reached for transaction codes outside the list, an empty plate or another
                // vehicleType.
                return true;
            }
            catch (Exception exp)
            {
                // The full exception text is appended, and the invoice is treated as blocked.
                msg += "Lỗi khi check Kiểm soát hoá đơn: " + exp.ToString();
                return false;
            }
        }

        private static string EscapeSql(string value)
        {
            // Doubles single quotes for values placed inside quoted SQL literals, so it's becomes
            // it''s. Null stays null, which string.Format renders as empty.
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
