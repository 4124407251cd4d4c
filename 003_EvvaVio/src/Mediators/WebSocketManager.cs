/*
 * Holds one process-wide instance that owns the station's pump state and answers ServerAction
 * requests. Start loads pumps and the work shift through PumpConfigService, giving each new pump a
 * PumpLogsSubject and a PumpMediator, then runs ScanLogs on a timer. ScanLogs caches unseen pump
 * logs by TxnId, passes them to their pump's subject and hands written preset logs to the pump's
 * mediator. Execute serves that state, forwards pump commands to mediators, calls Agas over a new
 * TCP connection per request and pushes state to Pos clients.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Runtime.Caching;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Exceptions;
using EvvaVio.LoggerConfig;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Transaction;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Repository.Interface;
using EvvaVio.Services;
using EvvaVio.Utils;
using Newtonsoft.Json;

namespace EvvaVio.Mediators
{
    /// <summary>
    /// The server side of the service: the station's pumps, each with its PumpMediator and PumpLogsSubject,
    /// the open work shift, the data store (StationCache), the pump controller (Agas, JSON lines over TCP at
    /// Agas_Host "host:port") and the log scanner that hands new pump logs to their pump's subject, and
    /// a finished preset to its pump's mediator, every LogScannerInterval milliseconds.
    /// </summary>
    public class WebSocketManager : IMediator<ServerAction>
    {
        private const int DefaultAgasPort = 5555;
        private static readonly object InstantLock = new object();
        private static WebSocketManager _instant;

        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(WebSocketManager));
        /// <summary>
        /// All three maps are keyed by PumpId and filled together by LoadPumps; nothing here
        /// removes entries.
        /// </summary>
        private readonly ConcurrentDictionary<long, PumpConfig> _pumps = new ConcurrentDictionary<long, PumpConfig>();
        private readonly ConcurrentDictionary<long, PumpMediator> _mediators = new ConcurrentDictionary<long, PumpMediator>();
        private readonly ConcurrentDictionary<long, PumpLogsSubject> _subjects = new ConcurrentDictionary<long, PumpLogsSubject>();
        /// <summary>
        /// Keeps timer ticks from running ScanLogs concurrently.
        /// </summary>
        private readonly SemaphoreSlim _scanLock = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Replaced on each LoadPumps; GetWorkShift fills it only while it is null.
        /// </summary>
        private WorkShiftInfo _workShift;
        private Timer _logScanner;

        private WebSocketManager()
        {
        }

        public static IMediator<ServerAction> CreateInstant()
        {
            lock (InstantLock)
            {
                // The lock makes concurrent first calls share one instance.
                return _instant ??= new WebSocketManager();
            }
        }

        /// <summary>
        /// Loads the pumps and the work shift and starts the log scanner; runs once the Container is configured.
        /// </summary>
        public static async Task Start()
        {
            var manager = (WebSocketManager)CreateInstant();
            await manager.LoadPumps();
            // Milliseconds; 5000 when the setting is missing or null, and Convert.ToInt32 also
            // accepts a numeric string.
            var interval = Convert.ToInt32(Container.Configuration.TryGetValue("LogScannerInterval", out var value) && value != null ? value : 5000);
            // Calling Start again replaces the timer rather than adding a second scanner.
            manager._logScanner?.Dispose();
            // Due time 0 scans at once; the returned task is discarded, so ScanLogs catches its
            // own errors.
            manager._logScanner = new Timer(_ => { _ = manager.ScanLogs(); }, null, 0, interval);
        }

        public PumpLogsSubject GetSubject(long pumpId) => _subjects.TryGetValue(pumpId, out var subject) ? subject : null;

        public async Task<T> Execute<T>(ServerAction action, params object[] objs)
        {
            switch (action)
            {
                case ServerAction.UpdateParameter:
                    await LoadPumps();
                    break;
                case ServerAction.GetPumps:
                    // The device id is objs[1], not objs[0]; without it every pump is returned.
                    return (T)(object)GetPumps(objs.Length > 1 ? (string)objs[1] : null);
                case ServerAction.GetPumpWithPumpId:
                    // A null id or an unknown pump gives null instead of throwing.
                    return (T)(object)(objs[0] != null && _pumps.TryGetValue(Convert.ToInt64(objs[0]), out var pump) ? pump : null);
                case ServerAction.GetPumpLogByPumpId:
                    return (T)(object)(GetSubject(Convert.ToInt64(objs[0]))?.GetLogs()?.ToList() ?? new List<PumpLog>());
                case ServerAction.GetWorkShift:
                    return (T)(object)(_workShift ??= await Container.Resolve<PumpConfigService>().GetCurrentWorkShift());
                case ServerAction.GetState:
                    // T must be object, because GetState returns an anonymous type.
                    return (T)GetState((string)objs[0]);
                case ServerAction.SendCommandToPump:
                    // objs[0] is the pump id, objs[1] the PumpAction, and the rest are passed on
                    // to the mediator.
                    if (!_mediators.TryGetValue(Convert.ToInt64(objs[0]), out var mediator))
                    {
                        throw new StationException(Response.PumpNotFound);
                    }

                    return await mediator.Execute<T>((PumpAction)objs[1], objs.Skip(2).ToArray());
                case ServerAction.SendToAgas:
                    // A string is sent unchanged, anything else as JSON; objs[1] is an optional
                    // tag used only in the logs.
                    return (T)(object)await SendToAgas(objs[0] as string ?? JsonConvert.SerializeObject(objs[0]), objs.Length > 1 ? (string)objs[1] : null);
                case ServerAction.SendPumpStateToClient:
                    var connections = ConnectionManager<WebSocket>.GetInstant();
                    // Each Pos client gets state filtered by its own DeviceId; a client with a
                    // null DeviceId gets every pump.
                    foreach (var client in connections.GetAllConnection().Where(client => client.ClientType == ClientType.Pos))
                    {
                        connections.SendMessage(client.ConnectionId, ResponseBase.Ok(nameof(ServerAction.SendPumpStateToClient), GetState(client.DeviceId)));
                    }

                    break;
                case ServerAction.AccessData:
                    return StationCache.Instance().Get<T>((string)objs[0]);
                case ServerAction.UpdateDataWithKey:
                    // Casting to dynamic binds TValue to the value's runtime type; objs[2]
                    // optionally supplies a CacheItemPolicy.
                    StoreData((string)objs[0], (dynamic)objs[1], objs.Length > 2 ? (CacheItemPolicy)objs[2] : null);
                    break;
                case ServerAction.RemoveData:
                    StationCache.Instance().Remove((string)objs[0]);
                    break;
            }

            return default;
        }

        private async Task LoadPumps()
        {
            var pumpConfigService = Container.Resolve<PumpConfigService>();
            _workShift = await pumpConfigService.GetCurrentWorkShift();
            foreach (var pump in await pumpConfigService.GetAllPumpConfigs())
            {
                // TryAdd keeps the device list from the first load; later reloads leave it
                // unchanged.
                GlobalData.PumpConfigsGroup.TryAdd(pump.PumpId, pump.Devices ?? new List<string>());
                // A known pump keeps its subject and mediator; only its config is replaced and
                // pushed to the mediator as UpdateState.
                if (_mediators.TryGetValue(pump.PumpId, out var mediator))
                {
                    _pumps[pump.PumpId] = pump;
                    await mediator.Execute<object>(PumpAction.UpdateState, pump);
                    continue;
                }

                // The new subject and mediator share this same PumpConfig instance with _pumps.
                var subject = new PumpLogsSubject(pump);
                _pumps[pump.PumpId] = pump;
                _subjects[pump.PumpId] = subject;
                _mediators[pump.PumpId] = new PumpMediator(subject, pump);
            }
        }

        /// <summary>
        /// The station's pumps, or those linked to the device.
        /// </summary>
        private List<PumpConfig> GetPumps(string deviceId)
        {
            // With a device given, a pump absent from PumpConfigsGroup is left out; the result is
            // ordered by PumpNo.
            return _pumps.Values
                .Where(pump => deviceId == null || (GlobalData.PumpConfigsGroup.TryGetValue(pump.PumpId, out var devices) && devices.Contains(deviceId)))
                .OrderBy(pump => pump.PumpNo).ToList();
        }

        private object GetState(string deviceId)
        {
            // Shift stays null until a load or GetWorkShift has set it.
            return new { Pumps = GetPumps(deviceId), Shift = _workShift };
        }

        private static void StoreData<TValue>(string key, TValue value, CacheItemPolicy policy)
        {
            var cache = StationCache.Instance();
            // Update for an existing key, Add otherwise, so one call both inserts and overwrites.
            if (cache.CheckExist(key))
            {
                cache.Update(key, value, policy);
            }
            else
            {
                cache.Add(key, value, policy);
            }
        }

        /// <summary>
        /// Sends one JSON request to the pump controller and returns its JSON reply line.
        /// </summary>
        private async Task<string> SendToAgas(string request, string tag)
        {
            // Without a colon the port is 5555; otherwise the text after the first colon is
            // parsed, and a non-numeric port makes int.Parse throw.
            var host = Container.GetConfiguration<string>("Agas_Host").Split(':');
            _logger.Trace("[SendToAgas]: {0} request: {1}", tag, request);
            using (var client = new TcpClient())
            {
                await client.ConnectAsync(host[0], host.Length > 1 ? int.Parse(host[1]) : DefaultAgasPort);
                client.ReceiveTimeout = 30 * 1000;
                using (var stream = client.GetStream())
                using (var reader = new StreamReader(stream, Encoding.UTF8))
                {
                    // The newline ends the request; the reply is one line, or null if the
                    // connection closes first.
                    var bytes = Encoding.UTF8.GetBytes(request + "\n");
                    await stream.WriteAsync(bytes, 0, bytes.Length);
                    var response = await reader.ReadLineAsync();
                    _logger.Trace("[SendToAgas]: {0} response: {1}", tag, response);
                    return response;
                }
            }
        }

        /// <summary>
        /// Stores the pump logs not yet stored and hands them to their pump's subject.
        /// </summary>
        private async Task ScanLogs()
        {
            // WaitAsync(0) never waits: a tick that arrives during a running scan returns at once
            // and is not queued.
            if (!await _scanLock.WaitAsync(0)) return;
            try
            {
                var cache = StationCache.Instance();
                var newLogs = (await Container.Resolve<PumpLogService>().GetPumpLogs())
                    .Where(log => !cache.CheckExist(log.TxnId)).ToList();
                foreach (var log in newLogs)
                {
                    // The log query gives no AmountCal: a new log is to be paid at its amount.
                    log.AmountCal = log.Amount;
                    // Cached before the subjects are notified, so a later failure in this scan
                    // does not make the log new again next time.
                    cache.Add(log.TxnId, log);
                }

                // Each subject gets one UpdateLogs call with all its new logs; logs of a pump
                // without a subject stay cached but reach no subject.
                foreach (var group in newLogs.GroupBy(log => log.PumpId))
                {
                    var subject = GetSubject(group.Key);
                    if (subject != null) await subject.UpdateLogs(group.ToList());
                }

                // A preset is over once the controller has written its log: the pump's mediator completes it.
                var presets = _pumps.Values.Where(pump => pump.TxnIdPreset != null).ToList();
                var pumpLogRepository = presets.Count > 0 ? Container.Resolve<IPumpLogRepository>() : null;
                foreach (var pump in presets)
                {
                    var presetLog = await pumpLogRepository.GetPresetPumpLog(pump.TxnIdPreset);
                    // A preset whose log is not written yet is checked again on the next tick.
                    if (presetLog != null) await _mediators[pump.PumpId].Execute<object>(PumpAction.CallBackPresetPayOff, presetLog);
                }
            }
            catch (Exception e)
            {
                _logger.Error("[ScanLogs]: {0}", e, e.Message);
            }
            finally
            {
                // Released in finally so that a failed scan does not block later ticks.
                _scanLock.Release();
            }
        }
    }
}
