using EvvaVio.CustomAttributes;
using EvvaVio.Model.Configuration;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IPumpConfigRepository
    {
        Task<List<PumpConfig>> GetPumpConfigAvailable();
        Task<List<long>> GetPumpConfigsWithShift();
        Task<bool> UpdatePumpConfigsToDeviceId(List<long> pumpConfigId, string deviceId);
        Task<bool> DeletePumpConfigsWithDeviceId(List<long> pumpConfigIds, string deviceId);
        Task<bool> IsDeviceToPumpExist(string deviceId);
        Task<List<long>> GetPumpConfigWithDeviceId(string deviceId);
    }
}
