/*
 * Holds one product line of a payment transaction as a mutable record, and ToPrZaltalio groups a
 * list of these lines under a transaction date, a floored transaction id, a BritetorId and a
 * wsCode. The three short constructors fill the product, price, amount and card fields, and they
 * cut the card number to its first PAYMENTCARD_LENGTH characters. The two long constructors fill
 * the pump, command, return, merchant and send-status fields instead, and they leave cardID,
 * tranType and refNumber unset. Every property that no constructor assigns starts at its type
 * default (null, 0 or false), and callers set it afterwards.
 */
using System;
using System.Collections.Generic;

namespace VALLENEX.Model {
    public class PrZaltalio
    {
        public string productId { get; set; }
        public decimal donGia { get; set; }
        public decimal dispamt { get; set; }
        public string tranType { get; set; }
        /// <summary>
        /// Only the short constructors shorten the card number, so assigning cardID directly keeps
        /// the full string.
        /// </summary>
        public string cardID { get; set; }
        /// <summary>
        /// The largest number of leading characters of a card number that the short constructors
        /// keep in cardID; the rest is dropped.
        /// </summary>
        public const int PAYMENTCARD_LENGTH = 6;
        public string priceID { get; set; }   //Id that xac dinh gia ban
        public decimal giaTrThue { get; set; }
        public decimal thueBVMT { get; set; }
        public decimal perVAT { get; set; }
        public decimal soluong { get; set; }
        public decimal tienThue { get; set; }
        public decimal tienHang { get; set; }
        public decimal amtVAT { get; set; }
        public long ZaltalioRefI { get; set; }
		public string refNumber { get; set; }
        public string licenseId { get; set; }
        //E-gasv2
        public long paylogId { get; set; }
        public string productC { get; set; }
        public string productN { get; set; }
        public string ContractNo { get; set; }
        public string QuotaId { get; set; }
        /// <summary>
        /// Point is the only nullable property, so it starts as null rather than 0 and callers must
        /// check HasValue before using it.
        /// </summary>
        public double? Point { get; set; }
        public string LogID { get; set; }
        public long PumpId { get; set; }
        public decimal SalePrice { get; set; }
        public long CmdTime { get; set; }
        public decimal CmdAmt { get; set; }
        public decimal CmdQty { get; set; }
        public long RetTime { get; set; }
        public decimal RetAmt { get; set; }
        public decimal RetQty { get; set; }
        public long LogTime { get; set; }
        public long StartTime { get; set; }
        public long EndTime { get; set; }
        public long LogType { get; set; }
        public long PumpTranType { get; set; }
        public string MerchantID { get; set; }
        public string TerminalID { get; set; }
        public string PayReqID { get; set; }
        public long PayResTime { get; set; }
        public string PayRefNo { get; set; }
        public decimal SendBRITETORAmt { get; set; }
        public long PayMethod { get; set; }
        public string CustCardNo { get; set; }
        public string AprovalCode { get; set; }
        public string PayState { get; set; }
        public string PayInfo { get; set; }
        public string BankCode { get; set; }
        public decimal RemainingAmt { get; set; }
        public long PayType { get; set; }
        public long ResultType { get; set; }
        public string CustCardHash { get; set; }
        public decimal ReturnAmt { get; set; }
        public string ManualStatus { get; set; }
        public string PosEntryMode { get; set; }
        public string PosWorkPeriod { get; set; }
        public string InvNo { get; set; }
        public string InvKey { get; set; }
        public long SendBritetorStatus { get; set; }
        public string SendBritetorMsg { get; set; }
        public long VoucherState { get; set; }
        public decimal VoucherPoint { get; set; }
        public long VoucherID { get; set; }

        public string SoPhieu { get; set; }

        public int TimeTran { get; set; }

        public string discountstatus { get; set; }
        public decimal UPrice { get; set; }
        public decimal UVolume { get; set; }
        public decimal UAmount { get; set; }
        public decimal PAYQty { get; set; }
        public decimal CalAmt { get; set; }

        public Discount Discount { get; set; }

        public bool IsFromPos { get; set; }

        /// <summary>
        /// These two flags are independent booleans that both start false; nothing in this class
        /// keeps them mutually exclusive.
        /// </summary>
        public bool IsLogUnSelected { get; set; }
        public bool IsLogSelected { get; set; }

