/*
 * Reads and writes device access records and reads the device-to-pump mapping on the Zaltalio
 * database. AddNewDeviceAccess gets the new row's id from CommonRepository.GetAutoIncrementId,
 * which opens a connection of its own.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.Configuration;
using EvvaVio.Repository.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace EvvaVio.Repository
{
    public class DeviceConfigRepository : IDeviceConfigRepository
    {
        private readonly CommonRepository _commonRepository;
        private readonly DapperContext _dapperContext;

        public DeviceConfigRepository(CommonRepository commonRepository, DapperContext dapperContext)
        {
            _commonRepository = commonRepository;
            _dapperContext = dapperContext;
        }

        public async Task<bool> IsDeviceExists(string deviceId)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                // The CASE turns EXISTS into 1 or 0, which Dapper maps to true or false.
                var isDevice = await connection.QueryFirstOrDefaultAsync<bool>(@"Select case when exists(select 1 from AccessDevice where deviceId = @deviceId) then 1 else 0 end", new { deviceId = deviceId});
                return isDevice;
            }
        }

        public async Task<bool> AddNewDeviceAccess(DeviceInfo deviceInfo)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                // The id is fetched while the argument object is built, before the insert runs, so
                // a sequence row is used up even if the insert then fails. The method returns true
                // when at least one row was inserted.
                var emDevice = await connection.ExecuteAsync(@"Insert into AccessDevice(I, UserId, DeviceId, DeviceModel, UserAgent, DeviceToken) 
                                   Values (@Id, @userId, @deviceId, @deviceModel, @userAgent, @deviceToken)",
                    new { Id = await _commonRepository.GetAutoIncrementId(), userId = deviceInfo.UserId, deviceId = deviceInfo.DeviceId, deviceModel = deviceInfo.DeviceModel, userAgent = deviceInfo.UserAgent, deviceToken = deviceInfo.DeviceToken});
                
                return emDevice > 0;
            }
        }

        public async Task<List<DeviceToPump>> GetDeviceWithPump()
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                // Lists one entry per POSBankConfig row whose POSBank is active and has Var4 equal
                // to '2'. A null Var4 counts as '1', so those banks are left out.
                var list = await connection.QueryAsync<DeviceToPump>(@"Select conf.Pump PumpId, pb.C DeviceId
					          From CHXD.POSBankConfig Conf  
					          Inner Join CHXD.POSBank PB On PB.I=Conf.POSBank  
					          Where PB.EStatus=1 And Coalesce(PB.Var4, '1') = '2'");
                return list.AsList();
            }
        }
    }
}
