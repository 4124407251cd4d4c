using EvvaVio.CustomAttributes;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Transaction;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface ICustomerRepository
    {
        Task<Customer> FindCustomerByBritetorId(string britetorId, long tranDate);
        Task<TaxInfo> GetTaxWithCustomerId(string customerId);
        Task<TaxInfo> GetTaxWithBritetorId(string plxid);
        Task<string> GetCustomerId(string plxid);
    }
}
