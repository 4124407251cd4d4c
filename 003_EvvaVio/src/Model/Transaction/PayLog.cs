/*
 * Holds one payment record as plain settable properties with no logic: amounts, remainders and
 * discounts as doubles, timestamps and status codes as longs, and card, vehicle, product, shift
 * and other identifiers as strings.
 */
namespace EvvaVio.Model.Transaction
{
    public class PayLog
    {
        public long TxnId { get; set; }

        public double Amount { get; set; }

        public string BankCardNumber { get; set; }

        public string PayType { get; set; }

        /// <summary>
        /// PayReqDate and PayResDate are whole numbers, not DateTime values, so the code that fills
        /// them decides their unit.
        /// </summary>
        public long PayReqDate { get; set; }

        public long PayResDate { get; set; }

        public double RemainingAmount { get; set; }

        public string TransType { get; set; }

        public string VehicleNumber { get; set; }

        public string ProductId { get; set; }

        public string ProductName { get; set; }

        public double ProductQuantity { get; set; }

        public string WorkShiftCode { get; set; }

        public string WorkShiftId { get; set; }

        public string BritetorId { get; set; }

        public long SendBRITETORStatus { get; set; }

        public long PumpTranType { get; set; }

        public double DiscountAmt { get; set; }

        public double DiscountValue { get; set; }
    }
}
