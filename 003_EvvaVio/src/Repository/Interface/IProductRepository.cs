using EvvaVio.CustomAttributes;
using EvvaVio.Model.Transaction;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IProductRepository
    {
        Task<List<Product>> GetOtherProducts(string workShiftId);
    }
}
