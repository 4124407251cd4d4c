/*
 * Runs one pump's preset and quota cycle. Execute dispatches each PumpAction to cache reads and
 * writes through the server mediator, to pushes of pump state to clients, and to calls to the pump
 * controller. The pump's PumpConfig and a per-pump cache entry under _quotaKey hold the shared
 * state. Preset and StartQuota fill that entry, StopQuota and HandleStopQuotaTransaction clear it,
 * and QuotaExpiredCallBack is written as a cache removal callback that acts only on expiry. When
 * the controller reports the end of a preset, CallBackPresetAction first clears the preset state
 * and then settles the amount, through a promotion, a points payment or a refund. It then writes
 * the result to the repository, broadcasts it, and may start loyalty and e-invoice work.
 */
using ADODB;
using JALBEZA;
using BusinessIntegrations;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.LoggerConfig;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using EvvaVio.Observer.Interface;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Repository.Interface;
using EvvaVio.Services;
using EvvaVio.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.WebSockets;
using System.Runtime.Caching;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using VALLENEX.Utilities;

namespace EvvaVio.Mediators
{
    /// <summary>
    /// Holds one pump's mutable config and one cache key. Every action for that pump goes through
    /// Execute, so the fields below are shared by all actions and by the expiry callback.
    /// </summary>
    public class PumpMediator : IMediator<PumpAction>
    {
        #region Props
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(PumpMediator));
        private readonly SemaphoreSlim _semaphoreSlim = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Server-side mediator used for all cache access (AccessData, UpdateDataWithKey,
        /// RemoveData), for controller calls (SendToAgas) and for state pushes
        /// (SendPumpStateToClient).
        /// </summary>
        private readonly IMediator<ServerAction> _server = WebSocketManager.CreateInstant();
        private readonly TransactionService _transactionService;
        private readonly IPumpLogRepository _pumpLogRepository;
        private readonly ICommonRepository _commonRepository;
        private readonly ISubject _pumpLogsSubject;
        /// <summary>
        /// Current state of the pump. UpdateException, UpdateState and quota expiry replace it
        /// whole, and other paths change DeviceUsing, TxnIdPreset and PumpStatus in place.
        /// </summary>
        private PumpConfig _pumpConfig;
        /// <summary>
        /// A state that arrived through UpdateState while the pump was Licensed. It is held here
        /// and applied only by QuotaExpiredCallBack.
        /// </summary>
        private PumpConfig _stateWaitingToUpdate;
        /// <summary>
        /// Cache key of this pump's PresetDataStore. For example, pump id 3 gives "Quota_3".
        /// </summary>
        private readonly string _quotaKey;
        #endregion

        /// <summary>
        /// Dependencies other than the two arguments come from the container, so the container must
        /// be set up before a mediator is built.
        /// </summary>
        public PumpMediator(ISubject pumpLogsSubject, PumpConfig pumpConfig)
        {
            _pumpLogsSubject = pumpLogsSubject;
            _pumpConfig = pumpConfig;
            _transactionService = Container.Resolve<TransactionService>();
            _pumpLogRepository = Container.Resolve<IPumpLogRepository>();
            _commonRepository = Container.Resolve<ICommonRepository>();
            // The key is fixed from the config given here. Later replacements of _pumpConfig do
            // not change it.
            _quotaKey = $"Quota_{_pumpConfig.PumpId}";
        }

        #region Functions
        /// <summary>
        /// Each case casts objs by position, so a wrong count or type throws, is logged and is
        /// rethrown. Cases that only break return string.Empty cast to T, which succeeds only when
        /// T is object or string.
        /// </summary>
        public async Task<T> Execute<T>(PumpAction action, params object[] objs)
        {
            try
            {
                switch (action)
                {
                    // Sends this pump's logs to every open connection, not only to the requester.
                    case PumpAction.GetPumpLogs:
                        var pumpLogsResponse = await GetData();
                        ConnectionManager<WebSocket>.GetInstant()
                            .BroadCast(pumpLogsResponse);
                        break;
                    // objs[0] is the log the controller reports at the end of the preset.
                    case PumpAction.CallBackPresetPayOff:
                        var pumpLog = (PumpLog)objs[0];
                        await CallBackPresetAction(pumpLog);
                        break;
                    // objs[0] holds the pumped amount, and the cached log under the same TxnId
                    // holds what was paid. The difference is refunded through the client
                    // connection in objs[1].
                    case PumpAction.RefundFuelOrder:
                        pumpLog = (PumpLog)objs[0];
                        var logSaved = await _server.Execute<PumpLog>(ServerAction.AccessData, pumpLog.TxnId);
                        Model.Communicate.ClientManager<WebSocket> client = (Model.Communicate.ClientManager<WebSocket>)objs[1];
                        await RefundFuelOrderPreset(logSaved, pumpLog, client);
                        break;
                    // Replaces the config at once, with no check of the pump status, unlike
                    // UpdateState.
                    case PumpAction.UpdateException:
                        _pumpConfig = (PumpConfig)objs[0];
                        break;
                    case PumpAction.UpdateState:
                        var state = (PumpConfig)objs[0];
                        // While the pump is Licensed, the new state is parked in
                        // _stateWaitingToUpdate and the current config stays. Clients get a state
                        // push in both branches.
                        if (_pumpConfig.PumpStatus == PumpStatus.Licensed)
                        {
                            _stateWaitingToUpdate = state;
                            await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                            break;
                        }
                        _pumpConfig = state;
                        await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                        break;
                    case PumpAction.StopQuota:
                        // objs[0] is the device id of the caller and objs[1] tells whether the
                        // controller has already ended the preset (its callback). The stored log is
                        // the one of the pump's preset, if any.
                        var log = _pumpConfig.TxnIdPreset == null ? null : await _server.Execute<PumpLog>(ServerAction.AccessData,
                            _pumpConfig.TxnIdPreset);
                        var connectionId = ConnectionManager<WebSocket>.GetInstant()
                            .FindConnectionByDeviceId((string)objs[0]);
                        // The pump is released when no preset log holds it or when the log's focus
                        // is the caller's connection.
                        if (log == null || log.ConnectionFocus == connectionId.ConnectionId) _pumpConfig.DeviceUsing = null;
                        // With false (a client's stop), the preset cache entry is not force-removed.
                        // It is cleared only if no store or preset is pending, or if the controller
                        // confirms the stop. The callback passes true and drops it.
                        await HandleStopQuotaTransaction((bool)objs[1]);
                        // Only a preset log that was found is marked Stop and written back under
                        // its TxnId.
                        if (log == null) break;
                        log.TransactionState = TransactionState.Stop;
                        await _server.Execute<object>(ServerAction.UpdateDataWithKey, log.TxnId, log);
                        break;
                    // objs[0] is the license, objs[1] the new PumpState, objs[3] the preset's
                    // TxnId and objs[4] whether to skip the hold check. objs[2] is not read.
                    case PumpAction.Preset:
                        // Validate license dev
                        var quotaDataStore = await _server.Execute<PresetDataStore>(ServerAction.AccessData,
                            _quotaKey);
                        // Without the skip flag, a pump that already HasAccess and is used by a
                        // device returns that store's PresetRequest unchanged. Otherwise the
                        // current quota is stopped first, and that stop throws if the controller
                        // refuses it.
                        if (!(bool)objs[4])
                        {
                            if (quotaDataStore.State == PumpState.HasAccess &&
                                _pumpConfig.DeviceUsing != null) return (T)((object)quotaDataStore.PresetRequest);
                            await HandleStopQuotaTransaction(false);
                        }
                        // The store was read before the stop, so writing it back below puts the
                        // entry in the cache again even if the stop removed it.
                        quotaDataStore.License = (string)objs[0];
                        quotaDataStore.State = (PumpState)objs[1];
                        quotaDataStore.StartTime = DateTime.UtcNow;
                        // TxnIdPreset links the pump to the preset log. StopQuota,
                        // HandleStopQuotaTransaction and ClearPresetState all read it.
                        _pumpConfig.TxnIdPreset = (string)objs[3];

                        await _server.Execute<PresetDataStore>(ServerAction.UpdateDataWithKey, _quotaKey,
                            quotaDataStore);
                        await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                        break;
                    case PumpAction.AccessData:
                        // Without a key, the pump's own preset store.
                        var currPresetRequest = await _server.Execute<PresetDataStore>(ServerAction.AccessData,
                            objs.Length > 0 ? (string)objs[0] : _quotaKey);
                        return (T)((object)currPresetRequest);
                    case PumpAction.StartQuota:
                        // objs[0] is the new preset store of the device that takes the pump: the
                        // device's connection now works on this pump.
                        var startStore = (PresetDataStore)objs[0];
                        var holder = ConnectionManager<WebSocket>.GetInstant().FindConnectionByDeviceId(startStore.DeviceId);
                        holder.PumpFocus = _pumpConfig.PumpId;
                        startStore.ConnectionId = holder.ConnectionId;
                        // DeviceUsing marks the pump as taken. The hold check in Preset and the
                        // release in StopQuota both read it.
                        _pumpConfig.DeviceUsing = startStore.DeviceId;
                        await _server.Execute<object>(ServerAction.UpdateDataWithKey, _quotaKey, startStore);
                        await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                        // Returns the store with ConnectionId filled in, so callers know which
                        // connection owns the quota.
                        return (T)(object)startStore;
                    // Overwrites the pump's store with objs[0] exactly as given and returns that
                    // same object.
                    case PumpAction.SaveQuotaTransaction:
                        await _server.Execute<object>(ServerAction.UpdateDataWithKey, _quotaKey, (PresetDataStore)objs[0]);
                        return (T)objs[0];
                    case PumpAction.SaveIdentityTransaction:
                        // objs[0] is the identified customer and objs[1] the vehicle's plate.
                        var identityStore = await _server.Execute<PresetDataStore>(ServerAction.AccessData, _quotaKey);
                        identityStore.BritetorInfo = (BritetorInfo)objs[0];
                        identityStore.License = (string)objs[1];
                        await _server.Execute<object>(ServerAction.UpdateDataWithKey, _quotaKey, identityStore);
                        break;
                    case PumpAction.PresetPumpLog:
                        // The controller took the preset objs[0]: the pump is held for it.
                        var presetStore = await _server.Execute<PresetDataStore>(ServerAction.AccessData, _quotaKey);
                        // Passing true skips the hold check in Preset, so the state becomes
                        // HasAccess with the stored license even while a device holds the pump.
                        return await Execute<T>(PumpAction.Preset, presetStore.License, PumpState.HasAccess, null, (string)objs[0], true);
                    case PumpAction.StartReceiveLog:
                        // objs[0] is the client's subscriber: it gets this pump's logs from now on.
                        await ((PumpLogsSubject)_pumpLogsSubject).Subscribe((IObserver)objs[0]);
                        break;
                    case PumpAction.StopReceiveLog:
                        _pumpLogsSubject.Detach((IObserver)objs[0]);
                        break;
                }

                return (T)((object)string.Empty);
            }
            catch (Exception e)
            {
                // Only the message and the exception are logged, and throw keeps the original
                // stack for the caller.
                _logger.Error(e.Message, e);
                throw;
            }
        }

        /// <summary>
        /// Reads every log the server holds for this pump id and wraps them in a SendPumpLogCommand
        /// success response.
        /// </summary>
        private async Task<ResponseBase> GetData()
        {
            var pumpLogs = await _server.Execute<List<PumpLog>>(ServerAction.GetPumpLogByPumpId, _pumpConfig.PumpId);

            return ResponseBase.Ok(Commands.SendPumpLogCommand, pumpLogs);
        }

        /// <summary>
        /// Settles a finished preset. The store is read before ClearPresetState, which drops the
        /// cache entry through StopQuota. The local copy therefore still has StartTime,
        /// PresetRequest, BritetorInfo and TaxInfo for the steps below.
        /// </summary>
        private async Task CallBackPresetAction(PumpLog pumpLog)
        {
            var quotaDataStore = await _server.Execute<PresetDataStore>(ServerAction.AccessData, _quotaKey);

            await ClearPresetState(quotaDataStore.DeviceId);

            // Stays 0 unless an Ecommerce customer pays part of the amount with points.
            double pointSaved = 0;
            var connectionManager = ConnectionManager<WebSocket>.GetInstant();
            // The client is the connection recorded in the store by StartQuota, and single-client
            // messages for this preset go there.
            var client = connectionManager.GetConnection(quotaDataStore.ConnectionId);
            var logSaved = await _server.Execute<PumpLog>(ServerAction.AccessData, pumpLog.TxnId);

            // A zero amount from the controller means nothing was pumped. The client gets
            // PresetFailed and the cached log is not updated, although the pump was already
            // released above.
            if (pumpLog.Amount.Equals(0))
            {
                connectionManager.SendMessage(client.ConnectionId, new ResponseBase()
                {
                    Command = Commands.PumpLogPresetReturn,
                    Data = null,
                    Code = Response.PresetFailed.Code,
                    Message = "Nhận lệnh hủy từ cột bơm, tiến hành kết thúc quy trình",
                });
                return;
            }

            // The controller's log carries no payment data, so that data is copied from the cached
            // log. AmountCal starts equal to the pumped Amount and may be recalculated below.
            pumpLog.TransactionType = logSaved.TransactionType;
            pumpLog.ConnectionFocus = logSaved.ConnectionFocus;
            pumpLog.FtCode = logSaved.FtCode;
            pumpLog.PayDate = logSaved.PayDate;
            pumpLog.PaymentType = logSaved.PaymentType;
            pumpLog.PaymentState = logSaved.PaymentState;
            pumpLog.PaymentType = logSaved.PaymentType;
            pumpLog.AmountCal = pumpLog.Amount;
            pumpLog.LicensePlate = logSaved.LicensePlate;
            await _server.Execute<PumpLog>(ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog);

            // Seconds since Preset stamped StartTime, both in UTC. For example, a start at
            // 10:00:00 and a callback at 10:02:30 give 150.
            var pumpingSeconds = (int)(DateTime.UtcNow - quotaDataStore.StartTime).TotalSeconds;

            // Fuel orders were paid up front, so the overpaid part is refunded instead of
            // recalculating the amount. The order service is then notified, and a failed notify is
            // only written to the console so the flow goes on.
            if (pumpLog.TransactionType == TransactionType.FuelOrderTransaction)
            {
                await RefundFuelOrderPreset(logSaved, pumpLog, client);

                try
                {
                    // Remote Notify
                    await NotifyOrderTransaction(quotaDataStore.PresetRequest?.OrderCode);
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                }
            }
            else
            {
                // Other transactions get AmountCal recalculated from the price and any promotion
                // before the points check.
                await CalculateAmountAfterPreset(quotaDataStore, pumpLog);
                if (quotaDataStore.BritetorInfo?.CustomerType == CustomerType.Ecommerce)
                {
                    // Ecommerce customers pay with points first. AmountCal 90000 and 30000 points
                    // give pointSaved 30000, and the remaining 60000 goes to a payment request.
                    // With 100000 points, pointSaved is 90000 and no request is made.
                    pointSaved = Math.Min(pumpLog.AmountCal, (double)quotaDataStore.BritetorInfo.OrderFuel.point);
                    if (pumpLog.AmountCal - pointSaved > 0)
                    {
                        var error = new StringBuilder();
                        string connStrBritetor = "Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon");
                        _Connection connBritetor = new ADODB.Connection();
                        connBritetor.Open(connStrBritetor, "", "", -1);
                        Recordset recordsetBritetor = new Recordset
                        {
                            ActiveConnection = connBritetor
                        };

                        // Quantity is the remaining amount divided by SalePrice, rounded to three
                        // decimals away from zero. For example, 60000 at a SalePrice of 20000
                        // gives 3.000.
                        var products = new List<PLXID.Product>
                            {
                                new PLXID.Product()
                                {
                                    ProductId = _pumpConfig.ProductCode,
                                    ProductName = _pumpConfig.ProductName,
                                    ProductQuantity = (decimal)Math.Round((long)(pumpLog.AmountCal - pointSaved) / pumpLog.SalePrice, 3, MidpointRounding.AwayFromZero),
                                }
                            };
                        // The payment covers only the part not paid by points. RequestId is new
                        // for each call, and RequestDate uses local time, unlike the UTC times
                        // above.
                        var request = new PLXID.BritetorPayment()
                        {
                            RequestId = Guid.NewGuid().ToString(),
                            RequestDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                            CusName = quotaDataStore.BritetorInfo.OrderFuel.personalFullName,
                            PhoneNumber = quotaDataStore.BritetorInfo.OrderFuel.phoneNumber,
                            IdNumber = quotaDataStore.BritetorInfo.OrderFuel.companyTax,
                            BritetorId = quotaDataStore.BritetorInfo.BritetorId,
                            TxnId = pumpLog.TxnId,
                            StoreCode = "000000",
                            OrderId = quotaDataStore.BritetorInfo.OrderFuel.orderCode,
                            BankCode = quotaDataStore.BritetorInfo.OrderFuel.bankBin,
                            MoneyAmount = (long)(pumpLog.AmountCal - pointSaved),
                            Products = products
                        };
                        // Returns success as a bool and fills error, which is only logged.
                        var isBritetorSuccess = PLXID.InitPaymentAndUpdatePayState(
                            ref recordsetBritetor, request, ref error, "3"
                        );
                        _logger.Trace("[CallBackPresetAction]: Response from api init payment: {0}", error);

                        // On failure the log falls back to a pending plain fuel transaction and
                        // its preset pay log row is deleted. The client's pump focus is cleared
                        // and the method returns, so no preset data is written and nothing is
                        // broadcast.
                        if (!isBritetorSuccess)
                        {
                            pumpLog.TransactionType = TransactionType.FuelTransaction;
                            pumpLog.PaymentState = PaymentEnums.Pending;
                            pumpLog.PaymentType = 0;

                            connectionManager.SendMessage(client.ConnectionId, new ResponseBase()
                            {
                                Command = Commands.PumpLogPresetReturn,
                                Data = null,
                                Code = Response.SystemError.Code,
                                Message = Response.PaymentFailed.Message,
                            });
                            await _pumpLogRepository.DeletePresetPaylog(pumpLog.TxnId);
                            await _server.Execute<PumpLog>(ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog);
                            _pumpConfig.TxnIdPreset = null;
                            client.PumpFocus = 0;
                            await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                            return;
                        }
                    }
                }
            }

            // Discount for the log's payment type: discountThis is its amount and discountRatio
            // its per-unit value. Both are 0 when no entry matches.
            DiscountInfo discountInfo = null;
            var discountThis = pumpLog.Discounts != null && pumpLog.Discounts.TryGetValue(pumpLog.PaymentType, out discountInfo)
                ? discountInfo.DiscountAmt
                : 0;
            var discountRatio = discountInfo?.DiscountValue ?? 0;
            // Takes the ratio per requested unit off the preset amount. For example, Amount
            // 100000, Price 20000 and ratio 300 give 100000 - 300 * 5 = 98500.
            var totalDiscount = Math.Round(quotaDataStore.PresetRequest.Amount - discountRatio * (quotaDataStore.PresetRequest.Amount / quotaDataStore.PresetRequest.Price), 0);
            // The main row stores the amount left after points. For example, AmountCal 90000 with
            // 30000 points stores 60000.
            await _pumpLogRepository.UpdatePresetData(pumpLog.PumpLogId, pumpLog.AmountCal - pointSaved, pumpLog.TxnId, pumpingSeconds, pumpLog.PaymentType, pumpLog.PriceDiscount, totalDiscount, discountThis, discountRatio);

            // The points part is written as a second row with payment type 9 and no total
            // discount.
            if (pointSaved != 0)
            {
                await _pumpLogRepository.UpdatePresetData(pumpLog.PumpLogId, pointSaved, pumpLog.TxnId, pumpingSeconds, 9, pumpLog.PriceDiscount, 0, discountThis, discountRatio);
            }

            // Every connection gets the settled log, and State and logSaved carry the same object.
            connectionManager.BroadCast(new ResponseBase()
            {
                Command = Commands.PumpLogPresetReturn,
                Data = new
                {
                    State = pumpLog,
                    logSaved = pumpLog,
                    TaxInfo = (TaxInfo)null,
                    CallBack = new
                    {
                        pumpLog.Volume,
                        AmountCal = pumpLog.AmountCal
                    }
                },
                Code = Response.Success.Code,
                Message = Response.Success.Message,
            });

            // Order transactions also push the settled log to the connections of one client type.
            if (logSaved.TransactionType == TransactionType.FuelOrderTransaction)
            {
                // send status order to Zaltalio
                connectionManager.SendToClientType(ClientType.Zaltalio, new ResponseBase()
                {
                    Command = "SendOrder",
                    Code = Response.Success.Code,
                    Message = Response.Success.Message,
                    Data = pumpLog
                });
            }

            // Without customer data or tax data there is nothing to reward or invoice, so the
            // method stops here.
            if (quotaDataStore.BritetorInfo == null && quotaDataStore.TaxInfo == null) return;

            var createInvoiceRequest = new CreateInvoiceRequest
            {
                TxnId = pumpLog.TxnId,
            };

            if (quotaDataStore.BritetorInfo != null)
            {
                // Loyalty data is sent on a background task. Its errors are logged and never reach
                // this flow, and it runs whether or not an invoice is exported.
                _ = Task.Run(async () =>
                {
                    try
                    {
                        await _transactionService.SendLoyaltyData(quotaDataStore.BritetorInfo,
                            quotaDataStore.License, _pumpConfig,
                            pumpLog, pointSaved);
                    }
                    catch (Exception e)
                    {
                        _logger.Error("[CallBackPresetAction]: SendLoyaltyData error: {0}", e, e.Message);
                    }
                });

                var customerRepository = Container.Resolve<ICustomerRepository>();
                // Tax data depends on the customer type. Enterprise reads it by the customer id in
                // the quota data, Ecommerce builds it from BritetorInfo, and any other type uses
                // the store's own TaxInfo.
                var taxInfo = quotaDataStore.BritetorInfo.CustomerType switch
                {
                    CustomerType.Enterprise => await customerRepository
                        .GetTaxWithCustomerId(quotaDataStore.QuotaData.Qhm.ivCustId),
                    CustomerType.Ecommerce => quotaDataStore.BritetorInfo.ToTaxInfo(),
                    _ => quotaDataStore.TaxInfo
                };
                createInvoiceRequest.TaxInfo = taxInfo;
                createInvoiceRequest.BritetorId = quotaDataStore.BritetorInfo.BritetorId;
                // Only Ecommerce customers carry a level into the invoice. The vehicle info is
                // then built from that level and the license.
                createInvoiceRequest.BritetorType = quotaDataStore.BritetorInfo.CustomerType == CustomerType.Ecommerce
                    ? quotaDataStore.BritetorInfo.Level
                    : "";
                createInvoiceRequest.VehicleInfo = VALLENEX.Utilities.Utils.BuildVehicleInfo(createInvoiceRequest.BritetorType, quotaDataStore.License);
            }
            else
            {
                createInvoiceRequest.TaxInfo = quotaDataStore.TaxInfo;
                createInvoiceRequest.VehicleInfo = quotaDataStore.VehicleInfo;
            }

            // No invoice is made unless the store asked for one. On this return the TxnId cache
            // entry stays, because it is removed only in the finally below.
            if (!quotaDataStore.IsExportInvoice) return;

            try
            {
                // The cached log is read again after CreateEInvoice, so the broadcast carries the
                // log as cached at that point together with the tax data used.
                await _transactionService.CreateEInvoice(client.ConnectionId, createInvoiceRequest, quotaDataStore);

                var res = new ResponseBase()
                {
                    Command = Commands.PumpLogPresetReturn,
                };
                logSaved = await _server.Execute<PumpLog>(ServerAction.AccessData, createInvoiceRequest.TxnId);
                res.Data = new
                {
                    PumpLog = logSaved,
                    TaxInfo = createInvoiceRequest.TaxInfo
                };
                res.Code = Response.Success.Code;
                res.Message = Response.Success.Message;
                connectionManager.BroadCast(res);
            }
            catch (Exception e)
            {
                // An invoice error goes only to the client's connection, with the exception
                // message appended to a fixed text.
                connectionManager.SendMessage(client.ConnectionId, new ResponseBase()
                {
                    Command = Commands.PumpLogPresetReturn,
                    Data = null,
                    Code = Response.SystemError.Code,
                    Message = $"Xuất hóa đơn trả hàng lỗi: {e.Message}",
                }, true);
                Console.WriteLine(e.Message);
            }
            finally
            {
                // Runs after the invoice succeeds or fails, dropping the transaction's cached log.
                await _server.Execute<object>(ServerAction.RemoveData, pumpLog.TxnId);
            }
        }

