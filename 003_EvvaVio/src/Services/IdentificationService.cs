/*
 * Admits a new WebSocket client by settling a device id for the socket, registering the socket in
 * the shared ConnectionManager under a fresh Guid, and returning that Guid with an InitConnection
 * response. When REQUIRED_AUTHENTICATE is on, the token is posted to a verification URL read from
 * system parameters. The device is then recorded and linked to pump configs in the repositories,
 * and the same pump ids are added to the in-memory device groups through PumpConfigService. For
 * POS clients, the current state is fetched through the mediator and returned with the response.
 */
using EvvaVio.CustomAttributes;
using EvvaVio.Repository;
using EvvaVio.Repository.Interface;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.WebSockets;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.LoggerConfig;
using EvvaVio.Mediators;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.Responses;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Utils;

namespace EvvaVio.Services
{
    [Service]
    public class IdentificationService
    {
        private readonly PumpConfigService _pumpConfigService;
        private readonly DeviceConfigRepository _deviceConfigRepository;
        private readonly PumpConfigRepository _pumpConfigRepository;
        private readonly ICommonRepository _commonRepository;
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(IdentificationService));
        /// <summary>
        /// Mediator used here only to ask for ServerAction.GetState for a device when a POS client
        /// connects.
        /// </summary>
        private readonly IMediator<ServerAction> _webSocketManager = WebSocketManager.CreateInstant();
        

        public IdentificationService(PumpConfigService pumpConfigService, DeviceConfigRepository deviceConfigRepository,
            PumpConfigRepository pumpConfigRepository, ICommonRepository commonRepository)
        {
            _pumpConfigService = pumpConfigService;
            _deviceConfigRepository = deviceConfigRepository;
            _pumpConfigRepository = pumpConfigRepository;
            _commonRepository = commonRepository;
        }

        /// <summary>
        /// An exception from token verification or the repositories propagates before a connection
        /// id is created, so a rejected client is not registered. pumpParam is stored as the
        /// client's PumpFocus and echoed back in the response data.
        /// </summary>
        public async Task<Tuple<Guid, ResponseBase>> ValidateConnected(WebSocket webSocket, string token,
            ClientType clientType, long pumpParam)
        {
            _logger.Info("[ValidateConnected]: Token received: {0}", !string.IsNullOrEmpty(token));
            var connection = ConnectionManager<WebSocket>.GetInstant();
            string deviceId;
            if (Container.GetConfiguration<bool>("REQUIRED_AUTHENTICATE"))
            {
                //Validate deviceId Khởi tạo khi công ty insert pump_config
                //Cấp quyền dựa trên deviceId
                
                //Xử lý check token
                var deviceInfo = await ValidateToken(token);
                var toPumpExists = await CheckExistsDeviceId(deviceInfo);
                // CheckExistsDeviceId writes the repository links first, and the returned ids are
                // then mirrored into the global pump groups so in-memory and stored mappings agree
                // for this device.
                _pumpConfigService.UpdateDeviceGroupByPumpConfigId(toPumpExists, deviceInfo.DeviceId);
                _logger.Info("[ValidateConnected]: deviceToPumps: {0}", toPumpExists);
                deviceId = deviceInfo.DeviceId;
            }
            else
            {
                // Without authentication, the raw token is taken as the device id, with no remote
                // check and no pump linking.
                deviceId = token;
            }
            var connectionId = Guid.NewGuid();

            var client = new ClientManager<WebSocket>(webSocket, connectionId, deviceId, ClientType.Pos);
            object status = null;
            // The client is registered under the new id before its subscriber, type and focus are
            // set. The constructor's ClientType.Pos is replaced by the caller's clientType two
            // lines below.
            connection.AddConnection(connectionId, client);
            client.Subscriber = new UserSubscriber(connectionId);
            client.ClientType = clientType;
            client.PumpFocus = pumpParam;
            // Only POS clients get a posState; for other client types it stays null in the
            // response data.
            if (client.ClientType == ClientType.Pos)
            {
                status = await _webSocketManager.Execute<object>(ServerAction.GetState, deviceId);
            }
            _logger.Info("[ValidateConnected]: ConnectionId: {0}, ClientType: {1}, PumpFocus: {2}",
                connectionId, clientType, client.PumpFocus);
            return new Tuple<Guid, ResponseBase>(connectionId, new ResponseBase
            {
                Command = "InitConnection",
                Code = Response.Success.Code,
                Message = "Thành công",
                Data = new { connectionId, clientType = (int)clientType, pumpFocus = client.PumpFocus, posState = status },
            });
        }

