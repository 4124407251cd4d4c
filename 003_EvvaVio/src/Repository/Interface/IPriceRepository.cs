using EvvaVio.CustomAttributes;
using EvvaVio.Model.MasterData;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IPriceRepository
    {
        Task<dynamic> GetPriceByProduct(long productId);
        Task<PriceInfo> GetPriceByProductAndCustomer(long productId, Customer customer);
        Task<bool> CheckDiscountEvent(string productCode);
    }
}