        /// <summary>
        /// Skips a null order code. Otherwise it sends a PUT to the configured NOTIFY_ORDER_URL
        /// with the order code and paymentStatus=1, and only logs the response.
        /// </summary>
        private async Task NotifyOrderTransaction(string presetRequestOrderCode)
        {
            if (presetRequestOrderCode is null) return;

            var resourceUrl = Config.Container.Configuration["NOTIFY_ORDER_URL"];
            var httpResponse = await HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl($"{resourceUrl}/{presetRequestOrderCode}?paymentStatus=1")
                .CallAsync(HttpMethod.Put);

            _logger.Trace("[NotifyOrderTransaction]: Response from api notify order: {0}", httpResponse);
        }

        /// <summary>
        /// Refunds the difference between what was paid (the cached log) and what was pumped. For
        /// example, 200000 paid and 150000 pumped send a refund of 50000 under the TxnId with
        /// -refund appended. Equal amounts return without any message.
        /// </summary>
        private async Task RefundFuelOrderPreset(PumpLog pumpLogSaved, PumpLog pumpLog, ClientManager<WebSocket> client)
        {
            var connectionManager = ConnectionManager<WebSocket>.GetInstant();
            if (Math.Abs(pumpLogSaved.Amount - pumpLog.Amount).Equals(0)) return;

            // Without the saved FtCode there is no original payment to refer to, so the client
            // gets a failure and no request is sent.
            if (pumpLogSaved.FtCode is null)
            {
                connectionManager.SendMessage(client.ConnectionId, new ResponseBase()
                {
                    Command = Commands.RefundFuelOrder,
                    Data = null,
                    Code = Response.PaymentFailed.Code,
                    Message = "Không thể hoàn tiền cho giao dịch này",
                });

                return;
            }

            // The client is told the refund has started before the request goes out. The result
            // follows as a second message from RefundTransaction.
            connectionManager.SendMessage(client.ConnectionId,
                new ResponseBase()
                {
                    Command = Commands.RefundFuelOrder,
                    Data = null,
                    Code = Response.Success.Code,
                    Message = "Tiến hành hoàn tiền cho giao dịch",
                });

            await RefundTransaction(refundTxnId: $"{pumpLog.TxnId}-refund", txnId: pumpLogSaved.TxnId,
                amount: (pumpLogSaved.Amount - pumpLog.Amount), ftCode: pumpLogSaved.FtCode, payDate: pumpLogSaved.PayDate,
                connectionId: client.ConnectionId);
        }

