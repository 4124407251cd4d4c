/*
 * Dispatches commands received over a WebSocket to handler methods of a single FunctionHandler
 * instance and wraps each outcome in a ResponseBase. On first use, the constructor scans the
 * class's public instance methods and keys each one that returns Task<object> or Task by its
 * [Command] name, or by its method name, with a compiled delegate. Invoke looks up the request's
 * Command, builds arguments from the connection id and the request Data, awaits the delegate and
 * maps the result or any exception to a response. Most handlers forward to services resolved from
 * Container or to mediator actions, and read or update the caller's connection entry.
 * GetCommandList reuses the same tables to describe each command with a sample payload.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Linq.Expressions;
using System.Net.WebSockets;
using System.Reflection;
using System.Threading.Tasks;
using JALBEZA;
using EvvaVio.Config;
using EvvaVio.CustomAttributes;
using EvvaVio.Enums;
using EvvaVio.Exceptions;
using EvvaVio.LoggerConfig;
using EvvaVio.Mediators;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Storage;
using EvvaVio.Repository.Interface;
using EvvaVio.Services;
using EvvaVio.Utils;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EvvaVio.WebSocketHandler
{
    public class FunctionHandler
    {
        /// <summary>
        /// Lazily created shared instance returned by GetInstant; the first call pays for the
        /// reflection scan and delegate compilation done in the constructor.
        /// </summary>
        private static FunctionHandler _instant;

        /// <summary>
        /// Mediator through which handlers run server actions, passing loosely typed arguments as
        /// an object array and naming the expected result type.
        /// </summary>
        private readonly IMediator<ServerAction>                           _manager;
        /// <summary>
        /// Registry of client connections keyed by connection Guid; handlers read the caller's
        /// entry (device id, focused pump, subscriber) and write it back with UpdateConnection.
        /// </summary>
        private readonly ConnectionManager<WebSocket>                      _connection;
        private readonly CustomLogger                                      _traceLogger = LoggerFactory.CreateTraceLogger();              
        /// <summary>
        /// Cache of command descriptions built on the first GetCommandList call and returned as is
        /// on every later call.
        /// </summary>
        private readonly List<object>                                      _methodDetails = new();
        private readonly CustomLogger                                      _logger = LoggerFactory.CreateLogger(typeof(FunctionHandler));

        /// <summary>
        /// The dictionaries below are field initializers, so they already exist when
        /// BuildMethodCache runs at the end of this constructor.
        /// </summary>
        private FunctionHandler()
        {
            _manager = WebSocketManager.CreateInstant();
            _connection = ConnectionManager<WebSocket>.GetInstant();
            BuildMethodCache();
        }
        public static FunctionHandler GetInstant()
        {
            return _instant ??= new FunctionHandler();
        }

        /// <summary>
        /// Command name to handler for methods returning Task&lt;object&gt;; Invoke checks this
        /// table before the no-result table.
        /// </summary>
        private readonly Dictionary<string, AsyncMethodInfo<Func<object, object[], Task<object>>>> _asyncWithResult = new();
        /// <summary>
        /// Command name to handler for methods returning plain Task; Invoke answers these with an
        /// Ok response that carries no data.
        /// </summary>
        private readonly Dictionary<string, AsyncMethodInfo<Func<object, object[], Task>>> _asyncNoResult = new();
        private void BuildMethodCache()
        {
            // Only the exact return types Task<object> and Task are kept, so Invoke, typed
            // Task<ResponseBase>, and the inherited object methods never become commands. If two
            // methods share a name, the later one written to the dictionary replaces the earlier
            // one.
            foreach (MethodInfo method in GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance))
            {
                // A command is reached under the name its [Command] carries.
                var name = method.GetCustomAttribute<CommandAttribute>()?.Name ?? method.Name;
                if (method.ReturnType == typeof(Task<object>))
                {
                    _asyncWithResult[name] = new AsyncMethodInfo<Func<object, object[], Task<object>>>
                    {
                        Method   = method,
                        Delegate = CreateTaskObjectDelegate(method)
                    };
                }
                else if (method.ReturnType == typeof(Task))
                {
                    _asyncNoResult[name] = new AsyncMethodInfo<Func<object, object[], Task>>
                    {
                        Method   = method,
                        Delegate = CreateTaskDelegate(method)
                    };
                }
            }
        }

        /// <summary>
        /// Compiles an open delegate of the form (instance, args) =&gt;
        /// ((DeclaringType)instance).Method((T0)args[0], (T1)args[1], ...), so each call skips
        /// reflection Invoke and any exception comes straight from the handler instead of being
        /// wrapped.
        /// </summary>
        private static Func<object, object[], Task<object>> CreateTaskObjectDelegate(MethodInfo method)
        {
            var instance   = Expression.Parameter(typeof(object), "instance");
            var parameters = Expression.Parameter(typeof(object[]), "args");
            // Each parameter i is read from args[i] and cast to its declared type. For a value
            // type this is an unbox, which fails on a null element, so the caller must pass an
            // array of exactly the parameter count with value-type slots filled, as
            // BuildParameters does.
            var args       = method.GetParameters().Select((p, i) => Expression.Convert(Expression.ArrayIndex(parameters, Expression.Constant(i)), p.ParameterType)).ToArray();
            Expression body;

            if (method.ReturnType == typeof(Task<object>))
            {
                // The handler already returns Task<object>, so the call itself is the lambda body.
                body = Expression.Call(Expression.Convert(instance, method.DeclaringType), method, args);
            }
            else
            {
                var call = Expression.Call(Expression.Convert(instance, method.DeclaringType), method, args);
                body = Expression.Call(typeof(FunctionHandler).GetMethod(nameof(TaskToTaskObject), BindingFlags.NonPublic | BindingFlags.Static), call);
            }
            return Expression.Lambda<Func<object, object[], Task<object>>>(body, instance, parameters).Compile();
        }
        /// <summary>
        /// Same shape as CreateTaskObjectDelegate, but for handlers returning plain Task, whose
        /// call result is returned directly.
        /// </summary>
        private static Func<object, object[], Task> CreateTaskDelegate(MethodInfo method)
        {
            var instance   = Expression.Parameter(typeof(object), "instance");
            var parameters = Expression.Parameter(typeof(object[]), "args");
            var args       = method.GetParameters().Select((p, i) => Expression.Convert(Expression.ArrayIndex(parameters, Expression.Constant(i)), p.ParameterType)).ToArray();
            var call       = Expression.Call(Expression.Convert(instance, method.DeclaringType), method, args);
            return Expression.Lambda<Func<object, object[], Task>>(call, instance, parameters).Compile();
        }
        /// <summary>
        /// Awaits a result-less task and yields null, letting it be consumed where a
        /// Task&lt;object&gt; is expected.
        /// </summary>
        private static async Task<object> TaskToTaskObject(Task task)
        {
            await task.ConfigureAwait(false);
            return null;
        }
        
        public async Task<ResponseBase> Invoke(Guid connectionId, ResponseBase request)
        {
            // The connection entry is looked up before the try block, so a failure here is not
            // turned into a response by the catches below.
            var client   = _connection.GetConnection(connectionId);
            _traceLogger.Trace("[ReceiveRequestFromClient]: Client: {0} - request: {1}", client.DeviceId, JsonConvert.SerializeObject(request));

            var response = new ResponseBase
            {
                Command = request.Command
            };

            try
            {
                // Lookup order decides the reply shape: with-result handlers reply Ok(command,
                // result), no-result handlers reply Ok(command), and an unknown command replies
                // Fail with Response.SystemError.
                if (_asyncWithResult.TryGetValue(request.Command, out var info))
                {
                    var methodInfo = info.Method;
                    var args       = BuildParameters(methodInfo, connectionId, request.Data);
                    var command    = request.Command;
                    var result     = await info.Delegate(this, args);
                    response       = ResponseBase.Ok(command, result);
                }
                else if (_asyncNoResult.TryGetValue(request.Command, out var info2))
                {
                    var methodInfo = info2.Method;
                    var args       = BuildParameters(methodInfo, connectionId, request.Data);
                    await info2.Delegate(this, args);
                    response = ResponseBase.Ok(request.Command);
                }
                else
                {
                    response = ResponseBase.Fail(request.Command, Response.SystemError);
                }
            }
            catch (StationWarningException exception)
            {
                response = ResponseBase.FromWarning(request.Command, exception);
                _logger.Warn("[Invoke]: {0}", exception, exception.Message);
            }
            catch (StationException exception)
            {
                response = ResponseBase.FromException(request.Command, exception);
                _logger.Error("[Invoke]: {0}", exception, exception.Message);
            }
            catch (Exception exception)
            {
                // The inner exception's message is preferred when present, so a wrapped failure
                // reports its underlying cause to the client.
                response = ResponseBase.Fail(request.Command, exception.InnerException?.Message ?? exception.Message);
                _logger.Error("[Invoke]: {0}", exception, exception.Message);
            }

            return response;
        }

        /// <summary>
        /// Fills arguments purely by parameter type, not by name: every Guid parameter gets the
        /// connection id, every string parameter gets Data as text, and every other parameter gets
        /// the whole Data converted to its type. For example GetHistoryQuota(Guid, int) with Data 5
        /// yields [connectionId, 5].
        /// </summary>
        private object[] BuildParameters(MethodInfo method, Guid connectionId, object requestData)
        {
            var parameters = method.GetParameters();
            // Parameterless handlers such as GetCommandList get an empty array, which matches
            // their compiled delegate reading no elements.
            if (parameters.Length == 0) return new object[0];

            var arguments = new object[parameters.Length];
            for (int i = 0; i < parameters.Length; i++)
            {
                var param = parameters[i];
                if (param.ParameterType == typeof(Guid))
                {
                    arguments[i] = connectionId;
                }
                else if (param.ParameterType == typeof(string))
                {
                    // A null Data gives a null string rather than an empty one.
                    arguments[i] = requestData?.ToString();
                }
                else
                {
                    // Null Data gives the type's default, e.g. 0 for the long pumpId of
                    // CreateQuotaTransaction, which keeps the delegate's unbox from failing.
                    arguments[i] = ConvertToTargetType(requestData, param.ParameterType);
                }
            }

            return arguments;
        }
        /// <summary>
        /// Converts the request payload to a handler's parameter type, trying the direct route
        /// first and falling back to a JSON round trip; an exception from the fallback propagates
        /// to Invoke's catch blocks.
        /// </summary>
        private object ConvertToTargetType(object input, Type targetType)
        {
            if (input == null) return targetType.IsValueType ? Activator.CreateInstance(targetType) : null;
            // A payload that already has the target type is passed through unchanged.
            if (targetType.IsInstanceOfType(input)) return input;
            
            object result;
            if (input is JToken token)
            {
                // JToken payloads (Data parsed by Newtonsoft) go through ToObject; e.g. JValue
                // "12" to long gives 12. If that throws, the token's text is deserialized again as
                // the target type.
                try { result = token.ToObject(targetType); }
                catch { result = JsonConvert.DeserializeObject(token.ToString(), targetType); }
            }
            else
            {
                // Non-JSON payloads try Convert.ChangeType first (e.g. a long 3 to int gives 3);
                // if that throws, the value is serialized to JSON and deserialized as the target
                // type.
                try { result = Convert.ChangeType(input, targetType); }
                catch { result = JsonConvert.DeserializeObject(JsonConvert.SerializeObject(input), targetType); }
            }

            return result;
        }

        /// <summary>
        /// Applies new server parameters, then broadcasts the refreshed pump list and shift to
        /// every other connection; the sender only receives Invoke's Ok reply.
        /// </summary>
        [Command("UpdateServerConfig")]
        public async Task UpdateServerConfig(Guid connectionId, OpenNewWorkShiftRequest request)
        {
            _logger.Info("[UpdateServerConfig]: update server config: {0}", request);
            // The parameter update is awaited before the pump list is read, and the call pauses
            // half a second in between, so the broadcast list is fetched only after the update has
            // returned.
            await _manager.Execute<object>(ServerAction.UpdateParameter, new object[] { request });
            await Task.Delay(500);
            // Fetches pumps with arguments 1 and a null device id, unlike GetPumpConfigFromAgas,
            // which passes the caller's device id.
            var pumpConfigs = await _manager.Execute<List<PumpConfig>>(ServerAction.GetPumps, new object[] { 1, null });
            _connection.BroadCastWithoutConnectionId(connectionId, new ResponseBase
                                                         {
                                                             Command = "UpdateServerConfig",
                                                             Data = new
                                                                    {
                                                                        Pumps   = pumpConfigs,
                                                                        Shift  = request.WorkShift,
                                                                        Message = "Server config đã được cập nhật. Danh sách vòi bơm mới."
                                                                    },
                                                             Message = Response.ConfigSuccess.Message,
                                                             Code  = Response.ConfigSuccess.Code
                                                         });
        }

        /// <summary>
        /// Moves the caller's log subscription from one pump to another and returns the requested
        /// new pump number whether or not either pump command succeeded.
        /// </summary>
        [Command("ChangePump")]
        public async Task<object> ChangePump(Guid connectionId, ChangePumpRequest request)
        {
            var client = _connection.GetConnection(connectionId);
            try
            {
                // OldPump 0 means the client's currently focused pump; a failure to stop the old
                // subscription is swallowed so the switch still proceeds.
                await _manager.Execute<object>(ServerAction.SendCommandToPump, new object[]
                                                                               {
                                                                                   request.OldPump == 0 ? client.PumpFocus : request.OldPump,
                                                                                   PumpAction.StopReceiveLog,
                                                                                   client.Subscriber
                                                                               });
            }
            catch (Exception)
            {
                //ignore
            }

            try
            {
                await _manager.Execute<object>(ServerAction.SendCommandToPump, new object[]
                                                                               {
                                                                                   request.NewPump,
                                                                                   PumpAction.StartReceiveLog,
                                                                                   client.Subscriber
                                                                               });
                // The focus is updated and stored only after StartReceiveLog succeeds; if it
                // throws, the connection entry keeps its previous focus.
                client.PumpFocus = request.NewPump;
                _connection.UpdateConnection(connectionId, client);
            }
            catch (Exception)
            {
                // ignored
            }

            return request.NewPump;
        }

        /// <summary>
        /// Registered as "ChangePumpConfig", not under the method name; BuildParameters converts
        /// the whole Data into the list of pump ids.
        /// </summary>
        [Command("ChangePumpConfig")]
        public async Task<object> UpdatePumpConfig(Guid connectionId, List<long> pumpIds)
        {
            return await Container.Resolve<PumpConfigService>().UpdatePumpConfig(connectionId, pumpIds);
        }

        [Command("CreateQr")]
        public async Task<object> CreateQr(Guid connectionId, string txnId)
        {
            var data = await Container.Resolve<PumpLogService>().GenerateQrCode(connectionId, txnId);
            return data;
        }

        /// <summary>
        /// No-result command: the client gets an Ok with no data, and any outcome of the payment
        /// check is left to the service.
        /// </summary>
        [Command("CheckOrder")]
        public async Task CheckOrder(Guid connectionId, string txnId)
        {
            await Container.Resolve<PumpLogService>().CheckPaymentStatus(txnId, connectionId);
        }

        [Command("ConfirmPayment")]
        public async Task<object> ConfirmPayment(Guid connectionId, PaymentRequest request)
        {
            return await Container.Resolve<PumpLogService>().ConfirmPayment(connectionId, request);
        }

        [Command("GetTaxCode")]
        public async Task<object> GetTaxCode(Guid connectionId, SearchTaxRequest taxCode)
        {
            return await Container.Resolve<TransactionService>().GetBritetorTaxInfo(connectionId, taxCode);
        }

        [Command("SendLoyalty")]
        public async Task SendLoyalty(Guid connectionId, LoyaltyData loyalty)
        {
            await Container.Resolve<TransactionService>().SendLoyaltyData(connectionId, loyalty);
        }

        [Command("UpdateLicenceId")]
        public async Task UpdateLicenceId(Guid connectionId, UpdateLicenceId licence)
        {
            await Container.Resolve<PumpLogService>().UpdateLicenceId(connectionId, licence.LicenceId, licence.TxnId);
        }

        /// <summary>
        /// Loads the pump log for the transaction and type against the caller's stored connection
        /// id, then saves it back through UpdatePumpLog with a null second argument.
        /// </summary>
        [Command("AssignToHandle")]
        public async Task AssignToHandle(Guid connectionId, AssignHandleRequest assignHandleRequest)
        {
            var client = _connection.GetConnection(connectionId);
            var data   = await CommonService.GetPumpLog(assignHandleRequest.TxnId, client.ConnectionId, assignHandleRequest.TranType);
            await CommonService.UpdatePumpLog(data, null);
        }

        [Command("RemoveAssigned")]
        public async Task RemoveAssigned(Guid connectionId, string txnId)
        {
            var service = Container.Resolve<PumpLogService>();
            var client  = _connection.GetConnection(connectionId);
            await service.RemoveAssigned(txnId, client.ConnectionId);
        }

        /// <summary>
        /// Returns this device's pump configs enriched with price and status from Agas; an empty
        /// local list is returned at once without contacting Agas.
        /// </summary>
        [Command("GetPumpConfigFromAgas")]
        public async Task<object> GetPumpConfigFromAgas(Guid connectionId)
        {
            var client      = _connection.GetConnection(connectionId);
            var pumpConfigs = await _manager.Execute<List<PumpConfig>>(ServerAction.GetPumps, new object[] { 1, client.DeviceId });
            if (pumpConfigs.Count == 0)
            {
                return pumpConfigs;
            }

            // The id sent for each pump is PumpNo when the AGAS_SCHEMA setting is "dbo", otherwise
            // PumpId; the same rule is applied when matching the reply below, so both sides must
            // agree.
            object @params = new
                             {
                                 requeststatus = "requeststatus",
                                 deviceid       = pumpConfigs.Select(config => new { PumpNo = Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo" ? config.PumpNo : config.PumpId }).ToList(),
                                 requestdate    = localsetting.SQLgetDate()
                             };
            string data = await _manager.Execute<string>(ServerAction.SendToAgas, new []{@params, "GetPumpConfigFromAgas"});
            Console.WriteLine($"debug: ---{data}");
            try
            {
                var jsonObject = JObject.Parse(data);
                // Any statuscode other than "00", including a missing one, raises a
                // StationException, which Invoke turns into a response through FromException.
                if (jsonObject["statuscode"]?.ToObject<string>() != "00")
                {
                    throw new StationException(Response.AgasFailed, "Lấy cấu hình vòi từ Agas thất bại");
                }

                var agasPumpConfigs = jsonObject["data"]?.ToObject<List<AgasPumpConfig>>();
                bool pumpNumbers = Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo";
                // Keeps only local pumps that Agas reported, then copies price, status and message
                // from the matching Agas entry onto each kept config, so pumps unknown to Agas are
                // dropped from the result.
                pumpConfigs = pumpConfigs.Where(p => agasPumpConfigs.Any(a => a.pumpid == (pumpNumbers ? p.PumpNo : p.PumpId))).ToList();
                foreach (var pumpConfig in pumpConfigs)
                {
                    var agasPumpConfig = agasPumpConfigs.Find(config => config.pumpid == (pumpNumbers ? pumpConfig.PumpNo : pumpConfig.PumpId));
                    pumpConfig.SalePrice            = agasPumpConfig.saleprice;
                    pumpConfig.AgasStatus           = agasPumpConfig.status;
                    pumpConfig.AgasStatusDescription = agasPumpConfig.message;
                }

                return pumpConfigs;
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                // The exception is printed and rethrown unchanged, so Invoke's catch blocks still
                // build the client's error response.
                throw;
            }
        }

        /// <summary>
        /// Read-modify-write of the focused pump's quota data: it is fetched with AccessData,
        /// flagged for invoice export with the request's tax and vehicle info, then written back
        /// with SaveQuotaTransaction.
        /// </summary>
        [Command("SetupAutoCreateInvoice")]
        public async Task SetupAutoCreateInvoice(Guid connectionId, CreateInvoiceRequest request)
        {
            var client      = _connection.GetConnection(connectionId);
            var quotaInfo   = await _manager.Execute<PresetDataStore>(ServerAction.SendCommandToPump, new object[] { client.PumpFocus, PumpAction.AccessData });
            quotaInfo.IsExportInvoice = true;
            quotaInfo.TaxInfo         = request.TaxInfo;
            quotaInfo.VehicleInfo     = request.VehicleInfo;
            await _manager.Execute<PresetDataStore>(ServerAction.SendCommandToPump, new object[] { client.PumpFocus, PumpAction.SaveQuotaTransaction, quotaInfo });
        }

        /// <summary>
        /// Releases the caller's log subscription on the focused pump, if any, then starts a quota
        /// session on the requested pump and returns the resulting PresetDataStore.
        /// </summary>
        [Command("CreateQuotaTransaction")]
        public async Task<object> CreateQuotaTransaction(Guid connectionId, long pumpId)
        {
            var client = _connection.GetConnection(connectionId);
            // PumpFocus 0 means no pump is focused, so there is no subscription to stop; a failure
            // to stop is swallowed so the quota can still start.
            if (client.PumpFocus != 0)
            {
                try
                {
                    await _manager.Execute<object>(ServerAction.SendCommandToPump, new object[]
                                                                                   {
                                                                                       client.PumpFocus,
                                                                                       PumpAction.StopReceiveLog,
                                                                                       client.Subscriber
                                                                                   });
                }
                catch (Exception)
                {
                    // ignore
                }
            }
            
            _connection.UpdateConnection(connectionId, client);
            try
            {
                // A fresh PresetDataStore seeded with the caller's device id and the target pump
                // id is handed to StartQuota; the pump's reply is returned as the command result.
                return await _manager.Execute<PresetDataStore>(ServerAction.SendCommandToPump, new object[]
                                                                                               {
                                                                                                   pumpId, PumpAction.StartQuota, new PresetDataStore
                                                                                                                                  {
                                                                                                                                      DeviceId = client.DeviceId,
                                                                                                                                      PumpId   = pumpId
                                                                                                                                  }
                                                                                               });
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
        }

        [Command("GetBritetorInfo")]
        public async Task<object> GetBritetorInfo(Guid connectionId, GetBritetorInfoRequest request)
        {
            return await Container.Resolve<TransactionService>().GetBritetorInfoWithoutSession(connectionId, request);
        }

        /// <summary>
        /// The service call's return value, if any, is not awaited; a completed task is returned,
        /// so Invoke replies Ok as soon as the call returns.
        /// </summary>
        [Command("PresetPumpLog")]
        public Task PresetPumpLog(Guid connectionId, PresetRequest preset)
        {
            Container.Resolve<TransactionService>().PresetPumpLog(connectionId, preset);
            return Task.FromResult(0);
        }

        /// <summary>
        /// Same pattern as PresetPumpLog, using the service variant that works without a session.
        /// </summary>
        [Command("PresetPumpLogWithoutSession")]
        public Task PresetPumpLogWithoutSession(Guid connectionId, PresetRequest preset)
        {
            Container.Resolve<TransactionService>().PresetPumpLogWithoutSession(connectionId, preset);
            return Task.FromResult(0);
        }

        /// <summary>
        /// Stops the quota on the given pump for the caller's device, clears the caller's focus to
        /// 0, and then asks the server to send pump state to clients.
        /// </summary>
        [Command("StopQuotaTransaction")]
        public async Task StopQuotaTransaction(Guid connectionId, long pumpId)
        {
            var client = _connection.GetConnection(connectionId);
            _connection.UpdateConnection(connectionId, client);
            await _manager.Execute<object>(ServerAction.SendCommandToPump, new object[] { pumpId, PumpAction.StopQuota, client.DeviceId, false });
            client.PumpFocus = 0;
            await _manager.Execute<object>(ServerAction.SendPumpStateToClient);
        }
        
        [Command("CreateInvoice")]
        public async Task<object> CreateInvoice(Guid connectionId, CreateInvoiceRequest createInvoiceRequest)
        {
            return await Container.Resolve<TransactionService>().CreateEInvoice(connectionId, createInvoiceRequest);
        }
        
        /// <summary>
        /// The connection id is discarded; the lookup depends only on the transaction id.
        /// </summary>
        [Command("GetQuotaByTxnId")]
        public async Task<object> GetQuotaByTxnId(Guid _, string txnId)
        {
            var pumpLogService = Container.Resolve<PumpLogService>();
            return await pumpLogService.GetPumpLogByTxnId(txnId);
        }
        
        /// <summary>
        /// The shift key is built as "WorkShiftCode-WorkShiftNo", e.g. code "A" and number 2 give
        /// "A-2", and is passed with duringTime, 30, true and the caller's device id.
        /// </summary>
        [Command("GetHistoryQuota")]
        public async Task<object> GetHistoryQuota(Guid connectionId, int duringTime)
        {
            var client         = _connection.GetConnection(connectionId);
            var pumpLogService = Container.Resolve<PumpLogService>();
            var shift          = await _manager.Execute<WorkShiftInfo>(ServerAction.GetWorkShift);
            return await pumpLogService.GetPumpLogs(duringTime, 30, $"{shift.WorkShiftCode}-{shift.WorkShiftNo}", true, client.DeviceId);
        }

        /// <summary>
        /// Registered as "GetCustomerWithId"; the string parameter receives the whole Data as the
        /// customer id.
        /// </summary>
        [Command("GetCustomerWithId")]
        public async Task<object> GetCustomerInfo(Guid connectionId, string customerId)
        {
            return await Container.Resolve<ICustomerRepository>().GetTaxWithCustomerId(customerId);
        }
        
        /// <summary>
        /// Products are looked up for the current work shift's id, fetched through the mediator on
        /// each call.
        /// </summary>
        [Command("GetOtherProduct")]
        public async Task<object> GetOtherProduct(Guid connectionId)
        {
            var productRepository = Container.Resolve<IProductRepository>();
            var workShiftId       = await _manager.Execute<WorkShiftInfo>(ServerAction.GetWorkShift);
            return await productRepository.GetOtherProducts(workShiftId.WorkShiftId);
        }

        /// <summary>
        /// Returns the caller's connection id, focused pump and device id together with the server
        /// state reported for that device.
        /// </summary>
        [Command("GetConnectionState")]
        public async Task<object> GetConnectionState(Guid connectionId)
        {
            var client = _connection.GetConnection(connectionId);
            return new
                   {
                       ConnectionId = connectionId,
                       PumpFocus    = client.PumpFocus,
                       DeviceId     = client.DeviceId,
                       Data         = await _manager.Execute<object>(ServerAction.GetState, new object[]{ client.DeviceId})
                   };
        }

        [Command("CreateNewOrder")]
        public async Task<object> CreateNewOrder(Guid connectionId, CreateOrderRequest createOrderRequest)
        {
            var client = _connection.GetConnection(connectionId);
            return await Container.Resolve<PumpLogService>().CreateNewOrder(createOrderRequest, client);
        }

        [Command("GetOrderInfo")]
        public async Task<object> GetOrderInfo(Guid connectionId, string orderCode)
        {
            return await Container.Resolve<TransactionService>().GetOrderInfo(connectionId, orderCode);
        }

        [Command("SaveInvoiceInfo")]
        public async Task<object> SaveInvoiceInfo(Guid connectionId, CreateInvoiceRequest request)
        {
            return await Container.Resolve<PumpLogService>().SaveInvoiceInfo(request);
        }

        /// <summary>
        /// The service result is wrapped in an already completed task rather than awaited.
        /// </summary>
        [Command("GetInvoiceInfo")]
         public Task<object> GetInvoiceInfo(Guid connectionId, string txnId)
        {
            return Task.FromResult<object>(Container.Resolve<PumpLogService>().GetInvoiceInfo(txnId));
        }

        [Command("RemoveInvoiceInfo")]
        public async Task<object> RemoveInvoiceInfo(Guid connectionId, string txnId)
        {
            return await Container.Resolve<PumpLogService>().RemoveInvoiceInfo(txnId);
        }

        /// <summary>
        /// Describes every registered command with a sample payload; the list is built once and
        /// reused, so handlers added to the tables afterwards would not appear.
        /// </summary>
        [Command("GetCommandList")]
        public Task<object> GetCommandList()
        {
            // A non-empty cache means the list was already built, so it is returned without
            // walking the tables again.
            if(_methodDetails.Count > 0)
            {
                return Task.FromResult<object>(_methodDetails);
            }

            // Async with result
            foreach (var method in _asyncWithResult)
            {
                AddMethodDetail(method.Key, method.Value.Method);
            }
        
            // Async without result
            foreach (var method in _asyncNoResult)
            {
                AddMethodDetail(method.Key, method.Value.Method);
            }

            return Task.FromResult<object>(_methodDetails);
        }

        /// <summary>
        /// Records one command with a payload skeleton shaped by its parameters: none gives null, a
        /// single Guid gives null, a single other parameter gives its sample value, and several
        /// give a dictionary of parameter name to sample, skipping Guids. For example
        /// CreateQr(Guid, string txnId) gives { "txnId": "txnId" }.
        /// </summary>
        private void AddMethodDetail(string command, MethodInfo methodInfo)
        {
            // GetCommandList is kept out of its own listing.
            if (command == nameof(GetCommandList)) return;
            var parameters = methodInfo.GetParameters();
            dynamic parameter;
            switch(parameters.Length)
            {
                case 0:
                    parameter = null;
                    break;
                case 1:
                    var param = parameters[0];
                    parameter = param.ParameterType == typeof(Guid) ? null : SetupRequest(param.ParameterType, param.Name);
                    break;
                default:
                    var dict  = new Dictionary<string, dynamic>();
                    foreach (var p in parameters)
                    {
                        if(p.ParameterType == typeof(Guid)) continue;
                        dict[p.Name] = SetupRequest(p.ParameterType, p.Name);
                    }
                    parameter = dict;
                    break;
            }
        
            _methodDetails.Add(new ResponseBase
                               {
                                   Command = command,
                                   Data    = parameter
                               });
        }

        /// <summary>
        /// Builds an example value for a type: strings become the property or parameter name,
        /// nullable types use their underlying type, primitives and DateTime stay at their default,
        /// generic types become a one-element List of a sample of their first type argument, and
        /// other classes get every public property filled recursively.
        /// </summary>
        private dynamic SetupRequest(Type type, string nameProperty)
        {
            if (type == typeof(string))
            {
                return nameProperty;
            }

            var obj = Activator.CreateInstance(type);
            var underlyingType = Nullable.GetUnderlyingType(type);
            switch (underlyingType)
            {
                case not null:
                {
                    // A nullable such as int? is described by its underlying type, so it yields 0
                    // rather than null.
                    return SetupRequest(underlyingType, nameProperty);
                }

                case null when type.IsPrimitive || type.IsArray || type == typeof(DateTime):
                {
                    return obj;
                }
            }

            if (type.IsGenericType)
            {
                // Only the first generic argument is used, so List<long> yields a list holding a
                // single 0.
                var genericType = type.GetGenericArguments().First();
                var genericObj  = SetupRequest(genericType, genericType.Name);
                var listType    = typeof(List<>).MakeGenericType(genericType);
                var list        = Activator.CreateInstance(listType);
                listType.GetMethod("Add")?.Invoke(list, new[] { genericObj });
                return list;
            }

            foreach (var prop in type.GetProperties())
            {
                // Each property is filled with a sample named after the property, so string
                // properties hold their own names in the output.
                prop.SetValue(obj, SetupRequest(prop.PropertyType, prop.Name));
            }
            
            return obj;
        }

        /// <summary>
        /// Forwards the request to the plate recognition service; the handler does not read the
        /// connection.
        /// </summary>
        [Command("RecognizeLicensePlate")]
        public async Task<object> RecognizeLicensePlate(Guid connectionId, LicensePlateRecognitionRequest request)
        {
            return await Container.Resolve<LicensePlateRecognitionService>().RecognizeLicensePlate(request);
        }
    }
}
