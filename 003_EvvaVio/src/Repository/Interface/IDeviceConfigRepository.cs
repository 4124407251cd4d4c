using EvvaVio.CustomAttributes;
using EvvaVio.Model.Configuration;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IDeviceConfigRepository
    {
        Task<bool> IsDeviceExists(string deviceId);
        Task<bool> AddNewDeviceAccess(DeviceInfo deviceInfo);
        Task<List<DeviceToPump>> GetDeviceWithPump();
    }
}