        /// <summary>
        /// Changes pumpLog in place, setting PaymentState, AmountCal, PriceDiscount and any
        /// promotion. The caller stores the result.
        /// </summary>
        private async Task CalculateAmountAfterPreset(PresetDataStore quotaDataStore, PumpLog pumpLog)
        {
            pumpLog.PaymentState = PaymentEnums.PaymentSuccess;

            // Quantities the preset amount buys at the actual price and at the requested price,
            // rounded to 3 decimals. Both are matched against the pumped volume below.
            var realQuantity = Math.Round(quotaDataStore.PresetRequest.Amount / quotaDataStore.PresetRequest.RealityPrice, 3);
            var requestQuantity = Math.Round(quotaDataStore.PresetRequest.Amount / quotaDataStore.PresetRequest.Price, 3);
            if (pumpLog.TransactionType == TransactionType.FuelOrderTransaction)
            {
                pumpLog.AmountCal = pumpLog.Amount;
                return;
            }

            // When the prices differ, a volume matching the actual-price quantity keeps the pumped
            // Amount, and a volume matching the requested quantity charges the preset Amount.
            // Otherwise the charge is Price * Volume. For example, Amount 100000, Price 20000 and
            // RealityPrice 25000 give 4.000 and 5.000. A volume of 4.000 keeps Amount, 5.000 gives
            // 100000, and 4.5 gives 90000.
            pumpLog.AmountCal = quotaDataStore.PresetRequest.Price != quotaDataStore.PresetRequest.RealityPrice
                ? realQuantity.CompareTo(Math.Round(pumpLog.Volume, 3, MidpointRounding.AwayFromZero)) == 0 ? pumpLog.Amount :
                    requestQuantity.CompareTo(Math.Round(pumpLog.Volume, 3, MidpointRounding.AwayFromZero)) == 0 ? quotaDataStore.PresetRequest.Amount : Math.Round(quotaDataStore.PresetRequest.Price * pumpLog.Volume, MidpointRounding.AwayFromZero)
                : pumpLog.Amount;

            pumpLog.PriceDiscount = quotaDataStore.PresetRequest.Price;
            // Opens a connection to the configured database for the promotion lookup below.
            string connStr = "Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon");
            _Connection conn = new ADODB.Connection();
            conn.Open(connStr, "", "", -1);
            Recordset recordset = new Recordset
            {
                ActiveConnection = conn
            };

