using EvvaVio.CustomAttributes;
using EvvaVio.Model.Transaction;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface ITransactionRepository
    {
        Task<dynamic> GetDefaultDataTCode(string transactionType);
        Task InsertTransactionData(string batch);
        Task<List<TaxInfo>> GetTaxCode(string taxCode);
        Task<EscData> GetTransactionData(string batch, bool isGlStyle);
        Task<CustToPos> GetContractId(string tCode, bool glStyle, string contractI, string pos, string cust, long trDate, string cAreas);
        Task<double> GetRemainingQuantity(long custId, long tranDate, long productId);
        Task<decimal> GetUsedCredit(long tranDate, string srcClass, long custId);
        Task<long?> GetDueDate(long custId, long tranDate, string srcClass, long CGraceperiod);
        Task<List<PumpLogDetail>> GetOrderData(string batch);
    }
}
