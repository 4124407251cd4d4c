using System;
using System.Collections.Generic;
using System.Numerics;
using ADODB;
using VALLENEX.Model;
using VALLENEX.Utilities;

namespace ServerManager.Controller
{
    public partial class CMDPumpCompleteRequest
    {
        /// <summary>
        /// The document lines of the pump log txnid (AGAS PumpLOG): its PayLog rows that have no document yet (ZaltalioRef empty),
        /// sold at the money row's price (PayPrice, else the pump's SalePrice). A point row (T 9) keeps its points (CalAmt, else PayAmt),
        /// the money row takes the pump's quantity × price less the points. From the rows: isTH_BHTQ a credit payment (T 5),
        /// trType41x its document type (TrType), isTH_VuotLuongDat the pump gave more than it ordered (PayQty); wpId the shift
        /// (WSId), britetorId (CustCode), puId the plate, cardNumber, tranType the payment kind, prdC and productName, ayTransDate
        /// the pump's start and plxidOfPointCust, from the money row; totalAmount the money paid (PayAmt), actualAmount and
        /// actualQty the sale; isFinish: no row is sent to the loyalty service yet (SendBritetorStatus 1); licenseId the document
        /// of a row that has one. rsZaltalio and rsAgas are not needed.
        /// </summary>
        public static List<PrZaltalio> getListPrZaltalioToCreateVoucher(BigInteger txnid, Recordset rsZaltalio, Recordset rsAgas, Connection connAgas, ref bool isTH_BHTQ, ref string trType41x, ref string wpId, ref string britetorId,
            ref decimal totalAmount, ref decimal actualAmount, ref decimal actualQty, out string licenseId, ref string puId, ref string cardNumber, ref string tranType, ref string prdC, ref string productName,
            out bool isFinish, out long ayTransDate, ref string plxidOfPointCust, ref bool isTH_VuotLuongDat)
        {
            var lines = new List<PrZaltalio>();
            licenseId = "";
            isFinish = true;
            ayTransDate = 0;
            decimal retQty = 0, retAmt = 0, price = 0, points = 0;
            Recordset rs = Utilities.Utils.Execute(connAgas, "Select PayLog.*, COALESCE(PayLog.CalAmt, PayLog.PayAmt) PointAmt, PumpLOG.I LogI, PumpLOG.PumpId LogPumpId, PumpLOG.retAmt, PumpLOG.retQty, PumpLOG.retTime," +
                " PumpLOG.StartTime, PumpLOG.SalePrice, COALESCE(PayLog.ProductId, PumpLOG.ProductI) prdC, P.I prdI, P.N prdN From PumpLOG inner join PayLog on PumpLOG.I = PayLog.TxnId" +
                " Left join P On P.C = COALESCE(PayLog.ProductId, PumpLOG.ProductI) Where PayLog.TxnId = ? Order By PayLog.I", txnid.ToString());
            try
            {
                Func<string, string> S = name => Utils.StrNull(rs.Fields[name].Value);
                Func<string, decimal> D = name => Utils.DecimNull(rs.Fields[name].Value);
                Func<string, long> L = name => long.TryParse(S(name), out long v) ? v : 0;
                for (; !rs.EOF; rs.MoveNext())
                {
                    if (S("SendBritetorStatus") == "1") isFinish = false;
                    if (S("ZaltalioRef") != "")
                    {
                        licenseId = S("ZaltalioRef");
                        continue;
                    }
                    string t = S("T");
                    retQty = D("retQty");
                    retAmt = D("retAmt");
                    lines.Add(new PrZaltalio(S("prdI"), 0, t == "9" ? D("PointAmt") : 0, 0, S("CardHolderName"), t, S("PayRefNo"), S("licenseid"))
                    {
                        productC = S("prdC"), productN = S("prdN"), paylogId = L("I"), LogID = S("LogI"), PumpId = L("LogPumpId"), SalePrice = D("SalePrice"),
                        RetTime = L("retTime"), RetAmt = retAmt, RetQty = retQty, LogTime = L("retTime"), StartTime = L("StartTime"), EndTime = L("retTime"),
                        PumpTranType = L("PumpTranType"), MerchantID = S("MerchantId"), TerminalID = S("Terminalid"), PayRefNo = S("PayRefNo"), SendBRITETORAmt = D("PayAmt"),
                        PayMethod = L("T"), PayInfo = S("PayInfo"), BankCode = S("BankCode"), RemainingAmt = D("RemainingAmount"), PayType = L("PayType"), TimeTran = (int)L("ClientId"),
                        ContractNo = S("var2"), QuotaId = S("var3") == "" ? "0" : S("var3"), custQuotaId = L("CustQuotaId"), creditCustId = L("CreditCust"),
                        BritetorIdType = S("PLXIDType"), TaxNumber = S("TaxNumber"), OrderCode = S("OrderCode"), CardHolderName = S("CardHolderName")
                    });
                    if (t == "9") points += D("PointAmt");
                    else totalAmount += D("PayAmt");
                    if (t == "5")
                    {
                        isTH_BHTQ = true;
                        if (S("TrType") != "") trType41x = S("TrType");
                        isTH_VuotLuongDat = D("PayQty") > 0 && retQty > D("PayQty");
                    }
                    if (t != "9" || tranType == "")
                    {
                        tranType = t;
                        price = D("PayPrice") > 0 ? D("PayPrice") : D("SalePrice");
                        wpId = S("WSId");
                        britetorId = S("CustCode");
                        puId = S("licenseid");
                        cardNumber = S("CardNumber");
                        prdC = S("prdC");
                        productName = S("prdN");
                        ayTransDate = L("StartTime");
                        plxidOfPointCust = S("PLXIDOfPointCust");
                    }
                }
            }
            finally
            {
                if (rs.State != (int)ObjectStateEnum.adStateClosed) rs.Close();
            }
            actualAmount = retQty > 0 && price > 0 ? Math.Round(retQty * price, MidpointRounding.AwayFromZero) : retAmt;
            actualQty = retQty;
            decimal pointQty = 0;
            foreach (PrZaltalio line in lines)
            {
                line.donGia = price;
                if (line.tranType != "9") continue;
                line.soluong = price > 0 ? Math.Round(line.dispamt / price, 3, MidpointRounding.AwayFromZero) : 0;
                pointQty += line.soluong;
            }
            foreach (PrZaltalio line in lines)
            {
                if (line.tranType == "9") continue;
                line.dispamt = actualAmount - points;
                line.soluong = retQty - pointQty;
            }
            return lines;
        }
    }
}
