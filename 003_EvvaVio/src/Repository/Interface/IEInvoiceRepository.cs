using EvvaVio.CustomAttributes;
using EvvaVio.Model.Configuration;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IEInvoiceRepository
    {
        Task<bool> IsPermissionExportInvoice(long posId);
        Task<SeriConfig> GetSeriInvoiceConfigByPosId(long posId);
    }
}
