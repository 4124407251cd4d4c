using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using EvvaVio.Enums;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Responses;
using EvvaVio.Utils;

namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// A pump transaction (UnitLog row with its PayLog) as the clients handle it: amounts, the
    /// connection holding it, its payment, discounts per payment type, QR and e-invoice.
    /// </summary>
    public class PumpLog : IDisposable
    {
        private CancellationTokenSource _qrCountDown;

        public string PumpLogId { get; set; }

        public string TxnId { get; set; }

        public long PumpId { get; set; }

        public string ProductCode { get; set; }

        public double Amount { get; set; }

        /// <summary>
        /// The amount to pay, after price reconciliation and discount.
        /// </summary>
        public double AmountCal { get; set; }

        public double Volume { get; set; }

        public double SalePrice { get; set; }

        public double PriceDiscount { get; set; }

        public DateTime LogTime { get; set; }

        /// <summary>
        /// A packed date.
        /// </summary>
        public long StartTime { get; set; }

        public string WorkPeriodId { get; set; }

        public string WorkShiftId { get; set; }

        public string WorkShiftCode { get; set; }

        public TransactionType TransactionType { get; set; }

        public TransactionState TransactionState { get; set; }

        /// <summary>
        /// The connection handling the log; Guid.Empty when none.
        /// </summary>
        public Guid ConnectionFocus { get; set; }

        public PaymentEnums PaymentState { get; set; }

        /// <summary>
        /// The payment type (PayLog T): 3 QR, 5 quota, 9 points; 0 when not paid.
        /// </summary>
        public int PaymentType { get; set; }

        /// <summary>
        /// The PayLog's T as stored, the key of the stored discount.
        /// </summary>
        public int? PaymentTypeRaw { get; set; }

        /// <summary>
        /// The payment type the handling connection has started.
        /// </summary>
        public int PaymentTypePreCheck { get; set; }

        public DateTime? PayDate { get; set; }

        /// <summary>
        /// The bank's reference of the payment.
        /// </summary>
        public string FtCode { get; set; }

        /// <summary>
        /// The stored QR (PayLog QrCode), kept in QrCodeInfo, where the code reads it.
        /// </summary>
        public string QrCode { get => QrCodeInfo?.QrCode; set => QrCodeInfo.QrCode = value; }

        /// <summary>
        /// The stored QR's account (PayLog AccountNumber), kept in QrCodeInfo.
        /// </summary>
        public string AccountNumber { get => QrCodeInfo?.AccountNumber; set => QrCodeInfo.AccountNumber = value; }

        public QrCodeInfo QrCodeInfo { get; set; } = new();

        public string BritetorId { get; set; }

        /// <summary>
        /// The PayLog's SendBRITETORStatus: 1 once the points are sent.
        /// </summary>
        public long IsAccumulatedPoint { get; set; }

        public string CreditCustId { get; set; }

        public string LicensePlate { get; set; }

        /// <summary>
        /// The stored tax number (PayLog TaxNumber), kept in TaxNumber, where the code reads it.
        /// </summary>
        public string TaxCode { get => TaxNumber; set => TaxNumber = value; }

        public string TaxNumber { get; set; }

        public string CustomerName { get; set; }

        public string CustomerEmail { get; set; }

        public string CustomerPhone { get; set; }

        public double DiscountAmt { get; set; }

        public double DiscountValue { get; set; }

        /// <summary>
        /// "Y" when a discount applies.
        /// </summary>
        public string DiscountStatus { get; set; }

        /// <summary>
        /// The discount offered for each payment type.
        /// </summary>
        public Dictionary<int, DiscountInfo> Discounts { get; set; }

        /// <summary>
        /// True while invoice details wait in the cache for the payment.
        /// </summary>
        public bool HasInvoiceInfo { get; set; }

        public ReceiptExportEnums ReceiptExportStatus { get; set; }

        /// <summary>
        /// The numbers of the sale documents made for the log, joined by ", ".
        /// </summary>
        public string ZaltalioTCode { get; set; }

        /// <summary>
        /// The e-invoice's "seri|pattern".
        /// </summary>
        public string InvoiceCode { get; set; }

        public string InvoiceNumber { get; set; }

        /// <summary>
        /// The key the e-invoice is looked up with at its provider.
        /// </summary>
        public string InvoiceLookupCode { get; set; }

        /// <summary>
        /// Keeps the discount stored with the payment of the given type; a stored discount was taken.
        /// Nothing without a type or a discount.
        /// </summary>
        public void BuildDiscounts(double discountValue, double discountAmt, int? paymentType)
        {
            if (paymentType == null || (discountValue <= 0 && discountAmt <= 0))
            {
                return;
            }

            Discounts ??= new Dictionary<int, DiscountInfo>();
            Discounts[paymentType.Value] = new DiscountInfo
            {
                DiscountValue = discountValue,
                DiscountAmt = discountAmt,
                HasPayment = "YES"
            };
            DiscountStatus = "Y";
        }

        public bool IsExistsFtCode()
        {
            return !string.IsNullOrEmpty(FtCode);
        }

        public void SetFtCode(string ftCode)
        {
            FtCode = ftCode;
        }

        /// <summary>
        /// Takes the state of the log's sale document and e-invoice, and the buyer on it.
        /// </summary>
        public void AddInvoiceInfo(ExportReceiptInfo receiptInfo)
        {
            ReceiptExportStatus = receiptInfo.Status;
            ZaltalioTCode = receiptInfo.TrName ?? ZaltalioTCode;
            InvoiceCode = receiptInfo.InvoiceCode ?? InvoiceCode;
            InvoiceNumber = receiptInfo.InvoiceNumber ?? InvoiceNumber;
            TaxNumber = receiptInfo.TaxNumber ?? TaxNumber;
            CustomerName = receiptInfo.CustomerName ?? CustomerName;
            CustomerPhone = receiptInfo.CustomerPhone ?? CustomerPhone;
            CustomerEmail = receiptInfo.CustomerEmail ?? CustomerEmail;
        }

        /// <summary>
        /// Records a sale document made for the log (its number is added to ZaltalioTCode), the
        /// e-invoice issued with it and the buyer of the request. An invoice value not given keeps the
        /// one recorded before.
        /// </summary>
        public void UpdateSuccessInvoice(string tCode, string invoiceCode, string invoiceNumber, string invoiceLookupCode,
            CreateInvoiceRequest request)
        {
            if (!string.IsNullOrEmpty(tCode))
            {
                ZaltalioTCode = string.IsNullOrEmpty(ZaltalioTCode) ? tCode : ZaltalioTCode + ", " + tCode;
            }

            InvoiceCode = invoiceCode ?? InvoiceCode;
            InvoiceNumber = invoiceNumber ?? InvoiceNumber;
            InvoiceLookupCode = invoiceLookupCode ?? InvoiceLookupCode;
            ReceiptExportStatus = ReceiptExportEnums.Success;

            var taxInfo = request?.TaxInfo;
            if (taxInfo == null)
            {
                return;
            }

            TaxNumber = taxInfo.TaxNumber;
            CustomerName = taxInfo.OrgName ?? taxInfo.Name;
            CustomerEmail = taxInfo.EmailAddress;
            CustomerPhone = taxInfo.Phone ?? taxInfo.OrgPhone;
        }

        /// <summary>
        /// Releases the log from the given connection, if it holds it: a payment the connection had
        /// started goes back to pending, the QR countdown stops and the clients are told.
        /// </summary>
        public async Task RemoveDeviceAssigned(Guid connectionId)
        {
            if (ConnectionFocus != connectionId)
            {
                return;
            }

            Interlocked.Exchange(ref _qrCountDown, null)?.Cancel();
            Release();
            await CommonService.UpdatePumpLog(this);
        }

        /// <summary>
        /// Counts the QR down from the given minutes, second by second in QrCodeInfo.QrExpire. When it
        /// runs out before the payment, the log is released as by RemoveDeviceAssigned. A new countdown,
        /// RemoveDeviceAssigned or Dispose ends it with an OperationCanceledException.
        /// </summary>
        public async Task QrCodeCountDownTask(int duration)
        {
            if (duration <= 0)
            {
                return;
            }

            var countDown = new CancellationTokenSource();
            Interlocked.Exchange(ref _qrCountDown, countDown)?.Cancel();
            QrCodeInfo.QrExpire = duration * 60;
            while (QrCodeInfo.QrExpire > 0)
            {
                await Task.Delay(1000, countDown.Token);
                if (PaymentState == PaymentEnums.PaymentSuccess)
                {
                    return;
                }

                QrCodeInfo.QrExpire--;
            }

            Interlocked.CompareExchange(ref _qrCountDown, null, countDown);
            Release();
            await CommonService.UpdatePumpLog(this);
        }

        /// <summary>
        /// Stops the QR countdown.
        /// </summary>
        public void Dispose()
        {
            Interlocked.Exchange(ref _qrCountDown, null)?.Cancel();
        }

        private void Release()
        {
            ConnectionFocus = Guid.Empty;
            if (PaymentState == PaymentEnums.PaymentPending)
            {
                PaymentState = PaymentEnums.Pending;
            }
        }
    }
}
