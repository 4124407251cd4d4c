/*
 * Splits a VAT-inclusive discount amount into its pre-VAT part and uses a caller-supplied ADO
 * recordset to look up the active product discount rule that yields the given discount value,
 * returning both in a Discount model. The query text is appended to the caller's log before it
 * runs. The recordset is closed afterwards whether or not the lookup succeeds. If no rule matches,
 * the model still carries the amounts but no event name, remarks or product name.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Text;
using System.Web;
using VALLENEX;

namespace VALLENEX
{
    public partial class EGASTT
    {
        public VALLENEX.Model.Discount GetDiscountInfo(ADODB.Recordset RS, decimal priceVal, Int64 priceDate, string water,
            decimal dispAmtVal, Int64 PayMethod, decimal payQty, decimal perVAT, decimal discountValue, decimal discountAmt, StringBuilder sbLog)
        {
            #region Tính lại chiết khấu sau thuế
            decimal DispAmtZeroVAT = discountAmt;
            // The VAT share is taken out of the gross amount. For example, discountAmt 11000 with
            // perVAT 0.1 gives a VAT part of 11000/1.1*0.1 = 1000 after rounding, so AMT becomes
            // 10000.
            decimal DispAmtZeroVATNoIVAmt = DispAmtZeroVAT - Math.Round((DispAmtZeroVAT / (1 + (decimal)perVAT)) * (decimal)perVAT, MidpointRounding.AwayFromZero);
            #endregion

            VALLENEX.Model.Discount xDiscount = new VALLENEX.Model.Discount();
            xDiscount.DiscountValue = discountValue;
            xDiscount.AMT = DispAmtZeroVATNoIVAmt;
            xDiscount.DISP_AMT = DispAmtZeroVAT;

            // Single quotes are doubled so the product value stays one quoted SQL literal.
            string safeWater = (water ?? "").Replace("'", "''");

            #region Query lấy thông tin chiết khấu
            // When DiscountTriggers is 1, payQty is checked against MinVal..MaxVal, otherwise
            // dispAmtVal is. A type 1 rule's DiscountValue is compared directly. Otherwise it is a
            // percentage of priceVal, rounded: priceVal 20000 with DiscountValue 2 gives 400,
            // which must equal discountValue.
            string QryDiscount = " " +
                            "SELECT  PD.DiscountTriggers, PD.DiscountType, DE.C AS DiscountEventCode, DE.N AS DiscountEventName, PD.CalcMethod, P.N PrName " +
                            " FROM MD.DiscountEvent DE " +
                            " INNER JOIN MD.ProductDiscount PD ON DE.I=PD.DiscountEvent " +
                            " INNER JOIN MD.P ON PD.P=P.I " +
                            " WHERE DE.Target=2 And DE.Status=1 AND PD.Status=1 " +
                            " AND " + priceDate + " BETWEEN DE.EffDate AND DE.ExpDate " +
                            " AND PD.P='" + safeWater + "' AND PD.PayMethod= '" + PayMethod + "' " +
                            " AND (CASE PD.DiscountTriggers WHEN 1 THEN " + payQty + " ELSE " + dispAmtVal + " END) " +
                            " BETWEEN PD.MinVal AND PD.MaxVal " +
                            " AND CASE WHEN PD.DiscountType=1 THEN PD.DiscountValue ELSE ROUND((" + priceVal + "*PD.DiscountValue)/100,0) END = " + discountValue;
            #endregion
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "GetDiscountInfo \r\n" + QryDiscount + "\r\n");

            try
            {
                RS.Open(QryDiscount, Type.Missing, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, -1);

                // Only the first matching row is read.
                if (!RS.EOF)
                {
                    string DiscountEventCode = VALLENEX.Utilities.Utils.StrNull(RS.Fields["DiscountEventCode"].Value);
                    string DiscountEventName = VALLENEX.Utilities.Utils.StrNull(RS.Fields["DiscountEventName"].Value);
                    int DiscountType = VALLENEX.Utilities.Utils.CIntNull(RS.Fields["DiscountType"].Value);
                    int DiscountTriggers = VALLENEX.Utilities.Utils.CIntNull(RS.Fields["DiscountTriggers"].Value);
                    int CalcMethod = VALLENEX.Utilities.Utils.CIntNull(RS.Fields["CalcMethod"].Value);
                    string PrName = VALLENEX.Utilities.Utils.StrNull(RS.Fields["PrName"].Value);

                    string DiscountRemarks = (DiscountType == 1 ? "Chiết khấu cố định (VNĐ/Lít)" : "Chiết khấu phần trăm (%)")
                                            + " / " + (DiscountTriggers == 1 ? "Theo lượng" : "Theo tiền")
                                            + " / " + (CalcMethod == 1 ? "Phương thức tính nhảy bậc" : "Phương thức tính luỹ tiến");
                    // Semicolons, apostrophes and backticks are removed from the remarks text.
                    DiscountRemarks = DiscountRemarks.Replace(";", "").Replace("'", "").Replace("`", "");

                    xDiscount.DiscountEventName = DiscountEventCode + " - " + DiscountEventName;
                    xDiscount.DiscountRemarks = DiscountRemarks;
                    xDiscount.PrName = PrName;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                // The error is printed and rethrown, and the finally block still runs first.
                throw ex;
            }
            finally
            {
                // State 0 is a closed recordset, so Close is only called on an open one, and the
                // caller's RS is left closed either way.
                if (RS.State != 0)
                    RS.Close();
            }
            return xDiscount;
        }
    }
}
