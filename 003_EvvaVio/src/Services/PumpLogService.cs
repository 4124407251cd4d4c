/*
 * Runs the payment side of station pump logs and orders. Logs are loaded from the repository and
 * receipt status is attached to them. Payment QR codes are built offline, through a bank endpoint,
 * or through the BRITETOR hub with retries, and each new QR is recorded as a pay log. Payments are
 * confirmed by a direct request, by polling the check-order API or by an IPN poll; each writes the
 * status through the repository and marks the live log PaymentSuccess, and fuel paths then trigger
 * preset handling through the WebSocket mediator. Invoice details cached by SaveInvoiceInfo are
 * read back at confirmation to issue an e-invoice when the matching discount has HasPayment "YES".
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ADODB;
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
using EvvaVio.Model.Transaction;
using EvvaVio.Repository.Interface;
using EvvaVio.Utils;
using log4net.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using VALLENEX;
using VALLENEX.Model;

namespace EvvaVio.Services
{
    /// <summary>
    /// Handles pump transaction logs and orders: it creates payment QR codes through a bank API or
    /// the BRITETOR payment hub, confirms and checks payments, keeps customer invoice details in
    /// StationCache under "InvoiceInfo_{txnId}", and issues e-invoices after a payment succeeds.
    /// </summary>
    [Service]
    public class PumpLogService
    {
        /// <summary>
        /// Writes pay logs and payment status, and reads stored logs and their receipt status;
        /// every payment path in this class goes through it.
        /// </summary>
        private readonly IPumpLogRepository _pumpLogRepository;
        /// <summary>
        /// Supplies system parameters (URLs), report configs such as the BRITETOR params map, and
        /// the agas schema load.
        /// </summary>
        private readonly ICommonRepository _commonRepository;
        /// <summary>
        /// Process-wide connection registry from GetInstant. It maps a connection id to the client
        /// whose ConnectionId, DeviceId and PumpFocus the methods below read.
        /// </summary>
        private readonly ConnectionManager<WebSocket> _connectionManager = ConnectionManager<WebSocket>.GetInstant();
        /// <summary>
        /// Mediator over the live station state. AccessData and UpdateDataWithKey read and write a
        /// live PumpLog by txnId, SendCommandToPump talks to a pump, and GetWorkShift returns the
        /// open shift or null.
        /// </summary>
        private readonly IMediator<ServerAction> _webSocketManager = WebSocketManager.CreateInstant();
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(PumpLogService));
        /// <summary>
        /// Holds one CancellationTokenSource per txnId. GenerateQrCode adds it, CheckPaymentStatus
        /// cancels and disposes it, and GetIpn removes it when its polling ends. Static: the service
        /// is transient, so each command gets a new instance.
        /// </summary>
        private static readonly ConcurrentDictionary<string, CancellationTokenSource> _concurrentDictionary = new();

        /// <summary>
        /// Only the two repositories are injected; the connection registry, the mediator and the
        /// logger come from static factories in the field initializers.
        /// </summary>
        public PumpLogService(IPumpLogRepository pumpLogRepository, ICommonRepository commonRepository)
        {
            _pumpLogRepository = pumpLogRepository;
            _commonRepository = commonRepository;
        }

        /// <summary>
        /// Loads the log for this client with payment type 0 and discards the result, then returns
        /// only the repository's licence update result.
        /// </summary>
        public async Task<bool> UpdateLicenceId(Guid connectionId, string licenceId, string txnId)
        {
            var client = _connectionManager.GetConnection(connectionId);
            await CommonService.GetPumpLog(txnId, client.ConnectionId, 0);
            return await _pumpLogRepository.UpdateLicenceIdForPayLog(licenceId, txnId);
        }

        /// <summary>
        /// Settles a payment: PreHandleConfirmAction loads and checks the log, the repository
        /// records the status, and the live log is updated. Non-order transactions then may get an
        /// e-invoice, while fuel orders go on to preset handling on the pump.
        /// </summary>
        public async Task<string> ConfirmPayment(Guid? connectionId, PaymentRequest paymentRequest)
        {
            PumpLog pumpLog;
            try
            {
                // When the log was already paid, PreHandleConfirmAction throws
                // PaymentHasBeenSucceedException and the txnId is returned at once, so a repeated
                // confirmation does no second update.
                pumpLog = await PreHandleConfirmAction(connectionId, paymentRequest);
            }
            catch (PaymentHasBeenSucceedException phe)
            {
                return phe.TxnId;
            }

            bool isSuccess;
            try
            {
                isSuccess = await _pumpLogRepository.UpdatePaymentStatus(paymentRequest, pumpLog);
                _logger.Info("[ConfirmPayment]: Txnid: {0}- Result confirm payment: {1}", paymentRequest.TxnId,
                    isSuccess);
            }
            catch (Exception e)
            {
                _logger.Error($"[ConfirmPayment]: Error: {e.Message}", e);
                // The caught error is logged with its stack, then rethrown as a plain Exception
                // that carries only the message text.
                throw new Exception(e.Message);
            }

            if (!isSuccess)
            {
                _logger.Error("[ConfirmPayment]: Error: Thanh toán không thành công");
                throw new StationException(Response.PaymentFailed);
            }

            // The log is null only on the no-connection path when the mediator has no live log for
            // the txnId. The repository update above has already run by then.
            if (pumpLog == null)
            {
                return null;
            }

            // Copies the settled values onto the live log: state PaymentSuccess, bank reference as
            // FtCode, payment date and payment type, then pushes it through CommonService.
            pumpLog.PaymentState = PaymentEnums.PaymentSuccess;
            pumpLog.FtCode = paymentRequest.PaymentRefNumber;
            pumpLog.PayDate = paymentRequest.PaymentDate;
            pumpLog.PaymentType = paymentRequest.PaymentType;
            await CommonService.UpdatePumpLog(pumpLog);

            // A caller with a connection gets its own client. A call without one, such as one from
            // a background path, falls back to the connection that holds the log's focus.
            var client = connectionId.HasValue
                ? _connectionManager.GetConnection(connectionId.Value)
                : _connectionManager.GetConnection(pumpLog.ConnectionFocus);
            var invoiceRequest =
                StationCache.Instance().Get<CreateInvoiceRequest>($"InvoiceInfo_{paymentRequest.TxnId}");
            // Only fuel orders go on to the pump preset below; every other transaction type
            // returns here once the invoice check is done.
            if (pumpLog.TransactionType != TransactionType.FuelOrderTransaction)
            {
                // Example: Discounts {3: HasPayment "YES"} with PaymentType 3 gives true;
                // PaymentType 1, or a missing Discounts map, gives false and no e-invoice is
                // created.
                var hasDiscountPayment = pumpLog.Discounts != null &&
                                         pumpLog.Discounts.TryGetValue(paymentRequest.PaymentType,
                                             out var discount) &&
                                         discount.HasPayment == "YES";
                if (invoiceRequest != null && hasDiscountPayment)
                {
                    await Container.Resolve<TransactionService>()
                        .CreateEInvoice(client.ConnectionId, invoiceRequest, null);
                }

                return paymentRequest.TxnId;
            }

            // Without a requesting connection nobody receives this method's return value, so the
            // success result is pushed to the focused client as a ConfirmPayment message.
            if (!connectionId.HasValue)
            {
                _connectionManager.SendMessage(client.ConnectionId, new ResponseBase
                {
                    Command = "ConfirmPayment",
                    Data = pumpLog,
                    Message = Response.PaymentSuccess.Message,
                    Code = Response.PaymentSuccess.Code
                }, true);
            }

            // Reads the pump's preset store and its config, then lets HandlePresetPumpLog act on
            // the paid order for that pump.
            var quotaStore = await _webSocketManager.Execute<PresetDataStore>(ServerAction.SendCommandToPump,
                pumpLog.PumpId,
                PumpAction.AccessData);
            var pump = await _webSocketManager.Execute<PumpConfig>(ServerAction.GetPumpWithPumpId,
                pumpLog.PumpId);
            await CommonService.HandlePresetPumpLog(client, pumpLog.TxnId, quotaStore, pump);

            return paymentRequest.TxnId;
        }

        /// <summary>
        /// Returns the log that ConfirmPayment works on. With a connection it loads the log for
        /// that client, checks its state and inserts a pay log; without one it only reads the live
        /// log, which may be null.
        /// </summary>
        private async Task<PumpLog> PreHandleConfirmAction(Guid? connectionId, PaymentRequest paymentRequest)
        {
            PumpLog pumpLog;
            if (connectionId.HasValue)
            {
                var client = _connectionManager.GetConnection(connectionId.Value);
                pumpLog =
                    await CommonService.GetPumpLog(paymentRequest.TxnId, client.ConnectionId,
                        paymentRequest.PaymentType);
                // The state checks apply only to FuelTransaction; other states and other
                // transaction types pass through.
                if (pumpLog.TransactionType == TransactionType.FuelTransaction)
                {
                    switch (pumpLog.PaymentState)
                    {
                        case PaymentEnums.PaymentPending:
                            // A pending payment may be confirmed only by the connection that holds
                            // the log's focus; any other client gets PumpLogProcessedByOther.
                            if (pumpLog.ConnectionFocus != client.ConnectionId)
                            {
                                throw new StationException(Response.PumpLogProcessedByOther);
                            }

                            break;
                        case PaymentEnums.PaymentSuccess:
                            // Used as a signal rather than a failure: ConfirmPayment catches it
                            // and returns the txnId.
                            throw new PaymentHasBeenSucceedException(paymentRequest.TxnId);
                    }
                }

                var pumpConfig = await WebSocketManager.CreateInstant().Execute<PumpConfig>(
                    ServerAction.GetPumpWithPumpId, pumpLog.PumpId);

                try
                {
                    // The pay log is inserted before ConfirmPayment writes the payment status, so
                    // a failed insert stops the confirmation before any status change.
                    await _pumpLogRepository.InsertPayLog(pumpLog, client.DeviceId, pumpConfig);
                }
                catch (Exception e)
                {
                    _logger.Error("[PreHandleConfirmAction]: txnid: {0}- error: {1}", e, paymentRequest.TxnId,
                        e.Message);
                    throw;
                }

                _logger.Info("[PreHandleConfirmAction]: txnid: {0}", paymentRequest.TxnId);
            }
            else
            {
                // The mediator path does not insert a pay log and does not check state;
                // ConfirmPayment handles a null result.
                pumpLog = await _webSocketManager.Execute<PumpLog>(ServerAction.AccessData, paymentRequest.TxnId);
            }

            return pumpLog;
        }

        /// <summary>
        /// Asks the payment provider whether a QR payment for this txnId went through, and if so
        /// settles the log as payment type 3, runs the pump preset and may issue an e-invoice.
        /// </summary>
        public async Task CheckPaymentStatus(string txnId, Guid connectionId)
        {
            _logger.Info("[CheckPaymentStatus]: Check payment status with log: txnId: " + txnId);
            var client = _connectionManager.GetConnection(connectionId);
            var pumpLog = await CommonService.GetPumpLog(txnId, client.ConnectionId, 3);
            // A log that already carries an FtCode has been settled, so no provider call is made.
            if (pumpLog.IsExistsFtCode())
            {
                return;
            }

            // The system parameter name is itself read from configuration key
            // URL_CHECK_ORDER_NAME, and that parameter holds the URL.
            var url = await _commonRepository.GetSysParamConfig(
                Container.GetConfiguration<string>(
                    "URL_CHECK_ORDER_NAME"));

            PaymentConfirmMessage? paymentConfirmMessage;

            // PAYMENT_HUB_NAME decides between the BRITETOR hub and the bank check-order API. Both must
            // yield a PaymentConfirmMessage for the shared path below.
            if (Container.GetConfiguration<string>("PAYMENT_HUB_NAME") == "BRITETOR")
            {
                // The BRITETOR result's Data must be a JToken that maps onto
                // PaymentConfirmMessage; the hub is queried with the QR's AccountNumber, not the
                // txnId.
                var bankResponse = await CheckBritetorPaymentStatus(url, pumpLog);
                paymentConfirmMessage = ((JToken)bankResponse.Data).ToObject<PaymentConfirmMessage>();
            }
            else
            {
                // The bank check is a GET carrying transactionId and terminalId as query values. A
                // 400 throws with the bank's message; other responses are decoded by
                // GetSuccessContent, which maps error codes with the "MB" table.
                var response = await HttpCall.CreateNewHttpCallWithSsl()
                    .AddUrl(url +
                            $"?transactionId={txnId}&terminalId={Container.Configuration["TERMINAL_ID"]}")
                    .CallAsync(HttpMethod.Get);
                _logger.Trace("[CheckPaymentStatus]: Response from api check order: {0}", response);
                if (response.StatusCode == HttpStatusCode.BadRequest)
                {
                    throw new HttpCallException(response.GetContent<BankResponse>().Message);
                }

                paymentConfirmMessage = response.GetSuccessContent<PaymentConfirmMessage>(code =>
                    BankErrorCodeTransfer.Resolve(code, "MB"));
            }

            try
            {
                // Takes the txnId's token source out of the shared map and cancels it, which stops
                // any IPN poll for the same payment. A missing entry leaves tokenSource null,
                // hence the null-conditional calls.
                _concurrentDictionary.TryRemove(txnId, out var tokenSource);
                tokenSource?.Cancel();
                tokenSource?.Dispose();
                // The provider response is labelled with this txnId before it becomes a
                // PaymentRequest of type 3.
                paymentConfirmMessage.ReferenceLabelCode = txnId;
                Console.WriteLine("check: " + JsonConvert.SerializeObject(paymentConfirmMessage));
                _logger.Trace("[CheckPaymentStatus]: paymentConfirmMessage from response: {0}", paymentConfirmMessage);
                // Payment type 3 is the QR payment type used throughout this class (see GetIpn and
                // ConfirmBritetorPayment).
                bool isSuccess = await _pumpLogRepository.UpdatePaymentStatus(
                    paymentConfirmMessage.ToPaymentRequest(3), pumpLog);
                _logger.Info("[CheckPaymentStatus]: Result check payment: {0}", isSuccess);

                if (!isSuccess)
                {
                    _logger.Error("[CheckPaymentStatus]: Error: Thanh toán không thành công");
                    throw new StationException(Response.PaymentFailed);
                }

                // The log is marked paid only after the repository reports success; a failed
                // update throws PaymentFailed and leaves the live log unchanged.
                pumpLog.SetFtCode(paymentConfirmMessage.FtCode);
                pumpLog.PaymentState = PaymentEnums.PaymentSuccess;
                // PaymentType is set to 3 before the discount lookup below, so the invoice check
                // reads the discount keyed 3.
                pumpLog.PaymentType = 3;
                await CommonService.UpdatePumpLog(pumpLog, client);
                _logger.Trace("[CheckPaymentStatus]: Call Execute<PresetDataStore>, Action={0}, PumpId={1}, PumpAction={2}",
                    ServerAction.SendCommandToPump, pumpLog.PumpId, PumpAction.AccessData);
                var quotaStore = await _webSocketManager.Execute<PresetDataStore>(ServerAction.SendCommandToPump,
                    pumpLog.PumpId,
                    PumpAction.AccessData);
                _logger.Trace("[CheckPaymentStatus]: quotaStore response: {0}", JsonConvert.SerializeObject(quotaStore));
                var pump = await _webSocketManager.Execute<PumpConfig>(ServerAction.GetPumpWithPumpId,
                    pumpLog.PumpId);
                // Unlike ConfirmPayment, preset handling here runs before the transaction-type
                // check, so it happens for every transaction type.
                await CommonService.HandlePresetPumpLog(client, pumpLog.TxnId, quotaStore, pump);
                var invoiceRequest = StationCache.Instance().Get<CreateInvoiceRequest>($"InvoiceInfo_{txnId}");
                if (pumpLog.TransactionType != TransactionType.FuelOrderTransaction)
                {
                    var hasDiscountPayment = pumpLog.Discounts != null &&
                                             pumpLog.Discounts.TryGetValue(pumpLog.PaymentType, out var discount) &&
                                             discount.HasPayment == "YES";
                    if (invoiceRequest != null && hasDiscountPayment)
                    {
                        await Container.Resolve<TransactionService>()
                            .CreateEInvoice(client.ConnectionId, invoiceRequest, null);
                    }
                }
            }
            catch (Exception ioe)
            {
                // Errors are printed to the console and rethrown unchanged to the caller.
                Console.WriteLine(ioe);
                throw;
            }
        }

        /// <summary>
        /// Loads the logs of the last 60 minutes at startup, with receipt status attached to each
        /// log that has one.
        /// </summary>
        public async Task<List<PumpLog>> GetPumpLogs()
        {
            _logger.Info("[InitPumpLogGlobalData]: Get agas config with agas version");
            await _commonRepository.GetAgasSchema();
            _logger.Info("[InitPumpLogGlobalData]: Init log data from database");
            var time = DateTime.Now;
            time = time.AddMinutes(-60);
            // Format "d/M/yyyy H:m:s" has no zero padding, so 09:05:07 becomes "9:5:7"; "/" and
            // ":" are the current culture's separators. localsetting.DateTimeParse turns the text
            // into the value the repository query takes.
            var startTime = time.ToString("d/M/yyyy H:m:s");
            var timeMLS = localsetting.DateTimeParse(ref startTime);
            var pumpLogs = await _pumpLogRepository.GetPumpLogs(timeMLS);
            // Receipt statuses for all loaded txnIds are fetched in one batch.
            var pumpLogReceiptStatusLogs = await _pumpLogRepository.GetReceiptStatusInPumpTnxIds(
                pumpLogs.Select(
                    log => log.TxnId).ToList());
            // An empty log list or a null status list skips attachment and returns the logs as
            // loaded.
            if (pumpLogs.Any() && pumpLogReceiptStatusLogs != null)
            {
                // Each log whose txnId has a status entry gets the first matching entry through
                // AddInvoiceInfo; logs with no entry stay unchanged.
                foreach (var pumpLog in pumpLogs.Where(pumpLog =>
                             pumpLogReceiptStatusLogs.Find(info => info.TxnId == pumpLog.TxnId) is not null))
                {
                    pumpLog.AddInvoiceInfo(
                        pumpLogReceiptStatusLogs.Find(
                            info => info.TxnId == pumpLog.TxnId));
                }
            }

            return pumpLogs;
        }

        /// <summary>
        /// Returns one stored log with its receipt status attached when one exists, or null when
        /// the txnId is not in the repository.
        /// </summary>
        public async Task<PumpLog> GetPumpLogByTxnId(string txnId)
        {
            var pumpLogDb = await _pumpLogRepository.GetPumpLogByTxnId(txnId);
            var pumpLog = pumpLogDb;
            if (pumpLog == null)
            {
                return null;
            }

            // The lookup sends a one-item list and takes the entry whose TxnId matches; no entry
            // means the log is returned as stored.
            var pumpLogReceiptStatusLog =
                (await _pumpLogRepository.GetReceiptStatusInPumpTnxIds(new List<string> { pumpLog.TxnId })).Find(
                    info => info.TxnId == pumpLog.TxnId);
            if (pumpLogReceiptStatusLog == null)
            {
                return pumpLog;
            }

            pumpLog.AddInvoiceInfo(pumpLogReceiptStatusLog);

            return pumpLog;
        }

        /// <summary>
        /// Same loading as the startup overload, but the window is timeLockLog minutes, and maxLog,
        /// workShiftId, isHistoryQuota and terminalId are passed to the query. Example: timeLockLog
        /// 120 reads the last two hours.
        /// </summary>
        public async Task<List<PumpLog>> GetPumpLogs(int timeLockLog, int maxLog, string workShiftId,
            bool isHistoryQuota = false, string terminalId = "")
        {
            // The agas schema is loaded only when Container.Configuration has no AGAS_SCHEMA key
            // yet; a failed load is logged and rethrown, and no logs are read.
            if (!Container.Configuration.ContainsKey("AGAS_SCHEMA"))
            {
                try
                {
                    await _commonRepository.GetAgasSchema();
                }
                catch (Exception e)
                {
                    _logger.Error("[InitPumpLog]: Get agas config fail: {0}", e, e.Message);
                    throw;
                }
            }

            var time = DateTime.Now;
            time = time.AddMinutes(-timeLockLog);
            var startTime = time.ToString("d/M/yyyy H:m:s");
            var timeMLS = localsetting.DateTimeParse(ref startTime);
            var pumpLogs = await _pumpLogRepository.GetPumpLogs(timeMLS, maxLog, workShiftId, isHistoryQuota,
                terminalId);
            var pumpLogReceiptStatusLogs = await _pumpLogRepository.GetReceiptStatusInPumpTnxIds(
                pumpLogs.Select(
                    log => log.TxnId).ToList());
            if (pumpLogs.Any() && pumpLogReceiptStatusLogs != null)
            {
                foreach (var pumpLog in pumpLogs.Where(pumpLog =>
                             pumpLogReceiptStatusLogs.Find(info => info.TxnId == pumpLog.TxnId) is not null))
                {
                    pumpLog.AddInvoiceInfo(
                        pumpLogReceiptStatusLogs.Find(
                            info => info.TxnId == pumpLog.TxnId));
                }
            }

            return pumpLogs;
        }

        /// <summary>
        /// Detaches this connection from the live log through the log's own RemoveDeviceAssigned;
        /// an unknown txnId raises SystemError.
        /// </summary>
        public async Task RemoveAssigned(string txnId, Guid connectionId)
        {
            var log = await _webSocketManager.Execute<PumpLog>(ServerAction.AccessData, txnId);
            if (log == null)
            {
                _logger.Error("[AssignToHandle]: Error: Mã log không hợp lệ");
                throw new StationException(Response.SystemError, "Mã log không hợp lệ");
            }

            await log.RemoveDeviceAssigned(connectionId);
        }

        /// <summary>
        /// Returns a payment QR for a log, or refuses when the log is already invoiced or paid. An
        /// existing QR is reused; otherwise a new one is requested, stored on the log, recorded as
        /// a pay log, and a token source is registered for the txnId.
        /// </summary>
        public async Task<QrCodeInfo> GenerateQrCode(Guid connectionId, string txnId)
        {
            var client = _connectionManager.GetConnection(connectionId);
            _logger.Info("[GenerateQrCode]: Create qr for pump log: txnId: " + txnId);
            // QRCODE_DURATION 0 turns the expiry countdown off; any other value is passed to
            // QrCodeCountDownTask.
            var qrDuration = Container.GetConfiguration<int>("QRCODE_DURATION");

            var pumpLog = await CommonService.GetPumpLog(txnId, client.ConnectionId, 3);
            // A txnId already found in the sale log is marked receipt-exported on the live log
            // before the refusal, so clients see why no QR is issued.
            if (await _pumpLogRepository.CheckExistsInSaleLog(txnId))
            {
                pumpLog.ReceiptExportStatus = ReceiptExportEnums.Success;
                await CommonService.UpdatePumpLog(pumpLog);
                throw new StationException(Response.PaymentFailed,
                    "Log bơm đã được hệ thống xuất hóa đơn");
            }

            // When the repository already holds a payment, the live log is marked PaymentSuccess
            // before the refusal.
            if (await _pumpLogRepository.CheckPaymentState(txnId))
            {
                pumpLog.PaymentState = PaymentEnums.PaymentSuccess;
                await CommonService.UpdatePumpLog(pumpLog);
                throw new StationException(Response.PaymentFailed,
                    "Log bơm đã được thanh toán");
            }

            // Reuse path: the stored QrCodeInfo is returned unchanged and no token source is
            // registered.
            if (pumpLog.QrCodeInfo.QrCode != null)
            {
                if (qrDuration == 0)
                {
                    return pumpLog.QrCodeInfo;
                }

                // The countdown is fire-and-forget, so its exceptions are caught and logged inside
                // the task; nothing awaits it.
                _ = Task.Run(async () =>
                {
                    try
                    {
                        await pumpLog.QrCodeCountDownTask(qrDuration);
                    }
                    catch (OperationCanceledException e)
                    {
                        ((LogImpl)_logger).Info("[GenerateQrCode]: Cancel count down task", e);
                    }
                    catch (Exception e)
                    {
                        _logger.Error("[GenerateQrCode]: QR countdown error: {0}", e, e.Message);
                    }
                });

                await CommonService.UpdatePumpLog(pumpLog);
                return pumpLog.QrCodeInfo;
            }

            var posId = Container.GetConfiguration<string>("POS_ID");
            var pump = await WebSocketManager.CreateInstant().Execute<PumpConfig>(
                ServerAction.GetPumpWithPumpId,
                pumpLog.PumpId);
            // The payment content is POS_ID, a space, then the txnId; GenerateQrCode may drop it
            // when RequireQrPurpose is off.
            var generateQrContent = await GenerateQrCode(pumpLog.AmountCal, posId + " " + pumpLog.TxnId,
                pumpLog.TxnId, pump);
            // A code other than "000" means failure. A log in PaymentPending is moved back to
            // Pending and pushed before the error is thrown; other states are left as they are.
            if (generateQrContent.Code != "000")
            {
                if (pumpLog.PaymentState == PaymentEnums.PaymentPending)
                {
                    pumpLog.PaymentState = PaymentEnums.Pending;
                    await CommonService.UpdatePumpLog(pumpLog);
                }

                _logger.Error("[GenerateQrCode]: Txnid: " + txnId + " Error: " + generateQrContent.Message);
                throw new HttpCallException(generateQrContent.Message);
            }

            var qrCode = generateQrContent.QrCode;
            _logger.Trace("[GenerateQrCode]: Txnid: " + txnId + " - qrCode data: {0}", qrCode);

            var accountNumber = generateQrContent.AccountNumber;
            // QrExpire starts at 0 and CreateQrTime comes from localsetting.SQLgetDate.
            pumpLog.QrCodeInfo = new QrCodeInfo
            {
                QrCode = qrCode,
                QrExpire = 0,
                AccountNumber = accountNumber,
                PaymentContent = posId + " " + pumpLog.TxnId,
                TxnId = pumpLog.TxnId,
                CreateQrTime = localsetting.SQLgetDate()
            };
            // The countdown starts before the pay log insert, so it is already running if that
            // insert throws below.
            if (qrDuration != 0)
            {
                _ = Task.Run(async () =>
                {
                    try
                    {
                        await pumpLog.QrCodeCountDownTask(qrDuration);
                    }
                    catch (OperationCanceledException e)
                    {
                        ((LogImpl)_logger).Info("[GenerateQrCode]: Cancel count down task", e);
                    }
                });
            }

            try
            {
                // Insert errors are logged and rethrown; the update push and the token source
                // registration below are then skipped.
                await _pumpLogRepository.InsertPayLog(pumpLog, client.DeviceId, pump);
            }
            catch (Exception e)
            {
                _logger.Error("[GenerateQrCode]: Txnid: " + txnId + " Error: " + e.Message);
                throw;
            }

            await CommonService.UpdatePumpLog(pumpLog);
            var cancellationTokenSource = new CancellationTokenSource();
            // TryAdd keeps any entry already stored for this txnId, and the new source is then
            // simply not stored.
            _concurrentDictionary.TryAdd(txnId, cancellationTokenSource);
            _logger.Trace("[GenerateQrCode]: Txnid: " + txnId + " create qr success");
            return pumpLog.QrCodeInfo;
        }

        /// <summary>
        /// Builds a goods or fuel order session within the open work shift and returns QR info: a
        /// full QR for QrCode payment, or only the TxnId otherwise.
        /// </summary>
        public async Task<QrCodeInfo> CreateNewOrder(CreateOrderRequest createOrderRequest, ClientManager<WebSocket> client)
        {
            var workShift =
                await _webSocketManager.Execute<WorkShiftInfo>(ServerAction.GetWorkShift);
            // No open work shift means no order can be created; QuotaInvalid is raised as a
            // warning.
            if (workShift == null)
            {
                throw new StationWarningException(Response.QuotaInvalid.Code, "Không có ca nào đang mở", null);
            }

            // tranDate is taken once and used both for the goods transaction and as the
            // PaymentRequestId of an order-code payment.
            var tranDate = localsetting.SQLgetDate();
            // Validation runs before the dispatch, so the default branch of this switch is reached
            // only if ValidateRequest accepts a type the switch lacks.
            ValidateRequest(createOrderRequest);
            PumpLog? orderSession;
            switch (createOrderRequest.OrderType)
            {
                case OrderType.GoodsOrder:
                    orderSession = HandleGoodsOrder(createOrderRequest.Products, workShift, tranDate, client);
                    break;
                case OrderType.FuelOrder:
                    var order = await HandleFuelOrder(createOrderRequest, client, workShift);
                    orderSession = order;
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            // A goods order has PumpId 0, so the pump lookup is made with 0 in that case.
            var pump = await WebSocketManager.CreateInstant().Execute<PumpConfig>(
                ServerAction.GetPumpWithPumpId,
                orderSession.PumpId);
            try
            {
                if (createOrderRequest.PaymentType == PaymentType.QrCode)
                {
                    var posCode = Container.GetConfiguration<string>("POS_CODE");
                    // Order QR content uses POS_CODE, while the log QR in the public
                    // GenerateQrCode uses POS_ID.
                    var generateQrContent = await GenerateQrCode(orderSession.AmountCal, posCode + " " + orderSession.TxnId,
                        orderSession.TxnId, pump);
                    if (generateQrContent.Code != "000")
                    {
                        _logger.Error("[GenerateQrCode]: Error: " + generateQrContent.Message);
                        throw new HttpCallException(generateQrContent.Message);
                    }

                    var qrCodeInfo = new QrCodeInfo
                    {
                        QrCode = generateQrContent.QrCode,
                        QrExpire = 0,
                        AccountNumber = generateQrContent.AccountNumber,
                        PaymentContent = posCode + " " + orderSession.TxnId,
                        TxnId = orderSession.TxnId,
                        CreateQrTime = localsetting.SQLgetDate()
                    };
                    orderSession.QrCodeInfo = qrCodeInfo;
                    return qrCodeInfo;
                }

                // Non-QR orders get a QrCodeInfo that carries only the TxnId.
                return new QrCodeInfo { TxnId = orderSession.TxnId };
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                throw;
            }
            finally
            {
                // The finally block runs after a QR failure too, so the session is stored in the
                // live state and inserted as a pay log whether or not the QR step succeeded.
                await _webSocketManager.Execute<PumpLog>(ServerAction.UpdateDataWithKey,
                    orderSession.TxnId, orderSession);
                await _pumpLogRepository.InsertPayLog(orderSession, client.DeviceId, pump);
                // Order-code payments are confirmed in the background at once with approval code
                // "00" and the order amount; errors are only logged.
                if (createOrderRequest.PaymentType == PaymentType.OrderCode)
                {
                    var paymentRequest = new PaymentRequest
                    {
                        ApprovalCode = "00",
                        PaymentDate = DateTime.Now,
                        PaymentAmount = orderSession.Amount,
                        PaymentType = createOrderRequest.PaymentType.GetHashCode(),
                        PaymentRequestId = tranDate.ToString(),
                        TxnId = orderSession.TxnId
                    };
                    _ = Task.Run(async () =>
                    {
                        try
                        {
                            await ConfirmPayment(client.ConnectionId, paymentRequest);
                        }
                        catch (Exception e)
                        {
                            _logger.Error("[CreateNewOrder]: ConfirmPayment error txnId={0}: {1}", e,
                                orderSession.TxnId, e.Message);
                        }
                    });
                }
            }
        }

        /// <summary>
        /// Queries the BRITETOR hub with the QR's AccountNumber as transactionId. A 503 or a non-OK
        /// status raises HttpCallException. A statusCode other than "0" is mapped with the "BRITETOR"
        /// error table.
        /// </summary>
        private async Task<BankResponse> CheckBritetorPaymentStatus(string url, PumpLog pumpLog)
        {
            // BRITETOR_POS2_PARAMS supplies the channelId; each request carries a fresh requestId
            // prefixed with "BRITETOR-".
            var config = await _commonRepository.GetReportConfig("BRITETOR_POS2_PARAMS");
            var accessToken = await CommonService.GetBritetorAccessToken();
            var response = await HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(url)
                .AddToken(accessToken)
                .AddContent(new
                {
                    requestId = $"BRITETOR-{Guid.NewGuid()}",
                    transactionId = pumpLog.QrCodeInfo.AccountNumber,
                    channelId = config["channelId"]
                }).CallAsync(HttpMethod.Post);
            _logger.Trace("[CheckBritetorPaymentStatus]: Response from api generate qr: {0}", response);
            if (response.StatusCode == HttpStatusCode.ServiceUnavailable)
            {
                throw new HttpCallException($"Không thể kết nối đến BRITETOR_PAYMENT_HUB");
            }

            // The body is parsed before the status check, so an error status with a non-JSON body
            // fails in JObject.Parse.
            var content = JObject.Parse(response.Content);
            if (response.StatusCode != HttpStatusCode.OK)
            {
                // The message comes from the first element of "errors", field defaultMessage; a
                // missing element gives a null message.
                throw new HttpCallException(content["errors"]?.First?["defaultMessage"]?.ToString());
            }

            if (content.TryGetValue("statusCode", out var code) && code.ToString() != "0")
            {
                throw new StationException(BankErrorCodeTransfer.Resolve(code.ToString(), "BRITETOR"));
            }

            // The JObject is serialized and deserialized again to produce the BankResponse
            // returned to CheckPaymentStatus.
            return JsonConvert.DeserializeObject<BankResponse>(JsonConvert.SerializeObject(content));
        }

        /// <summary>
        /// Builds a fuel order session for the client's focused pump and saves the client's preset
        /// on that pump before the session exists.
        /// </summary>
        private async Task<PumpLog> HandleFuelOrder(CreateOrderRequest createOrderRequest,
            ClientManager<WebSocket> client, WorkShiftInfo workShift)
        {
            // PumpFocus 0 means the client has not selected a pump, and the order is refused.
            if (client.PumpFocus == 0)
            {
                throw new StationException(Response.AssignFailed, "Chưa chọn vòi thực hiện giao dịch");
            }

            // Lấy thông tin đầy đủ từ SendCommandToPump rồi gán PresetRequest từ client
            var newStore = await _webSocketManager.Execute<PresetDataStore>(ServerAction.SendCommandToPump,
                client.PumpFocus, PumpAction.AccessData);
            // Only PresetRequest is replaced; the rest of the store read from the pump is saved
            // back unchanged through SaveQuotaTransaction.
            newStore.PresetRequest = createOrderRequest.PresetRequest;
            await _webSocketManager.Execute<object>(ServerAction.SendCommandToPump, client.PumpFocus,
                PumpAction.SaveQuotaTransaction, newStore);
            // The txnId is the pump id followed by the SQLgetDate value, with no separator; pump
            // 12 and a value of 123456 give "12123456".
            var txnId = $"{client.PumpFocus}{localsetting.SQLgetDate()}";
            // Amount and AmountCal both take the preset amount, and PriceDiscount equals
            // SalePrice, so the session starts with no discount.
            var orderSession = new PumpLog
            {
                PumpId = client.PumpFocus,
                TxnId = txnId,
                Amount = createOrderRequest.PresetRequest.Amount,
                AmountCal = createOrderRequest.PresetRequest.Amount,
                Volume = createOrderRequest.PresetRequest.Quantity,
                SalePrice = createOrderRequest.PresetRequest.Price,
                PriceDiscount = createOrderRequest.PresetRequest.Price,
                TransactionType = TransactionType.FuelOrderTransaction,
                WorkPeriodId = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                WorkShiftCode = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                WorkShiftId = workShift.WorkShiftId,
                ConnectionFocus = client.ConnectionId,
                PaymentType = createOrderRequest.PaymentType.GetHashCode()
            };
            return orderSession;
        }

        /// <summary>
        /// Goods orders need at least one product and fuel orders need a PresetRequest; any other
        /// order type throws ArgumentOutOfRangeException.
        /// </summary>
        private static void ValidateRequest(CreateOrderRequest createOrderRequest)
        {
            switch (createOrderRequest.OrderType)
            {
                case OrderType.GoodsOrder:
                    if (createOrderRequest.Products.Count == 0)
                    {
                        throw new StationException(Response.OrderFailed, "Vui lòng chọn mặt hàng để thực hiện giao dịch");
                    }

                    break;
                case OrderType.FuelOrder:
                    if (createOrderRequest.PresetRequest == null)
                    {
                        throw new StationException(Response.OrderFailed, "Vui lòng nhập số tiền hoặc lượng để giao dịch");
                    }

                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Books the products as a transaction through EGASTT over an ADODB connection and wraps
        /// the returned txnId in a goods session with PumpId 0.
        /// </summary>
        private PumpLog HandleGoodsOrder(List<Product> products, WorkShiftInfo workShift, long tranDate,
            ClientManager<WebSocket> client)
        {
            long amt = 0;
            // Each line adds Count times Price cast to long. Example: 2 items at 15000 plus 1 at
            // 20000 gives 50000.
            products.ForEach(product => { amt += product.Count * (long)product.Price; });
            // Each product becomes one PrZaltalio line with LogID "0" and the client's DeviceId as
            // TerminalID.
            var prEgases = products.Select(product => new PrZaltalio
            {
                productId = product.ProductId.ToString(),
                donGia = product.Price,
                productC = product.ProductCode,
                productN = product.ProductName,
                dispamt = product.Count * product.Price,
                SalePrice = product.Price,
                RetQty = product.Count,
                soluong = product.Count,
                LogID = "0",
                TerminalID = client.DeviceId,
            }).ToList();
            var posCode = Container.GetConfiguration<string>("POS_CODE");
            var conn = new ConnectionClass();
            // The connection string is "Provider=SQLOledb;" followed by the ZaltalioSqlCon
            // setting.
            conn.Open("Provider=SQLOledb;" + Container.GetConfiguration<string>("ZaltalioSqlCon"));
            // The builder is passed into createZaltalioTransaction and logged afterwards at trace
            // level.
            StringBuilder _sb = new StringBuilder();
            string response;
            try
            {
                var service = new EGASTT(posCode, workShift.WorkShiftCode, conn, tranDate);
                response = service.createZaltalioTransaction("ORD", 1, "T2011", prEgases, string.Empty, string.Empty,
                    string.Empty, string.Empty, string.Empty, _sb, "1", "2", 0, "2", "");
            }
            finally
            {
                // The connection is closed in finally, so a throwing createZaltalioTransaction
                // does not leave it open.
                conn.Close();
            }
            _logger.Trace("[CreateNewOrder]: log tracing: {0}", _sb);
            // The result is split on '|'. When the first field is "OKC", the second field is the
            // txnId, so "OKC|ABC123" gives "ABC123"; any other first field prints the second field
            // and throws OrderFailed.
            var resultVal = response.Split('|');
            string txnId;
            if (resultVal[0] == "OKC")
            {
                txnId = resultVal[1];
            }
            else
            {
                Console.WriteLine(resultVal[1]);
                throw new StationException(Response.OrderFailed);
            }

            var orderSession = new PumpLog
            {
                PumpId = 0,
                TxnId = txnId,
                Amount = amt,
                AmountCal = amt,
                LogTime = DateTime.Now,
                WorkPeriodId = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                WorkShiftCode = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                WorkShiftId = workShift.WorkShiftId,
                ConnectionFocus = client.ConnectionId,
                TransactionType = TransactionType.GoodsTransaction
            };
            return orderSession;
        }

        /// <summary>
        /// Confirms a BRITETOR order payment. Only a statusCode of 200 counts as success, and a missing
        /// or different code throws with the hub message or a default.
        /// </summary>
        private async Task<bool> ConfirmBritetorPayment(PumpLog pumpLog, PresetDataStore quotaStore, PumpConfig pumpConfig)
        {
            // The request body is filled from the quota store's BritetorInfo; Name falls back to
            // OrgName and Phone to OrgPhone.
            var url = await _commonRepository.GetSysParamConfig("britetor_confirm_payment_url");
            var accessToken = await CommonService.GetBritetorAccessToken();
            // Amount and volume are cast to long, so fractional parts are dropped; paymentMethod
            // is 3.
            var response = await HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(url)
                .AddToken(accessToken)
                .AddContent(new
                {
                    requestId = Guid.NewGuid().ToString(),
                    requestDateTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                    customerFullName = quotaStore?.BritetorInfo?.Name ?? quotaStore?.BritetorInfo?.OrgName,
                    customerPhone = quotaStore?.BritetorInfo?.Phone ?? quotaStore?.BritetorInfo?.OrgPhone,
                    customerPersonalId = quotaStore?.BritetorInfo?.Cccd,
                    customerBritetorId = pumpLog.BritetorId,
                    transactionId = pumpLog.TxnId,
                    stationPosCode = Container.GetConfiguration<string>("POS_CODE"),
                    orderCode = quotaStore?.BritetorInfo?.OrderFuel?.orderCode,
                    bankBin = quotaStore?.BritetorInfo?.OrderFuel?.bankBin,
                    paymentMethod = 3,
                    transactionAmount = (long)pumpLog.AmountCal,
                    fuelDetailInfo = new
                    {
                        productCode = pumpConfig?.ProductCode,
                        productName = pumpConfig?.ProductName,
                        quantity = (long)pumpLog.Volume
                    }
                })
                .CallAsync(HttpMethod.Get);

            _logger.Trace("[ConfirmBritetorPayment]: TxnId: {0}, Response: {1}", pumpLog.TxnId, response);

            var responseContent = response.GetContent<JObject>();
            // A null body or a missing statusCode compares as not equal to 200 and is treated as
            // failure.
            if (responseContent?["statusCode"]?.ToObject<int>() != 200)
            {
                var message = responseContent?["message"]?.ToString() ?? "Thanh toán BRITETOR thất bại";
                _logger.Error("[ConfirmBritetorPayment]: TxnId: {0}, Error: {1}", pumpLog.TxnId, message);
                throw new Exception(message);
            }

            _logger.Info("[ConfirmBritetorPayment]: TxnId: {0}, Payment confirmed successfully", pumpLog.TxnId);
            return true;
        }

        /// <summary>
        /// Returns a response whose Code is "000" on success. The BRITETOR path throws on every failure
        /// instead of returning a failed code.
        /// </summary>
        private async Task<QrCodeResponse?> GenerateQrCode(double amount, string purpose, string txnId, PumpConfig pump, string britetorId = null)
        {
            // The retry limit applies only to the BRITETOR path; the offline and bank paths make
            // at most one attempt.
            const int maxAttempts = 3;
            var requireQrPurpose = Container.GetConfiguration<bool>("RequireQrPurpose");
            // With RequireQrPurpose false, the payment content is dropped from every request path
            // below.
            if (!requireQrPurpose)
            {
                purpose = null;
            }

            // The minimum is checked before any request; an amount of 999.5 is rejected.
            if (amount < 1000)
            {
                throw new StationException(Response.QrFailed, "Số tiền tối thiểu để giao dịch là 1.000 VND");
            }

            // With QR_OFF, the QR content is built locally by CrcGenerate from the amount cast to
            // long, with no network call, and is returned as a success.
            if (Container.GetConfiguration<bool>("QR_OFF"))
            {
                var qrCodeOff = CrcGenerate.GenerateQrContext((long)amount, purpose, txnId);
                return new QrCodeResponse
                {
                    QrCode = qrCodeOff,
                    Code = "000",
                    Message = "Success"
                };
            }

            // As in CheckPaymentStatus, the configuration holds the name of the system parameter,
            // and that parameter holds the URL.
            var generateQrUrl = await _commonRepository.GetSysParamConfig(Container.GetConfiguration<string>(
                "URL_CREATE_QR_NAME"));

            var http = HttpCall.CreateNewHttpCallWithSsl().AddUrl(generateQrUrl);
            // The work shift is read for every networked request, but only the BRITETOR body uses
            // it, for shiftId and cashierId.
            var workShift =
                await _webSocketManager.Execute<WorkShiftInfo>(ServerAction.GetWorkShift);
            if (Container.GetConfiguration<string>("PAYMENT_HUB_NAME") == "BRITETOR")
            {
                var config = await _commonRepository.GetReportConfig("BRITETOR_POS2_PARAMS");
                var accessToken = await CommonService.GetBritetorAccessToken();
                // The body is built once, so each retry sends the same requestId (the txnId) and
                // the same qrMode.
                var requestData = new
                {
                    requestId = txnId,
                    requestDateTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                    stationPosCode = Container.GetConfiguration<string>("POS_CODE"),
                    channelId = config["channelId"],
                    amount = (long)amount,
                    ccy = config["ccy"],
                    partnerId = config["partnerId"],
                    merchCode = "BRITETOR" + Container.GetConfiguration<string>("COMPANY_CODE"),
                    paymentContent = purpose,
                    shiftId = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
                    reference = txnId,
                    pumpId = pump?.PumpId.ToString(),
                    cashierId = workShift.UserId,
                    britetorId = britetorId,
                    qrMode = "BRITETOR-" + Guid.NewGuid().ToString(),
                    productCode = pump?.ProductCode,
                };
                
                _logger.Trace("[GenerateQrCode]: Request create qr: {0}", requestData);
                http.AddContent(requestData, "application/json");
                http.AddHeader("Authorization", $"Bearer {accessToken}");

                Exception lastException = null;
                for (var attempt = 1; attempt <= maxAttempts; attempt++)
                {
                    var britetorResponse = await http.CallAsync(HttpMethod.Post);
                    _logger.Info("[GenerateQrCode]: Attempt {0}/{1} - HTTP:{2} Body:{3}", attempt, maxAttempts,
                        (int)britetorResponse.StatusCode, britetorResponse.Content);
                    // A 503, or any status other than 200, throws at once with no retry.
                    if (britetorResponse.StatusCode == HttpStatusCode.ServiceUnavailable)
                    {
                        throw new HttpCallException("Không thể kết nối đến BRITETOR_PAYMENT_HUB");
                    }

                    var content = JObject.Parse(britetorResponse.Content);
                    if (britetorResponse.StatusCode != HttpStatusCode.OK)
                    {
                        throw new HttpCallException(content["errors"]?.First?["defaultMessage"]?.ToString());
                    }

                    // A body without statusCode counts as "0", that is success; the "data" object
                    // is mapped to QrCodeResponse and given Code "000".
                    var statusCode = content.TryGetValue("statusCode", out var code) ? code.ToString() : "0";
                    if (statusCode == "0")
                    {
                        var qrCodeResponse =
                            JsonConvert.DeserializeObject<QrCodeResponse>(JsonConvert.SerializeObject(content["data"]));
                        qrCodeResponse.Code = "000";
                        return qrCodeResponse;
                    }

                    // A non-zero statusCode still counts as success when data carries a non-empty
                    // qrString.
                    var data = content["data"];
                    if (data != null && data.Type != JTokenType.Null &&
                        !string.IsNullOrEmpty(data["qrString"]?.ToString()))
                    {
                        _logger.Warn("[GenerateQrCode]: BRITETOR statusCode={0} but qrString exists, using it. TxnId: {1}",
                            statusCode, txnId);
                        var qrCodeResponse =
                            JsonConvert.DeserializeObject<QrCodeResponse>(JsonConvert.SerializeObject(data));
                        qrCodeResponse.Code = "000";
                        return qrCodeResponse;
                    }

                    // The hub message is preferred over the resolved text, and is passed as the
                    // override only when it differs from that text.
                    var message = content["message"]?.ToString();
                    var errorResponse = BankErrorCodeTransfer.Resolve(statusCode, "BRITETOR");
                    var errorMessage = !string.IsNullOrEmpty(message) ? message : errorResponse.Message;
                    lastException = new StationException(errorResponse,
                        errorMessage == errorResponse.Message ? null : errorMessage);
                    _logger.Warn("[GenerateQrCode]: BRITETOR statusCode={0}, attempt {1}/{2}, retrying... TxnId: {3}",
                        statusCode, attempt, maxAttempts, txnId);
                    // Status "813" ends the retries at once with the error just built.
                    if (statusCode == "813")
                    {
                        _logger.Error("[GenerateQrCode]: BRITETOR 813 - QR already created but no qrString. TxnId: {0}",
                            txnId);
                        throw lastException;
                    }

                    // After the last attempt there is no wait or rebuild; the loop exits and the
                    // stored error is thrown. Example: three attempts that all return a non-zero
                    // status without a qrString throw the third attempt's error.
                    if (attempt >= maxAttempts)
                    {
                        continue;
                    }

                    // Waits one second, then builds a new HttpCall with the same body and bearer
                    // header for the next attempt.
                    await Task.Delay(1000);
                    http = HttpCall.CreateNewHttpCallWithSsl().AddUrl(generateQrUrl);
                    http.AddContent(requestData, "application/json");
                    http.AddHeader("Authorization", $"Bearer {accessToken}");
                }

                _logger.Error("[GenerateQrCode]: All {0} attempts failed. TxnId: {1}", maxAttempts, txnId);
                throw lastException ?? new HttpCallException("Tạo QR thất bại");
            }

            // Bank path: one POST with the amount, an optional purpose, the txnId, usageMode 0 and
            // TERMINAL_ID as merchId. The caller checks Code for "000".
            http.AddContent(new
            {
                amount,
                purpose,
                txnId,
                usageMode = 0,
                merchId = Container.Configuration["TERMINAL_ID"]
            }, "application/json");

            var response = await http.CallAsync(HttpMethod.Post);
            _logger.Trace("[GenerateQrCode]: Response from api generate qr: {0}", response);
            return response.GetContent<QrCodeResponse>();
        }

        /// <summary>
        /// Drops the cached invoice details. When the removal took effect, the live log's
        /// HasInvoiceInfo is cleared and every discount is set to HasPayment "NO", so the
        /// confirmation paths issue no e-invoice.
        /// </summary>
        public async Task<bool> RemoveInvoiceInfo(string txnId)
        {
            var cache = StationCache.Instance();
            var cacheKey = $"InvoiceInfo_{txnId}";

            if (!cache.CheckExist(cacheKey))
            {
                _logger.Info("RemoveInvoiceInfo: Không tìm thấy thông tin hóa đơn trong bộ nhớ tạm. TxnId: {0}", txnId);
                // False means nothing was cached for the txnId; the live log is not touched.
                return false;
            }

            cache.Remove(cacheKey);
            _logger.Info("RemoveInvoiceInfo: Đã xóa thông tin hóa đơn khỏi bộ nhớ tạm. TxnId: {0}", txnId);
            if (!cache.CheckExist(cacheKey))
            {

                var pumpLog = await _webSocketManager.Execute<PumpLog>(ServerAction.AccessData,
                    txnId);

                if (pumpLog is not null)
                {

                    pumpLog.HasInvoiceInfo = false;
                    if (pumpLog.Discounts is not null)
                    {
                        foreach (var discount in pumpLog.Discounts.Values)
                        {
                            discount.HasPayment = "NO";
                        }
                    }
                    await _webSocketManager.Execute<PumpLog>(ServerAction.UpdateDataWithKey,
                        txnId, pumpLog);
                }
            }
            // True is returned once the cache entry is gone, even when no live log was found to
            // update.
            return true;
        }

        /// <summary>
        /// Caches the invoice details and marks the live log. BritetorInfo, when present, replaces
        /// TaxInfo and supplies BritetorId.
        /// </summary>
        public async Task<dynamic> SaveInvoiceInfo(CreateInvoiceRequest request)
        {
            // Xử lý chuyển đổi BritetorInfo sang TaxInfo và lấy BritetorId
            if (request.BritetorInfo != null)
            {
                // After the conversion, the cached request carries TaxInfo and BritetorId from the
                // BRITETOR details.
                request.TaxInfo = request.BritetorInfo.ToTaxInfo();
                request.BritetorId = request.BritetorInfo.BritetorId;
            }

            var cache = StationCache.Instance();
            var cacheKey = $"InvoiceInfo_{request.TxnId}";
            // The cached request is what ConfirmPayment and CheckPaymentStatus later read to issue
            // an e-invoice.
            cache.Add(cacheKey, request);
            _logger.Info("Đã lưu thông tin hóa đơn vào bộ nhớ tạm cho TxnId: {0}", request.TxnId);
            if (cache.CheckExist(cacheKey))
            {
                var pumpLog = await _webSocketManager.Execute<PumpLog>(ServerAction.AccessData,
                    request.TxnId);

                if (pumpLog is not null)
                {

                    pumpLog.HasInvoiceInfo = true;
                    // The discount flag changes only when the request names a payment type and the
                    // log has a discount for that type; otherwise only HasInvoiceInfo is set.
                    if (request.PaymentType is not null)
                    {
                      if (pumpLog.Discounts is not null)
                        {
                            if (pumpLog.Discounts.TryGetValue((int)request.PaymentType, out var discount))
                            {
                                // "NO" turns the discount's payment flag off. Any other value,
                                // null included, sets it to "YES", which the confirmation paths
                                // need before they issue an e-invoice.
                                if(request.HasPayment == "NO")
                                {
                                  discount.HasPayment = "NO";
                                  // With "NO" and no QR on the log, the cache entry is removed
                                  // again and success false is returned. Example: type 3, "NO", no
                                  // QR gives false; the same request after a QR exists keeps the
                                  // entry and returns true.
                                  if(pumpLog.QrCodeInfo?.QrCode == null)
                                  {
                                    cache.Remove(cacheKey);
                                    pumpLog.HasInvoiceInfo = false;
                                    await _webSocketManager.Execute<PumpLog>(ServerAction.UpdateDataWithKey, request.TxnId, pumpLog);
                                    return new
                                    {
                                        success = false,
                                        txnId = request.TxnId,
                                        message = "Đã xóa thông tin hóa đơn khi không tồn tại QR và không dùng chiết khấu !"
                                    };
                                  }

                                }
                                else
                                {
                                  discount.HasPayment = "YES";
                                }
                            }
                        }
                    }

                    await _webSocketManager.Execute<PumpLog>(ServerAction.UpdateDataWithKey, request.TxnId, pumpLog);
                }
            }
            return new
            {
                success = true,
                txnId = request.TxnId,
                message = Response.InvoiceInfoSuccess.Message
            };
        }


        /// <summary>
        /// Reads the cached invoice details without changing anything; a missing entry gives
        /// success false with the InvoiceInfoFailed message.
        /// </summary>
        public dynamic GetInvoiceInfo(string txnId)
        {
            var cache = StationCache.Instance();
            var cacheKey = $"InvoiceInfo_{txnId}";

            var cachedData = cache.Get<CreateInvoiceRequest>(cacheKey);
            if (cachedData == null)
            {
                return new
                {
                    success = false,
                    txnId = txnId,
                    message = Response.InvoiceInfoFailed.Message 
                };
            }
            
            // Đảm bảo dữ liệu trả về luôn giống như khi lưu.
            return new
            {
                success = true,
                txnId = txnId,
                data = cachedData,
                message = "Lấy thông tin hóa đơn thành công"
            };
        }

        /// <summary>
        /// Polls the IPN endpoint for up to 30 minutes, or until the token is cancelled, then
        /// records any successful notification as a type-3 payment on the log.
        /// </summary>
        private async Task GetIpn(PumpLog pumpLog, CancellationToken cancellationToken)
        {
            var url = await _commonRepository.GetSysParamConfig("GET_IPN_URL");
            HttpResponseData responseData = null;
            var time = DateTime.Now;
            var endTime = time.AddMinutes(30);
            // Each request passes 30000 and the token to CallAsync. A 204 means no notification
            // yet and the loop asks again; any other status ends the loop.
            while (!cancellationToken.IsCancellationRequested && time <= endTime)
            {
                responseData = await HttpCall.CreateNewHttpCallWithSsl()
                    .AddUrl(url + "?txnId=" + pumpLog.TxnId + "&posId=" + Container.GetConfiguration<string>("POS_ID"))
                    .CallAsync(HttpMethod.Get, 30000, cancellationToken);
                if (responseData.StatusCode != HttpStatusCode.NoContent)
                {
                    break;
                }

                time = DateTime.Now;
                // Cleared after each 204, so a loop ended by timeout or cancellation leaves
                // nothing to process.
                responseData = null;
            }

            // The entry is removed here, but the source is disposed only when not cancelled,
            // because a cancelling CheckPaymentStatus has already disposed it.
            _concurrentDictionary.TryRemove(pumpLog.TxnId, out var tokenSource);
            if (tokenSource != null && !cancellationToken.IsCancellationRequested)
            {
                tokenSource.Dispose();
            }

            // Only a successful response is processed; a non-204 failure status ends the poll
            // without any change.
            if (responseData is not { IsSuccess: true }) return;
            _logger.Info("[GetIpn]: Response: {0}", responseData);
            try
            {
                var paymentConfirmMessage = responseData.GetContent<PaymentConfirmMessage>();
                // A log already settled, for example by CheckPaymentStatus meanwhile, is left
                // unchanged.
                if (pumpLog.PaymentState == PaymentEnums.PaymentSuccess) return;
                await _pumpLogRepository.UpdatePaymentStatus(
                    paymentConfirmMessage.ToPaymentRequest(3), pumpLog);
                // The live log is marked paid as type 3 and pushed; the repository's result is not
                // checked on this path.
                pumpLog.PaymentState = PaymentEnums.PaymentSuccess;
                pumpLog.PaymentType = 3;
                _logger.Info("[GetIpn]: PumpLog: {0}", pumpLog);
                await CommonService.UpdatePumpLog(pumpLog);
            }
            catch (Exception e)
            {
                // Errors are printed to the console and rethrown unchanged to the caller.
                Console.WriteLine(e);
                throw;
            }
        }
    }
}
