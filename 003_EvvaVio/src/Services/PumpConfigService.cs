using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.WebSockets;
using System.Threading.Tasks;
using EvvaVio.CustomAttributes;
using EvvaVio.LoggerConfig;
using EvvaVio.Repository.Interface;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Mediators;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Utils;

namespace EvvaVio.Services
{
    [Service]
    public class PumpConfigService
    {
        private readonly IPumpConfigRepository _pumpConfigRepository;
        private readonly IWorkShiftRepository _workShiftRepository;
        private readonly IDeviceConfigRepository _deviceConfigRepository;
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(PumpConfigService));
        private readonly IMediator<ServerAction> _webSocketManager = WebSocketManager.CreateInstant();
        

        public PumpConfigService(IPumpConfigRepository pumpConfigRepository, IWorkShiftRepository workShiftRepository,
            IDeviceConfigRepository deviceConfigRepository)
        {
            _pumpConfigRepository = pumpConfigRepository;
            _workShiftRepository = workShiftRepository;
            _deviceConfigRepository = deviceConfigRepository;
        }

        /// <summary>
        /// Brings the device's pumps in line with pumpIds. pumpIds is changed here: after the loop
        /// it holds only ids not yet linked to this device.
        /// </summary>
        public async Task<IEnumerable<PumpConfig>> UpdatePumpConfig(Guid connectionId,List<long> pumpIds)
        {
            var connection = ConnectionManager<WebSocket>.GetInstant();
            var client = connection.GetConnection(connectionId);
            _logger.Info("[UpdatePumpConfig]: Data: {0}, {1}", pumpIds, connectionId);
            //Danh sách vòi xăng trong hệ thống
            var pumpList = await _webSocketManager.Execute<List<PumpConfig>>(ServerAction.GetPumps, 1);
            // This query runs here, before the loop below changes pumpIds. It filters on the
            // ids as they were passed in.
            var newPumpConfig = pumpList.Where(pumpConfig => pumpIds.Contains(pumpConfig.PumpId)).ToList();
            var oldPumpIds = new List<long>();
            //Danh sách DeviceToPump hiện tại
            foreach (KeyValuePair<long, List<string>> pair in GlobalData.PumpConfigsGroup)
            {
                var key = pair.Key;
                var value = pair.Value;
                // Pumps this device is not linked to are left alone.
                if (!value.Contains(client.DeviceId)) continue;
                if (!pumpIds.Contains(key))
                {
                    //Danh sách device có trong global nhưng không có trong danh sách pump mới gửi về
                    //Xóa pump config của deviceId đó => Huỷ subscribe
                    oldPumpIds.Add(key);
                    // Only the list inside the entry changes, not the dictionary, so iterating the
                    // dictionary can go on.
                    value.Remove(client.DeviceId);
                }
                else
                {
                    //Danh sách device trùng với danh sách mới nhận => Xoá khỏi list cần insert
                    pumpIds.Remove(key);
                }
            }

            //Insert pump mới
            UpdateDeviceGroupByPumpConfigId(pumpIds, client.DeviceId);
            // New links are stored first, then links for pumps no longer requested are deleted.
            await _pumpConfigRepository.UpdatePumpConfigsToDeviceId(pumpIds, client.DeviceId);
            await _pumpConfigRepository.DeletePumpConfigsWithDeviceId(oldPumpIds, client.DeviceId);
            return newPumpConfig;
        }

        //Cập nhật globalData
        public void UpdateDeviceGroupByPumpConfigId(List<long> pumpIds, string deviceId)
        {
            _logger.Info("[UpdateDeviceGroupByPumpConfigId]: Data: {0}, {1}", pumpIds, deviceId);
            foreach (var pumpId in pumpIds)
            {
                if (GlobalData.PumpConfigsGroup.TryGetValue(pumpId, out var deviceConfigs))
                {
                    if (!deviceConfigs.Contains(deviceId))
                    {
                        deviceConfigs.Add(deviceId);
                    }
                }
                else
                {
                    GlobalData.PumpConfigsGroup.TryAdd(pumpId, new List<string> {deviceId});
                }
            }
        }

        public async Task<List<PumpConfig>> GetAllPumpConfigs()
        {
            _logger.Info("[InitPumpConfig]: Init pump config");
            var pumpList = await _pumpConfigRepository.GetPumpConfigAvailable();
            var pumpAndDevices = new List<DeviceToPump>();
            //Kiểm tra cấu hình KTM: Nếu KTM mới updateDevice dựa trên cấu hình PRESET_X
            //Nếu Không xuống api lấy DeviceId
            if (Container.GetConfiguration<int>("KTM_SYSTEM") == 1)
            {
                pumpAndDevices = await _deviceConfigRepository.GetDeviceWithPump();
            }

            foreach (var pump in pumpList)
            {
                var deviceList = pumpAndDevices.Where(device => device.PumpId == pump.PumpId).Select(toPump => toPump.DeviceId).ToList();
                pump.Devices = deviceList;
            }

            return pumpList;
        }

        public async Task<WorkShiftInfo> GetCurrentWorkShift()
        {
            return await _workShiftRepository.GetCurrentWorkShiftInfo();
        }
    }
}