            // The pump config is loaded from the server by the log's PumpId, because the lookup
            // needs its ProductId.
            var pumpConfig = await WebSocketManager.CreateInstant()
                .Execute<PumpConfig>(ServerAction.GetPumpWithPumpId, pumpLog.PumpId);

            // The lookup uses the log's start time, product, price, volume, amount and payment
            // type. Only a positive result is applied.
            var activePromotion =
                (double)APP_BRITETOR.getChietKhau(ref recordset, pumpLog.StartTime, pumpConfig.ProductId, (decimal)pumpLog.SalePrice,
                    (decimal)pumpLog.Volume, (decimal)pumpLog.Amount, pumpLog.PaymentType.ToString());

            if (activePromotion > 0)
            {
                pumpLog.DiscountStatus = "Y";
                
                pumpLog.Discounts ??= new Dictionary<int, DiscountInfo>();

                // Add throws if the payment type already has an entry in Discounts.
                pumpLog.Discounts.Add(pumpLog.PaymentType, new DiscountInfo
                {
                    DiscountValue = activePromotion,
                    DiscountAmt = Math.Round((double)activePromotion * pumpLog.Volume, 0),
                    HasPayment = "YES"
                });
                // Amount keeps the charge before the promotion, and AmountCal loses the promotion
                // times the volume. For example, 90000 with 300 over 4.5 units gives Amount 90000
                // and AmountCal 88650.
                pumpLog.Amount = pumpLog.AmountCal;
                var amountDiscount = Math.Round((double)activePromotion * pumpLog.Volume);
                pumpLog.AmountCal -= amountDiscount;
            }
        }

        /// <summary>
        /// Posts a refund to the URL stored in the system parameter bank_refund_url. It ties the
        /// refund to the original payment by txnId, ftCode and pay date (dd/MM/yyyy, or null
        /// without a date). Response code 000 is success, and any other code sends the response
        /// message to the connection as an error.
        /// </summary>
        private async Task RefundTransaction(double amount, string txnId, string refundTxnId, string ftCode,
            DateTime? payDate, Guid connectionId)
        {
            var collectorUrl = await _commonRepository.GetSysParamConfig("bank_refund_url");
            var request = new
            {
                txnId,
                orgTraceTransactionId = refundTxnId,
                txnAmount = amount,
                txnText = $"{txnId} refund {amount}",
                txnMethod = 2,
                txnTerminalLogId = Config.Container.Configuration["TERMINAL_ID"],
                transDate = payDate?.ToString("dd/MM/yyyy"),
                orgFtCode = ftCode
            };

            var httpResponse = await HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(collectorUrl)
                .AddContent(request, "application/json")
                .CallAsync(HttpMethod.Post);

            _logger.Trace("[GenerateQrCode]: Response from api generate qr: {0}", httpResponse);

            var response = httpResponse.GetContent<QrCodeResponse>();
            var connMng = ConnectionManager<WebSocket>.GetInstant();
            if (response.Code != "000")
            {
                connMng.SendMessage(connectionId, new ResponseBase()
                {
                    Command = Commands.RefundFuelOrderResult,
                    Data = null,
                    Code = Response.SystemError.Code,
                    Message = response.Message,
                });
            }
            else
            {
                connMng.SendMessage(connectionId, new ResponseBase()
                {
                    Command = Commands.RefundFuelOrder,
                    Data = null,
                    Code = Response.Success.Code,
                    Message = Response.Success.Message,
                });
            }
        }

        /// <summary>
        /// Ends the current quota. With isCallBackState set, or with no store or preset pending,
        /// only the cache entry is dropped. Otherwise the pump controller is told to stop when
        /// nothing has been charged and the pump is not busy.
        /// </summary>
        private async Task HandleStopQuotaTransaction(bool isCallBackState)
        {
            // The preset log is looked up only while a preset TxnId is set.
            var quotaDataStore = await Execute<PresetDataStore>(PumpAction.AccessData, _quotaKey);

            PumpLog pumpLog = null;
            if (_pumpConfig.TxnIdPreset != null)
            {
                pumpLog = await _server.Execute<PumpLog>(ServerAction.AccessData, _pumpConfig.TxnIdPreset);
            }

            // When neither branch matches, because something was charged or the pump is busy,
            // nothing is done and the cache entry stays.
            if (quotaDataStore?.PresetRequest == null ||
                (quotaDataStore.PresetRequest != null && (_pumpConfig.TxnIdPreset == null || isCallBackState)))
            {
                //remove cache
                await _server.Execute<object>(ServerAction.RemoveData, _quotaKey);
            }
            else if (quotaDataStore.PresetRequest != null && _pumpConfig.TxnIdPreset != null &&
                     pumpLog != null && pumpLog.AmountCal == 0 && !await CheckThisPumpStateFromAgas())
            {
                // When the preset Amount is 0, percentorvolume is 1 and the Quantity is sent to 3
                // decimals, so 10.5 goes as 10.500. Otherwise it is 2 and the Amount is sent
                // rounded to a whole number.
                var percentTime = quotaDataStore.PresetRequest.Amount.Equals(0) ? 1 : 2;
                // The pump is addressed by PumpNo when the AGAS_SCHEMA setting is dbo and by
                // PumpId otherwise. The stop is sent as a settransaction for the preset's TxnId.
                var dataParams = new
                {
                    funcname = "settransaction",
                    collectorpump = Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo" ? _pumpConfig.PumpNo : _pumpConfig.PumpId,
                    transaction = _pumpConfig.TxnIdPreset,
                    percentorvolume = percentTime,
                    pricetable = Math.Round(quotaDataStore.PresetRequest.Price, 0,
                        MidpointRounding.AwayFromZero),
                    percentorvolumevalue = percentTime == 1
                        ? Math.Round(quotaDataStore.PresetRequest.Quantity, 3,
                            MidpointRounding.AwayFromZero)
                        : Math.Round(quotaDataStore.PresetRequest.Amount, 0,
                            MidpointRounding.AwayFromZero),
                    limitastransaction = 2,
                    manyquotepriceorvolume = "N",
                    settopricelevel = "4",
                    trans_datetime = localsetting.SQLgetDate().ToString()
                };
                try
                {
                    // A statuscode other than 00 fails the stop. Any failure here is rethrown as
                    // one fixed exception, and the cache entry is kept.
                    var res = await _server.Execute<string>(ServerAction.SendToAgas,
                        JsonConvert.SerializeObject(dataParams), $"Stop-{_pumpConfig.PumpId}");
                    var response = JObject.Parse(res);
                    if (response.GetValue("statuscode")?.ToObject<string>() != "00")
                    {
                        throw new Exception("Kết thúc trả hàng thất bại");
                    }

                    //remove cache
                    await _server.Execute<object>(ServerAction.RemoveData, _quotaKey);
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                    throw new Exception("Kết thúc trả hàng thất bại");
                }
            }
        }

        /// <summary>
        /// Acts only when the entry expired, not on other removals. It tells the device named in
        /// the stored PresetDataStore that its transaction expired. It then applies a parked state
        /// or sets the pump Active, and frees the pump.
        /// </summary>
        private void QuotaExpiredCallBack(CacheEntryRemovedArguments arguments)
        {
            if (arguments.RemovedReason != CacheEntryRemovedReason.Expired) return;

            // The cached value is a CacheEntry wrapper, and its Value is the PresetDataStore.
            var data = (CacheEntry<PresetDataStore>)arguments.CacheItem.Value;
            var manager = ConnectionManager<WebSocket>.GetInstant();
            var clientManager = manager.FindConnectionByDeviceId(data.Value.DeviceId);
            manager.SendMessage(clientManager.ConnectionId, new ResponseBase()
            {
                Command = Commands.QuotaNotification,
                Data = null,
                Code = Response.Success.Code,
                Message = "Giao dịch hết hạn vui lòng thực hiện lại"
            });

            if (_stateWaitingToUpdate is not null)
            {
                _pumpConfig = _stateWaitingToUpdate;
                _stateWaitingToUpdate = null;
            }
            else
            {
                _pumpConfig.PumpStatus = PumpStatus.Active;
            }

            _pumpConfig.DeviceUsing = null;
            // The callback is synchronous, so the state push runs on a background task with its
            // errors logged.
            Task.Run(async () =>
            {
                try
                {
                    await _server.Execute<object>(ServerAction.SendPumpStateToClient);
                }
                catch (Exception e)
                {
                    _logger.Error("[QuotaExpiredCallBack]: SendPumpStateToClient error: {0}", e, e.Message);
                }
            });
        }

        /// <summary>
        /// Asks the controller for this pump's status. A statuscode other than 00 throws and an
        /// empty data list gives false. Otherwise the result is true when the first entry's status
        /// equals 2, which makes HandleStopQuotaTransaction skip the stop.
        /// </summary>
        private async Task<bool> CheckThisPumpStateFromAgas()
        {
            var requestPumpStatus = new
            {
                funcname = "requeststatus",
                pumps = new List<object>
                {
                    new {
                        // Same pump addressing as the stop request: PumpNo under the dbo setting,
                        // PumpId otherwise.
                        pump = Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo" ? _pumpConfig.PumpNo : _pumpConfig.PumpId
                    },
                },
                trans_datetime = localsetting.SQLgetDate(),
            };

            // Check this pump state
            var response =
                JObject.Parse(await _server.Execute<string>(ServerAction.SendToAgas,
                    JsonConvert.SerializeObject(requestPumpStatus), $"GetPumpStatus-{_pumpConfig.PumpId}"));
            if (response["statuscode"]?.ToObject<string>() != "00")
            {
                throw new Exception("Lấy cấu hình vòi từ Agas thất bại");
            }
            var data = response["data"]?.ToObject<List<AgasPumpConfig>>();

            if (data == null || data.Count == 0) return false;
            return data[0].status == 2;
        }
        
        /// <summary>
        /// StopQuota runs with the callback flag, so the cache entry is dropped without a
        /// controller stop. TxnIdPreset is cleared only afterwards, because StopQuota needs it to
        /// find and mark the preset log.
        /// </summary>
        private async Task ClearPresetState(string deviceId)
        {
            await Execute<object>(PumpAction.StopQuota, deviceId, true);
            _pumpConfig.TxnIdPreset = null;
            await _server.Execute<object>(ServerAction.SendPumpStateToClient);
        }

        #endregion
    }
}
