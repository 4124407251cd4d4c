using System;
using ADODB;
using VALLENEX.Utilities;

namespace ServerManager.Controller
{
    public class CMDVerifyProductRequest
    {
        /// <summary>
        /// The customer's 411 price of the product on tranDate (VALLENEX Utils.getPrice412ESC); contractId its price row.
        /// </summary>
        public static decimal getPrice412ESC(long custId, long posId, long tranDate, long prdId, Recordset RS, ref string contractId)
        {
            return Utils.getPrice412ESC(custId, posId, tranDate, prdId, RS, ref contractId);
        }

        /// <summary>
        /// The customer's price of the product on tranDate under its debt contract at the POS (role: the credit area of account
        /// 131202, as checkCreditLimit412 takes it): the latest PC1/PC3 price (i7) of its pricing group, else of all (-1), less the
        /// discount: the latest PC8 of the group at the POS's MAR when the contract's DLevel is 0 (or there is no contract), else the
        /// contract's own. 0 when there is none; err: the error, if any.
        /// </summary>
        public static decimal getPrice412(long custId, long posId, long tranDate, long prdId, Recordset RS, ref string err)
        {
            Connection conn = (Connection)RS.ActiveConnection;
            Recordset r = null;
            try
            {
                r = Utilities.Utils.Execute(conn, "Select Top 1 Coalesce(C2P.PricingGrp, C.PricingGrp) Grp, Coalesce(C2P.DLevel, 0) DLevel, C2P.CreditI From v_Customer C Left Join v_Cust2POS C2P On C2P.Cust = C.I And C2P.POS = ?" +
                    " And C2P.Role = (Select Top 1 I From MD.CreditArea Where CAcct = '131202') And C2P.DateFrom <= ? And C2P.DateTo + 86399 >= ? Where C.I = ? Order By C2P.RiskCategory Desc", posId, tranDate, tranDate, custId);
                string grp = r.EOF ? "" : Utils.StrNull(r.Fields["Grp"].Value), creditI = r.EOF ? "" : Utils.StrNull(r.Fields["CreditI"].Value);
                bool byGroup = r.EOF || Utils.StrNull(r.Fields["DLevel"].Value) == "0";
                r.Close();
                r = byGroup ? Utilities.Utils.Execute(conn, "Select Top 1 i2 From TPrice Where T = 'PC8' And Fin = 1 And srcID = ? And dstID = (Select MAR From POS Where I = ?) And waterID = ? And D <= ? And (i10 Is Null Or i10 >= ?) Order By D Desc", grp, posId, prdId, tranDate, tranDate)
                    : Utilities.Utils.Execute(conn, "Select Top 1 Discount From v_CustContractDiscount Where FK = ? And P = ?", creditI, prdId);
                decimal discount = r.EOF ? 0 : Utils.DecimNull(r.Fields[0].Value);
                r.Close();
                r = Utilities.Utils.Execute(conn, "Select Top 1 i7 From TPrice Where T In ('PC1','PC3') And Fin = 1 And srcClass = '13110' And dstClass = '101015' And waterClass = '51111' And (srcID = ? Or srcID = -1)" +
                    " And (dstID = -1 Or dstID = (Select Grp From POS Where I = ?)) And waterID = ? And D <= ? And (i10 Is Null Or i10 >= ?) Order By srcID Desc, dstID Desc, D Desc", grp, posId, prdId, tranDate, tranDate);
                return r.EOF ? 0 : Utils.DecimNull(r.Fields["i7"].Value) - discount;
            }
            catch (Exception e)
            {
                err = e.Message;
                return 0;
            }
            finally
            {
                if (r != null && r.State != 0) r.Close();
            }
        }
    }
}
