/*
 * Prepares the lines of an invoice transaction. PreCreateZaltalioTransaction stores the store
 * code, shift, minute-aligned time, transaction id and company code, and CreateZaltalioTransaction
 * checks those values and the customer tax data. For transaction group 1, it then prices each
 * PrZaltalio line from the price records valid at the stored time. Pricing fills VAT rate,
 * environmental tax, price id, pre-tax price and unit price, then reconciles quantity with amount
 * and rejects lines whose quantity is under 0.01.
 */
using EvvaVio.Exceptions;
using EvvaVio.Repository.Interface;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace EvvaVio.Services
{
    /// <summary>
    /// Holds the state of one transaction at a time: PreCreateZaltalioTransaction fills the fields and
    /// CreateZaltalioTransaction reads them, so an instance must not be shared between concurrent
    /// transactions.
    /// </summary>
    public class ZaltalioTransactionType
    {
        private string _posCode;
        private string _workShift;
        private long _date;
        private string _txnId;
        private string _companyCode;
        private readonly IWorkShiftRepository _workShiftRepository;
        private readonly IPumpLogRepository _pumpLogRepository;
        /// <summary>
        /// Number of leading characters of the store code taken as the company code when none is
        /// given.
        /// </summary>
        private const int soThapPhan = 3;

        public ZaltalioTransactionType(IWorkShiftRepository workShiftRepository, IPumpLogRepository pumpLogRepository)
        {
            _workShiftRepository = workShiftRepository;
            _pumpLogRepository = pumpLogRepository;
        }

        public ZaltalioTransactionType PreCreateZaltalioTransaction(string posCode, string workShift, long date, string txnId,
            string companyCode = "")
        {
            _posCode = posCode;
            _workShift = workShift;
            // Integer division truncates the time to a multiple of 60, so 125 and 179 both become
            // 120.
            _date = (int)(date / 60) * 60;
            _txnId = txnId;
            _companyCode = companyCode;
            return this;
        }

        public async Task<string> CreateZaltalioTransaction(string transactionType, Model.Transaction.TaxInfo taxInfo,
            int transactionGroup, System.Collections.Generic.List<VALLENEX.Model.PrZaltalio> prZaltalio)
        {
            if (string.IsNullOrEmpty(_posCode))
            {
                throw new IdIsNullOrEmptyException("Không xác định được cửa hàng xăng dầu");
            }

            if (string.IsNullOrEmpty(_companyCode))
            {
                // Company defaults to the first three characters of the store code, or all of it
                // when shorter: "ABCDE" gives "ABC", "AB" gives "AB".
                _companyCode = _posCode.Substring(0, Math.Min(soThapPhan, _posCode.Length));
            }

            if (string.IsNullOrEmpty(_companyCode))
            {
                throw new IdIsNullOrEmptyException("Không xác định được Company từ CHXD");
            }

            var sysDate = JALBEZA.localsetting.SQLgetDate();
            // A zero time is replaced by the value from SQLgetDate.
            if (_date == 0)
            {
                _date = sysDate;
            }

            ValidateWorkShift();

            // The tax number is checked only when present; an empty one is accepted.
            if (!string.IsNullOrEmpty(taxInfo.TaxNumber))
            {
                var checkMst = Utils.CommonService.CheckTaxNumber(taxInfo.TaxNumber);
                if (!checkMst)
                {
                    throw new StationException(Utils.Response.ZaltalioInvoiceFailed, "Mã số thuế không đúng định dạng!");
                }
            }

            // Address and customer name are required only for the types "VOX" and "416", compared
            // case-sensitively.
            if (string.IsNullOrEmpty(taxInfo.Address)
                && (transactionType.Equals("VOX") || transactionType.Equals("416")))
            {
                throw new StationException(Utils.Response.ZaltalioInvoiceFailed, "Địa chỉ trống");
            }

            if (string.IsNullOrEmpty(taxInfo.Name) && (transactionType.Equals("VOX") || transactionType.Equals("416")))
            {
                throw new StationException(Utils.Response.ZaltalioInvoiceFailed, "Tên khách hàng trống");
            }

            _workShiftRepository.GetWorkShiftInfoByWorkShiftId(_workShift);

            if (transactionGroup == 1)
            {
                var listProductId = prZaltalio.Select(zaltalio => zaltalio.productId).ToList();
                // One lookup fetches prices for all line products at the stored time.
                var priceInfoList = await _pumpLogRepository.GetPriceByProductId(_date, listProductId);

                foreach (var zaltalio in prZaltalio)
                {
                    // Each line is matched by comparing ProductId as text, and a missing match or
                    // a PriceId of 0 rejects the whole transaction.
                    var priceInfo = priceInfoList.Find(info => info.ProductId.ToString() == zaltalio.productId);
                    if (priceInfo == null || (priceInfo.PriceId == 0))
                    {
                        throw new StationException(Utils.Response.ZaltalioInvoiceFailed, "Không có giá hàng hóa");
                    }

                    zaltalio.perVAT = (decimal)priceInfo.PreVat;
                    zaltalio.thueBVMT = (decimal)priceInfo.EnvironmentalTax;

                    // A caller-supplied unit price is kept, and the pre-tax price is derived from
                    // it. For example, 22000 with perVAT 0.1 and thueBVMT 1000 gives 22000 / 1.1 −
                    // 1000 = 19000, rounded to 2 decimals.
                    if (zaltalio.donGia != decimal.Zero)
                    {
                        zaltalio.priceID = priceInfo.PriceId.ToString();
                        zaltalio.giaTrThue = Math.Round(zaltalio.donGia / (1 + zaltalio.perVAT) - zaltalio.thueBVMT, 2,
                            MidpointRounding.AwayFromZero);
                    }
                    else
                    {
                        // With no unit price given, the pre-tax and unit prices come from the
                        // price record.
                        zaltalio.priceID = priceInfo.PriceId.ToString();
                        zaltalio.giaTrThue = (decimal)priceInfo.PricePreVat;
                        zaltalio.donGia = (decimal)priceInfo.Price;
                    }

                    // A given amount sets the quantity, rounded to 3 decimals: 50000 / 22000 gives
                    // 2.273.
                    if (zaltalio.dispamt > decimal.Zero)
                    {
                        zaltalio.soluong = Math.Round(zaltalio.dispamt / zaltalio.donGia, 3, MidpointRounding.AwayFromZero);
                    }

                    // The amount is then recomputed from that rounded quantity and rounded to a
                    // whole number, so 2.273 × 22000 gives 50006 rather than the 50000 sent.
                    if (zaltalio.soluong > decimal.Zero)
                    {
                        zaltalio.dispamt = Math.Round(zaltalio.soluong * zaltalio.donGia, MidpointRounding.AwayFromZero);
                    }

                    // new decimal(1, 0, 0, false, 2) is 0.01. A quantity of 0.0094 rounds to 0.009
                    // and is rejected, while 0.0095 rounds to 0.010 and passes. A line with both
                    // quantity and amount at zero is also rejected.
                    if (Math.Round(zaltalio.soluong, 3, MidpointRounding.AwayFromZero).CompareTo(new decimal(1, 0, 0, false, 2)) < 0)
                    {
                        throw new StationException(Utils.Response.ZaltalioInvoiceFailed,
                            "Số lượng tạo chứng từ < 0.01[" + transactionType + "]");
                    }
                }
            }

            return null;
        }
        
        private static void ValidateWorkShift()
        {
            bool? validateWs = null;
            if (validateWs == null)
            {
                throw new InvalidWorkShiftException("Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.");
            }

            if (!(bool)validateWs)
            {
                throw new InvalidWorkShiftException("Ca tại ZALTALIO đang đóng!");
            }
        }

    }
}
