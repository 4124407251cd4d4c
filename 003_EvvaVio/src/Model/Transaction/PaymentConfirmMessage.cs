/*
 * Maps a payment confirmation JSON message and turns it into a PaymentRequest. Most fields bind to
 * their JSON names. The private Enquiry property reads and writes ReferenceLabelCode, FtCode and
 * DebitAmount as transRef, transId and amount inside a nested enquiry object, so those values
 * appear both nested and as their own fields. ToPaymentRequest copies the identifiers, parses
 * DebitAmount as a number and PayDate as a 14-digit timestamp, and takes the card holder name from
 * the AdditionalData entry named customerAccount.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using EvvaVio.Model.Responses;

namespace EvvaVio.Model.Transaction
{
    public class PaymentConfirmMessage
    {
        /// <summary>
        /// Newtonsoft includes this private property because of the attribute. The getter builds a
        /// new JObject on every read, so changes made to that object never reach the properties.
        /// </summary>
        [JsonProperty("enquiry")]
        private JObject Enquiry
        {
            get => new JObject
            {
                { "transRef", ReferenceLabelCode },
                { "transId", FtCode },
                { "amount", DebitAmount }
            };
            // On deserialisation a key missing from the enquiry object yields null through ?.
            // instead of throwing.
            set
            {
                ReferenceLabelCode = value["transRef"]?.ToString();
                FtCode = value["transId"]?.ToString();
                DebitAmount = value["amount"]?.ToString();
            }
        }

        /// <summary>
        /// Members without JsonProperty, such as BindingKey, BillNumber and ReferenceLabelCode, are
        /// read and written under their C# names.
        /// </summary>
        public string BindingKey { get; set; }

        [JsonProperty("storeLabel")]
        public string StoreLabel { get; set; }

        [JsonProperty("terminalLabel")]
        public string TerminalLabel { get; set; }

        [JsonProperty("debitAmount")]
        public string DebitAmount { get; set; }

        [JsonProperty("realAmount")]
        public string RealAmount { get; set; }

        [JsonProperty("payDate")]
        public string PayDate { get; set; }

        [JsonProperty("respCode")]
        public string RespCode { get; set; }

        [JsonProperty("respDesc")]
        public string RespDesc { get; set; }

        [JsonProperty("rate")]
        public string Rate { get; set; }

        public string BillNumber { get; set; }

        public string ReferenceLabelCode { get; set; }

        public string Username { get; set; }

        [JsonProperty("ftCode")]
        public string FtCode { get; set; }

        public string TraceTransfer { get; set; }

        /// <summary>
        /// Starts as an empty list. ToPaymentRequest still uses ?. so that a list replaced by null
        /// gives an empty card holder name instead of an exception.
        /// </summary>
        public List<AdditionalData> AdditionalData { get; set; } = new();

        public PaymentRequest ToPaymentRequest(int paymentType)
        {
            // Takes the first entry whose Name is exactly customerAccount and ignores any later
            // entries with that name.
            var customerAccount = AdditionalData?.Find(data => data.Name == "customerAccount")?.Value;
            var checkPayRequest = new PaymentRequest
            {
                PaymentRequestId = TraceTransfer,
                PaymentRefNumber = FtCode,
                PaymentType = paymentType,
                PaymentAmount = System.Convert.ToDouble(DebitAmount),
                PaymentDate = PayDate == null
                    ? null
                    : System.DateTime.ParseExact(PayDate, "yyyyMMddHHmmss", CultureInfo.CurrentCulture),
            };
            // A missing customerAccount entry becomes an empty string, not null.
            checkPayRequest.CardHolderName = customerAccount ?? string.Empty;
            checkPayRequest.ApprovalCode = RespCode;
            checkPayRequest.TxnId = ReferenceLabelCode;

            return checkPayRequest;
        }
    }
}