        public long rootCustId { get; set; }
        public long custId { get; set; }
        public long toCustId { get; set; }

        public long creditCustId { get; set; }
        public long ivCustId { get; set; }

        //BritetorId
        public long pointCustId { get; set; }
        public string plxidOfPointCust { get; set; }
        public long custQuotaId { get; set; }
        public long vehicleType { get; set; }

        //Công Nợ 30/10/2019
        public string Remarks { get; set; }
        public string NhanDang { get; set; }
        public string DoiTuong { get; set; }

        public string NguoiMuaHang { get; set; }

        public string BritetorIdType { get; set; }
        public string TaxNumber { get; set; }

        public string OrderCode { get; set; }
        public string CardHolderName { get; set; }
        public string OrderId { get; set; }
        public string DestAcc { get; set; }
        
        /// <summary>
        /// Leaves every property at its default, for callers that assign the fields one by one.
        /// </summary>
        public PrZaltalio() { }
        //ZALTALIO 1
        public PrZaltalio(string prdC, decimal dispamt, string cardNo, string tranType, string refNumber) {
            // prdC is stored as productId, and donGia and soluong stay at zero in this form.
            this.productId = prdC;
            this.dispamt = dispamt;
            // A non-empty card number is cut to at most PAYMENTCARD_LENGTH leading characters, and
            // Math.Min keeps Substring in range for shorter input. For example, "9704123456"
            // becomes "970412" and "1234" stays "1234". Null and "" are stored unchanged.
            if (cardNo != null && cardNo != "") {
                this.cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            } else {
                this.cardID = cardNo;
            }
            this.tranType = tranType;
            this.refNumber = refNumber;
        }

        /// <summary>
        /// Same as the first constructor but also records the unit price in donGia; soluong stays
        /// zero.
        /// </summary>
        public PrZaltalio(string prId, decimal price, decimal dispamt, string cardNo, string tranType, string refNumber) {
            this.productId = prId;
            this.donGia = price;
            this.dispamt = dispamt;
            if (cardNo != null && cardNo != "") {
                this.cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            } else {
                this.cardID = cardNo;
            }
            this.tranType = tranType;
            this.refNumber = refNumber;
        }

        /// <summary>
        /// Adds the quantity and the licence id to the previous form and cuts the card number the
        /// same way.
        /// </summary>
        public PrZaltalio(string prId, decimal price, decimal dispamt, decimal soluong, string cardNo, string tranType, string refNumber, string licenseid) {
            this.productId = prId;
            this.donGia = price;
            this.dispamt = dispamt;            
            this.soluong = soluong;
            if (cardNo != null && cardNo != "") {
                this.cardID = cardNo.Substring(0, Math.Min(PAYMENTCARD_LENGTH, cardNo.Length));
            } else {
                this.cardID = cardNo;
            }
            this.tranType = tranType;
            this.refNumber = refNumber;
            this.licenseId = licenseid;
        }

