namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// The payment QR of a transaction. QrExpire is the seconds left before it expires (0 without a
    /// countdown) and CreateQrTime a packed date.
    /// </summary>
    public class QrCodeInfo
    {
        public string QrCode { get; set; }

        public int QrExpire { get; set; }

        public string AccountNumber { get; set; }

        public string PaymentContent { get; set; }

        public string TxnId { get; set; }

        public long CreateQrTime { get; set; }
    }
}
