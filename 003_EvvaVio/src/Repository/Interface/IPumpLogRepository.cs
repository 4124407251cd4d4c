using EvvaVio.CustomAttributes;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IPumpLogRepository
    {
        Task<List<PumpLog>> GetPumpLogs(long startTime);
        Task<PumpLog?> GetPumpLogByTxnId(string txnId);
        Task<PumpLog?> GetPresetPumpLog(string txnId);
        Task<List<PumpLog>> GetPumpLogs(long startTime, int maxLog, string workShiftId, bool isHistoryQuota = false, string terminalId = "");
        Task<long> GetMaxIdPumpLogs();
        Task<List<ExportReceiptInfo>> GetReceiptStatusInPumpTnxIds(List<string> txnId);
        Task<List<PumpLogDetail>> GetPumpLogDetail(string txnId);
        Task<bool> UpdatePayLog(string eInvoiceCode, string zaltalioRef, string txnId, string payType);
        Task<bool> UpdatePaymentStatus(PaymentRequest paymentRequest, PumpLog pumpLog);
        Task<bool> InsertPayLog(PumpLog pumpLog, string deviceId, PumpConfig? pump);
        Task<bool> InsertPayLogWithAppBritetor(string deviceId, PresetDataStore presetDataStore, string presetTxnId, WorkShiftInfo workShift, PumpConfig pumpConfig);
        Task<bool> UpdatePresetData(string pumpLogId, double retAmount, string txnId, int durationTime, int payType, double payPrice, double payAmt, double discountAmt, double discountValue);
        Task<bool> UpdateLicenceIdForPayLog(string licenceId, string txnId);
        Task<bool> UpdateLoyaltyStatusForPayLog(string britetorId, string txnId, string taxCode);
        Task<PayLog?> GetDataPayLogWithTxnId(string txnId);
        Task<List<PriceInfo>> GetPriceByProductId(long date, List<string> productIds);
        Task DeletePresetPaylog(string pumpLogTxnId);
        Task<bool> CheckPaymentState(string txnId);
        Task<bool> CheckExistsInSaleLog(string txnId);
        Task<bool> InsertPayLogWithQuotaTransaction(string deviceId, PresetDataStore presetDataStore, string presetTxnId, WorkShiftInfo workShift, PumpConfig pumpConfig);
    }
}
