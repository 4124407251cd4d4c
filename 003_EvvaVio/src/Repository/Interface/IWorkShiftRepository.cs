using EvvaVio.CustomAttributes;
using EvvaVio.Model.MasterData;
using System.Threading.Tasks;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface IWorkShiftRepository
    {
        WorkShiftInfo GetWorkShiftInfoByWorkShiftId(string workShiftId);
        Task<WorkShiftInfo> GetCurrentWorkShiftInfo();
    }
}