        /// <summary>
        /// Posts the token as a JSON object to the configured URL, and any non-success status
        /// raises HttpException. A null token is rejected before any request, while an empty string
        /// passes this check and is sent. On success, the body is read as AlsavoResponse and its
        /// Data is serialized and deserialized again, converting that untyped payload into a
        /// DeviceInfo.
        /// </summary>
        private async Task<DeviceInfo> ValidateToken(string token)
        {
            var client = new HttpClient();
            if (token == null)
            {
                _logger.Error("[ValidateToken]: Error: Token trống");
                throw new HttpException($"Token trống");
            }

            var myContent = JsonConvert.SerializeObject(new { token });
            // Looked up on every call; an empty or missing value stops verification.
            var verifyTokenUrl = await _commonRepository.GetSysParamConfig("STATION_VERIFY_TOKEN_URL");
            if (string.IsNullOrEmpty(verifyTokenUrl))
            {
                _logger.Error(
                    "[ValidateToken]: Error: Không thể xác nhận phiên làm việc vì thiếu cấu hình xác thực tới trung tâm");
                throw new HttpException(
                    "Không thể xác nhận phiên làm việc vì thiếu cấu hình xác thực tới trung tâm");
            }

            var requestMessage = new HttpRequestMessage
            {
                RequestUri = new Uri(verifyTokenUrl),
                Method = HttpMethod.Post,
                Content = new StringContent(myContent, Encoding.UTF8, "application/json")
            };
            var response = await client.SendAsync(requestMessage);
            if (!response.IsSuccessStatusCode)
            {
                _logger.Error("[ValidateToken]: Error: Token không hợp lệ");
                throw new HttpException($"Token không hợp lệ");
            }

            return JsonConvert.DeserializeObject<DeviceInfo>(
                JsonConvert.SerializeObject(
                    JsonConvert.DeserializeObject<AlsavoResponse>(await response.Content.ReadAsStringAsync()).Data));
        }

        /// <summary>
        /// Returns the pump config ids linked to this device, creating links when needed. A device
        /// not yet in device config is inserted and linked to every id from
        /// GetPumpConfigsWithShift. A known device that already has pump links returns them
        /// unchanged, and a known device with no links is linked to the full list.
        /// </summary>
        private async Task<List<long>> CheckExistsDeviceId(DeviceInfo deviceInfo)
        {
            var isExist = await _deviceConfigRepository.IsDeviceExists(deviceInfo.DeviceId);

            var pumpConfigIds = await _pumpConfigRepository.GetPumpConfigsWithShift();
            if (!isExist)
            {
                await _deviceConfigRepository.AddNewDeviceAccess(deviceInfo);
                await _pumpConfigRepository.UpdatePumpConfigsToDeviceId(pumpConfigIds, deviceInfo.DeviceId);
                return pumpConfigIds;
            }

            // nếu là lần 2 connection
            if (await _pumpConfigRepository.IsDeviceToPumpExist(deviceInfo.DeviceId))
            {
                return await _pumpConfigRepository.GetPumpConfigWithDeviceId(deviceInfo.DeviceId);
            }

            await _pumpConfigRepository.UpdatePumpConfigsToDeviceId(pumpConfigIds, deviceInfo.DeviceId);
            return pumpConfigIds;
        }
    }
}
