namespace ServerManager.Models
{
    /// <summary>
    /// The loyalty service's answer to a payment: its data names the account paid to (DestAcc).
    /// </summary>
    public class BritetorPaymentResponse
    {
        public PaymentData Data { get; set; }

        public class PaymentData
        {
            public string DestAcc { get; set; }
        }
    }
}