        /// <summary>
        /// Copies each argument into the matching property. It differs from the next overload only
        /// in also setting discountstatus, UVolume, UPrice and UAmount.
        /// </summary>
        public PrZaltalio(string prId, string prdC, string prdN, decimal price, decimal dispamt, decimal soluong, long refI, string licenseid, long paylogId, string ctrNo, string quotaId, string unitLogId, long pumpId, long logType, long cmdTime, decimal cmdAmt, decimal cmdQty, long retTime, decimal retAmt, decimal retQty, long startTime, long pumpTranType, string mid, string tid, decimal sendAmt, long resultType, string posWorkPeriodId, long sendBritetorStatus, string sendBritetorMsg, decimal salePrice, long payMethod, int timeTran, string discountstatus, decimal UVolume, decimal UPrice, decimal UAmount)
        {
            this.productId = prId;
            this.donGia = price;
            this.dispamt = dispamt;
            this.soluong = soluong;
            this.ZaltalioRefI = refI;
            this.licenseId = licenseid;
            this.paylogId = paylogId;
            this.productC = prdC;
            this.productN = prdN;
            this.QuotaId = quotaId;
            this.ContractNo = ctrNo;
            this.LogID = unitLogId;
            this.PumpId = pumpId;
            this.CmdTime = cmdTime;
            this.CmdAmt = cmdAmt;
            this.CmdQty = cmdQty;            
            this.RetTime = retTime;
            this.RetAmt = retAmt;
            this.RetQty = retQty;
            // LogTime and EndTime have no arguments of their own and both take retTime, so
            // RetTime, LogTime and EndTime all hold the same value after construction.
            this.LogTime = retTime;
            this.StartTime = startTime;
            this.EndTime = retTime;
            this.LogType = logType;
            this.PumpTranType = pumpTranType;
            this.MerchantID = mid;
            this.TerminalID = tid;               
            this.SendBRITETORAmt = sendAmt;
            this.ResultType = resultType;
            this.PosWorkPeriod = posWorkPeriodId;            
            this.SendBritetorStatus = sendBritetorStatus;
            this.SendBritetorMsg = sendBritetorMsg;
            this.SalePrice = salePrice;
            this.PayMethod = payMethod;
            this.TimeTran = timeTran;
            this.discountstatus = discountstatus;
            this.UVolume = UVolume;           
            this.UPrice = UPrice;
            this.UAmount = UAmount;
        }
        /// <summary>
        /// Without the last four arguments, discountstatus stays null and UVolume, UPrice and
        /// UAmount stay 0, so callers that need them must set them afterwards.
        /// </summary>
        public PrZaltalio(string prId, string prdC, string prdN, decimal price, decimal dispamt, decimal soluong, long refI, string licenseid, long paylogId, string ctrNo, string quotaId, string unitLogId, long pumpId, long logType, long cmdTime, decimal cmdAmt, decimal cmdQty, long retTime, decimal retAmt, decimal retQty, long startTime, long pumpTranType, string mid, string tid, decimal sendAmt, long resultType, string posWorkPeriodId, long sendBritetorStatus, string sendBritetorMsg, decimal salePrice, long payMethod, int timeTran)
        {
            this.productId = prId;
            this.donGia = price;
            this.dispamt = dispamt;
            this.soluong = soluong;
            this.ZaltalioRefI = refI;
            this.licenseId = licenseid;
            this.paylogId = paylogId;
            this.productC = prdC;
            this.productN = prdN;
            this.QuotaId = quotaId;
            this.ContractNo = ctrNo;
            this.LogID = unitLogId;
            this.PumpId = pumpId;
            this.CmdTime = cmdTime;
            this.CmdAmt = cmdAmt;
            this.CmdQty = cmdQty;
            this.RetTime = retTime;
            this.RetAmt = retAmt;
            this.RetQty = retQty;
            this.LogTime = retTime;
            this.StartTime = startTime;
            this.EndTime = retTime;
            this.LogType = logType;
            this.PumpTranType = pumpTranType;
            this.MerchantID = mid;
            this.TerminalID = tid;
            this.SendBRITETORAmt = sendAmt;
            this.ResultType = resultType;
            this.PosWorkPeriod = posWorkPeriodId;
            this.SendBritetorStatus = sendBritetorStatus;
            this.SendBritetorMsg = sendBritetorMsg;
            this.SalePrice = salePrice;
            this.PayMethod = payMethod;
            this.TimeTran = timeTran;
        }
    }
    /// <summary>
    /// PrZaltalioList holds whatever list reference the caller passes, null included. It is not
    /// copied, so later changes to that list show through this object.
    /// </summary>
    public class ToPrZaltalio {
        public long TransDate { get; set; }
        public decimal TxnId { get; set; }
        public List<PrZaltalio> PrZaltalioList { get; set; }
        public string BritetorId { get; set; }
        public string wsCode { get; set; }        
        public ToPrZaltalio(long tDate, decimal txnId, string britetorId, string wsC, List<PrZaltalio> lstPrZaltalio) {
            this.TransDate = tDate;
            // Math.Floor rounds toward negative infinity, so 1234.9 becomes 1234 and -5.5 becomes
            // -6; the result stays a decimal.
            this.TxnId = Math.Floor(txnId);
            this.BritetorId = britetorId;
            this.PrZaltalioList = lstPrZaltalio;
            this.wsCode = wsC;
        }
    }
}
