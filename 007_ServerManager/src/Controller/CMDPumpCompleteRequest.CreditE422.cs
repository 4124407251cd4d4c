/*
 * Checks whether a requested quantity fits within what is left on open V422 orders for the
 * resolved customer, station and product. The customer id comes from getCustIdFromBritetorIdOrTax.
 * For each V422 row, the query subtracts the quantity already consumed by linked E422 rows, then
 * sums the remainders per product and compares the sum to the requested quantity. Every failure,
 * including an exception, appends text to reason and returns false, and the finally block leaves
 * the shared recordset closed.
 */
using System;
using System.Linq;
using Common.Utilities;
using ServerManager;
using ServerManager.Models;
using ServerManager.Utilities;

namespace ServerManager.Controller
{
    public partial class CMDPumpCompleteRequest
    {

        /// <summary>
        /// reason is appended to, never replaced, so earlier messages from the caller are kept. RS
        /// must be closed on entry because the method calls Open on it.
        /// </summary>
        public static bool checkCreditE422(long tranDate, long posId, string britetorId, long productId, ref ADODB.Recordset RS, decimal quantiy, ref string reason)
        {

            try
            {
                // A result of 0 is treated as no customer found, and the method stops before any
                // query runs.
                long custIdNotNull = VALLENEX.Utilities.Utils.getCustIdFromBritetorIdOrTax(britetorId, RS, false, false, false);
                if (custIdNotNull == 0)
                {
                    reason += "/ không xác định được khách gửi hàng!";
                    return false;
                }
                // The subquery sums i6 of the E422 child rows (E '1400') for each RefI. Coalesce
                // turns an order with no children into a 0 sum, so it keeps its full i6. Example:
                // i6 100 with children of 30 and 20 leaves 50. A row counts only if the remainder
                // is above zero, D is before tranDate, i10 is empty or not before tranDate, and
                // srcID is -1 or the customer.
                string query = @" Select waterID, i1, i2, i3, i4, i5, i6-Coalesce(QtyChild, 0) As RemainedQty, i7, TPL.I As RefI, i6 - Coalesce(QtyChild, 0) As CheckQty, TPL.D, TPL.N " +
                                @"From chxd.T2011 TPL Left Join " +
                                @"(Select RefI, Sum(i6)As QtyChild " +
                                @"From chxd.T2011 " +
                                @"Where T = 'E422' And E = '1400' " +
                                @"Group By RefI) ChildTR On TPL.I = ChildTR.RefI " +
                                @"Where T In('V422') And ET = 1 And(i10 Is Null Or " + tranDate + " <= i10)" +
                                @" And srcClass = '15182' And waterClass = '15610' " +
                                @"And(srcID = -1 Or srcID = " + custIdNotNull + ") " +
                                @" And dstID = " + posId +
                                @" And waterID = " + productId +
                                @" And i6-Coalesce(QtyChild, 0) > 0 " +
                                @" And TPL.D < " + tranDate + "";
                // The inner query is already limited to one productId, so grouping by waterID
                // yields at most one row.
                string sqlCheckCredit = "Select waterID, sum(RemainedQty) remainQty from (" + query + " ) s group by waterID";
                RS.Open(sqlCheckCredit);
                if (!RS.EOF)
                {
                    // A null sum counts as 0. Example: remainQty 50 with quantiy 60 gives -10 and
                    // the sale is rejected; quantiy 50 gives exactly 0 and passes.
                    if ((RS.Fields["remainQty"].Value is DBNull ? 0 : Decimal.Parse(RS.Fields["remainQty"].Value.ToString())) - quantiy < 0)
                    {
                        reason += " Vượt hạn mức!";
                        return false;
                    }
                }
                else
                {
                    // No row means no V422 order under these filters has any quantity left.
                    reason += " Các lệnh V422 đã xuất hết!";
                    return false;
                }

                // The early returns skip this Close, and the finally block closes RS in those
                // cases.
                RS.Close();
                return true;
            }
            catch (Exception ex)
            {
                reason += "Loi trong qua trinh check E422";
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("CMDPumpCompleteRequest - checkCreditE422", "Lỗi check E422: " + ex.ToString()));
                return false;
            }
            finally
            {
                // Leaves RS closed on every exit so the caller can reopen it.
                if (RS.State != 0)
                    RS.Close();
            }
        }

    }
}
