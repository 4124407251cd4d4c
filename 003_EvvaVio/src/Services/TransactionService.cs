/*
 * Runs the fuel-station transaction flows for clients connected over WebSocket. It identifies
 * customers and looks up tax data, validates quota presets and sends them to pumps through the
 * Agas controller, records loyalty, and issues e-invoices through an ADODB-backed invoice library.
 * After an invoice it pushes results to ESC, a portal and an e-receipt service. Each public entry
 * point takes a connection id and resolves the client from the shared ConnectionManager. Per-pump
 * state is read and written by sending ServerAction commands through the WebSocketManager
 * mediator, and settings come from Config.Container and sys-param lookups in ICommonRepository.
 * The usual order is: an identification call that may save the identity to the pump, then a preset
 * call that validates and sets the pump, then CreateEInvoice, which builds the invoice from the
 * logged transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace EvvaVio.Services;

/// <summary>
/// The service keeps no per-transaction state in its fields. Preset data, cached pump logs and
/// invoice info live in pump-side storage reached through the mediator, in StationCache, or in the
/// repositories.
/// </summary>
[CustomAttributes.Service]
public class TransactionService
{
    private readonly Repository.Interface.IPumpLogRepository _pumpLogRepository;
    private readonly Repository.Interface.IWorkShiftRepository _workShiftRepository;
    private readonly Repository.Interface.ICustomerRepository _customerRepository;
    private readonly Repository.Interface.IEInvoiceRepository _invoiceRepository;
    /// <summary>
    /// Despite its name, this field is the transaction repository. It supplies local tax codes,
    /// remaining litres, used credit, due dates, order lines, ESC transaction data and contract
    /// ids.
    /// </summary>
    private readonly Repository.Interface.ITransactionRepository _transaction;
    private readonly Repository.Interface.ICommonRepository _commonRepository;
    /// <summary>
    /// Shared registry of client connections. GetConnection maps a connection id to the client,
    /// which carries PumpFocus, DeviceId and ConnectionId, and SendMessage pushes a ResponseBase
    /// back to that client.
    /// </summary>
    private readonly Config.ConnectionManager<WebSocket> _connectionManager;
    /// <summary>
    /// Dispatches ServerAction commands and returns typed results. These commands cover pump reads,
    /// pump commands, cache updates and raw SendToAgas requests, and nearly every pump-state read
    /// or write in this class goes through them.
    /// </summary>
    private readonly Mediators.IMediator<Enums.ServerAction> _webSocketManager;
    private readonly LoggerConfig.CustomLogger _logger = LoggerConfig.LoggerFactory.CreateLogger(typeof(TransactionService));
    private readonly Repository.Interface.IPriceRepository _priceRepository;
    /// <summary>
    /// These two constants are configuration keys, not values. They are passed to
    /// Config.Container.GetConfiguration to read the company and point-of-sale codes sent to every
    /// remote service.
    /// </summary>
    private const string CompanyCode = "COMPANY_CODE";
    private const string PosCode = "POS_CODE";

    public TransactionService(Repository.Interface.IPumpLogRepository pumpLogRepository, Repository.Interface.IWorkShiftRepository workShiftRepository, Repository.Interface.IEInvoiceRepository invoiceRepository, Repository.Interface.ITransactionRepository transaction, Repository.Interface.ICommonRepository commonRepository, Repository.Interface.ICustomerRepository customerRepository, Repository.Interface.IPriceRepository priceRepository)
    {
        _pumpLogRepository = pumpLogRepository;
        _workShiftRepository = workShiftRepository;
        _invoiceRepository = invoiceRepository;
        _transaction = transaction;
        _commonRepository = commonRepository;
        _customerRepository = customerRepository;
        _priceRepository = priceRepository;
        // Both collaborators are process-wide instances fetched here rather than injected, so
        // every TransactionService shares one connection registry and one mediator.
        _connectionManager = Config.ConnectionManager<WebSocket>.GetInstant();
        _webSocketManager = Mediators.WebSocketManager.CreateInstant();
    }
    
    /// <summary>
    /// Looks up tax info in the local repository first and falls back to the remote lookup. A QHNS
    /// search skips the local repository, so the list stays empty and the remote call always runs.
    /// Any exception is printed and swallowed, and the list built so far (possibly empty) is
    /// returned, so a failed lookup looks the same to callers as "not found".
    /// </summary>
    public async Task<List<Model.Transaction.TaxInfo>> GetBritetorTaxInfo(Guid _, Model.Requests.SearchTaxRequest taxCode)
    {
        var listTaxInfo = new List<Model.Transaction.TaxInfo>();
        try
        {
            if (taxCode.Type != Enums.SearchTaxType.QHNS)
            {
                listTaxInfo = await _transaction.GetTaxCode(taxCode.Value);
            }

            // An empty local result triggers the remote lookup; a non-empty local result is
            // returned as is.
            if (listTaxInfo.Count == 0)
            {
                listTaxInfo = await GetTaxInfosFromCenter(taxCode, CancellationToken.None);
            }

            return listTaxInfo;
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex);
            return listTaxInfo;
        }
    }

    /// <summary>
    /// Fetches an order from the GET_ORDER_URL endpoint with the order code as a query parameter.
    /// Any response code other than "00" becomes a StationException that carries the remote
    /// message.
    /// </summary>
    public async Task<object> GetOrderInfo(Guid connectionId, string orderCode)
    {
        string url = Config.Container.GetConfiguration<string>("GET_ORDER_URL");
        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(url + "?orderCode=" + orderCode)
            .CallAsync(HttpMethod.Get);
        _logger.Info("[GetOrderInfo]: Response from order api: {0}", responseData);
        Model.Responses.AlsavoResponse responseContent = responseData.GetSuccessContent<Model.Responses.AlsavoResponse>();
        if (responseContent.Code != "00")
        {
            throw new Exceptions.StationException(responseContent.Message);
        }

        // Round-tripping Data through JSON turns the loosely typed payload into the concrete
        // OrderInfo type.
        return JsonConvert.DeserializeObject<Model.Responses.OrderInfo>(JsonConvert.SerializeObject(responseContent.Data));
    }

    /// <summary>
    /// Identifies a customer for the client's focused pump. If that pump is running a quota
    /// transaction, the POS customer table is tried first, and a hit is saved to the pump and
    /// returned. Otherwise the remote identity service is queried. For a preset pump with debt
    /// required, the remote result is merged with POS pricing, saved to the pump, and enriched with
    /// portal quota and ESC credit. If that enrichment fails, a pending credit order is fetched
    /// through APP_BRITETOR instead and the customer becomes Ecommerce.
    /// </summary>
    public async Task<Model.MasterData.BritetorInfo> GetBritetorInfo(Guid connectionId, Model.Requests.GetBritetorInfoRequest request)
    {
        // This flag is set only when the POS lookup rejects the customer. It later chooses "1"
        // instead of "2" as the order-type argument of GetOrderCredit.
        bool requestNationDebt = false;
        var connection = _connectionManager.GetConnection(connectionId);
        // For search type "9" the value is left-padded with zeros to nine characters, so "12345"
        // becomes "000012345"; longer values are unchanged.
        if (request.TypeSearching == "9")
        {
            request.ValueSearching = request.ValueSearching.PadLeft(9, '0');
        }

        // If no connection is registered for the id, the null-conditional operator passes null as
        // the pump id.
        var pumpConfig = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, connection?.PumpFocus);
        // The property pattern is false when pumpConfig is null, so a missing pump counts as a
        // non-preset pump and skips the POS branch.
        var isPresetPump = pumpConfig is { PumpStatus: Enums.PumpStatus.QuotaExecuting };
        // The default result carries only the pump's sale price, or 0 without a pump config. Its
        // BritetorId stays unset, so the early return below is skipped unless the POS branch
        // replaces this object with one that has an id.
        var britetorPartner = new Model.MasterData.BritetorInfo { Price = pumpConfig?.SalePrice ?? 0 };

        if (isPresetPump)
        {
            // Reads the pump's stored preset data. Identification is refused when both stored
            // preset data and a preset transaction id exist, because a transaction is then already
            // running on the pump.
            var quotaStore = await _webSocketManager.Execute<Model.Storage.PresetDataStore>(Enums.ServerAction.SendCommandToPump, pumpConfig.PumpId,
                Enums.PumpAction.AccessData);
            if (quotaStore != null && !string.IsNullOrEmpty(pumpConfig.TxnIdPreset))
                throw new Exceptions.StationException(Utils.Response.IdentifyFailed, "Giao dịch đang thực hiện, không thể thực hiện định danh");

            try
            {
                // Throws InvalidCustomerToPosException for an id that is not a POS customer;
                // otherwise it returns pricing, contract and credit info. Because preset and
                // presetData are null here, the customer-type switch inside that method is
                // skipped.
                britetorPartner = await CheckCustomerIsCustomerOfPos(request.ValueSearching,
                    pumpConfig.ProductId, null, request.IsRequireDebt);
                // Write data to PumpLog for update invoice with britetor information
                await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, connection.PumpFocus,
                    Enums.PumpAction.SaveIdentityTransaction, britetorPartner, request.License);
            }
            catch (Exceptions.InvalidCustomerToPosException ex)
            {
                Console.WriteLine(ex);
                // Not being a POS customer is not an error here. The flow continues to the remote
                // identity service, and the flag changes the order type used in the fallback
                // credit-order path.
                requestNationDebt = true;
            }
        }

        // Returns early only when the POS result carries a BritetorId. The default object and any
        // POS result without an id continue to the remote service.
        if (britetorPartner.BritetorId != null)
        {
            return britetorPartner;
        }

        // The remote identity URL is read from sys-param config on every call.
        string britetorUrl = await _commonRepository.GetSysParamConfig("KTM_BRITETOR_URL_GET_PLXID");
        var currentDate = DateTime.Now;
        // requestId is the local time to the second in ddMMyyyyHHmmss form, so two calls within
        // the same second send the same id.
        var content = new
        {
            requestId = $"{currentDate:ddMMyyyyHHmmss}",
            requestDate = $"{currentDate:dd-MM-yyyy HH:mm:ss}",
            idType = request.TypeSearching,
            idNumber = request.ValueSearching,
            pumpSerialNo = "",
            txnType = "1",
            amountEmbedded = 0,
            embeddedRef = string.Empty,
            checksum = "checksum"
        };

        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(britetorUrl)
            .AddContent(content)
            .CallAsync(HttpMethod.Post);
        _logger.Info("[GetBritetorInfo]: Response from britetor: {0}", responseData);
        // Any StatusCode other than "1" is a failure, and the service's Message becomes the
        // exception text.
        var britetorInfo = responseData.GetContent<Model.MasterData.BritetorInfo>();
        if (britetorInfo.StatusCode != "1")
        {
            _logger.Error("[GetBritetorInfo]: Get britetor info error: {0}", britetorInfo.Message);
            throw new Exceptions.StationException(britetorInfo.Message);
        }

        // The raw remote info is returned unless this is a preset pump and the request requires
        // debt. Only that case merges pricing and fetches quota and credit.
        if (!isPresetPump || !request.IsRequireDebt)
        {
            return britetorInfo;
        }

        // The POS price is preferred; a POS price of 0 falls back to the pump's sale price.
        // PriceId, contract and address come from the POS result, so they keep the default
        // object's values when the POS lookup failed.
        britetorInfo.Price = britetorPartner.Price == 0 ? pumpConfig.SalePrice : britetorPartner.Price;
        britetorInfo.PriceId = britetorPartner.PriceId;
        britetorInfo.ContractNo = britetorPartner.ContractNo;
        britetorInfo.Address = britetorPartner.Address;
        britetorPartner = britetorInfo;

        // Write data to PumpLog for update invoice with britetor information
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, connection.PumpFocus,
            Enums.PumpAction.SaveIdentityTransaction, britetorPartner, request.License);

        try
        {
            // Quota and credit are fetched after the identity is saved to the pump, so a failure
            // here does not undo that save. GetQuota gets no preset, so the quantity, price and
            // amount it sends are all 0.
            var quotaResult = await GetQuota(connection, pumpConfig, britetorPartner.BritetorId, request.License);
            britetorPartner.CustQuota = quotaResult.Qhm;
            britetorPartner.DriverQuota = quotaResult.Data;
            // With no preset the checked amount is 0, so ESC rejects only when used credit already
            // reaches the limit. Example: CLimit 5,000,000 and CUsed 1,200,000 give CreditRemain
            // 3,800,000.
            long creditRemain = await GetAvailableCreditLimitFromEsc(null, britetorPartner.BritetorId, null, pumpConfig.ProductCode);
            britetorPartner.CreditRemain = creditRemain;
        }
        catch (Exception webEx)
        {
            // This fallback runs when the quota or credit lookup fails. It queries a pending
            // credit order through APP_BRITETOR over an ADODB connection built from the
            // ZaltalioSqlCon setting.
            StringBuilder detailError = new();
            ADODB.Connection conn = new ADODB.Connection();
            conn.Open("Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "");
            ADODB.Recordset rs = new ADODB.Recordset();
            rs.ActiveConnection = conn;

            string companyCode = Config.Container.GetConfiguration<string>(CompanyCode);
            string posCode = Config.Container.GetConfiguration<string>(PosCode);

            var orderCredit = new APP_BRITETOR.BritetorOrderFuel();
            // GetOrderCredit reports failure either by returning a non-empty string or by leaving
            // fuelOrderId empty. Either case throws the original quota or credit error message,
            // and detailError is only printed.
            var s = APP_BRITETOR.GetOrderCredit(ref rs, companyCode, posCode, britetorPartner.BritetorId, requestNationDebt ? "1" : "2",
                britetorPartner.Phone ?? britetorPartner.OrgPhone, request.License, pumpConfig.ProductCode, ref orderCredit, ref detailError);
            Console.WriteLine(detailError);
            if (!string.IsNullOrEmpty(s) || string.IsNullOrEmpty(orderCredit.fuelOrderId))
            {
                throw new Exceptions.StationException(webEx.Message);
            }
            // Litres are derived from the order total and the merged price, rounded to 3 places.
            // Example: 1,000,000 / 23,450 gives 42.644.
            orderCredit.quantityBuy = Math.Round(orderCredit.totalAmountOrder / britetorPartner.Price, 3);
            britetorPartner.OrderFuel = orderCredit;
            // Marking the customer Ecommerce sends later preset validation, pay-log insertion and
            // the invoice-time order notification down the app-order paths.
            britetorPartner.CustomerType = Enums.CustomerType.Ecommerce;
        }

        return britetorPartner;
    }

    /// <summary>
    /// Runs the same identification flow as GetBritetorInfo, driven by request.PumpId instead of
    /// the client's focused pump. It first checks that the pump is known to Agas. The quota branch
    /// depends on request.IsQuotaRequest rather than the pump's status. A POS hit is returned
    /// without being saved to the pump, and a non-quota request gets the remote identity without
    /// quota, credit or a save.
    /// </summary>
    public async Task<Model.MasterData.BritetorInfo> GetBritetorInfoWithoutSession(Guid connectionId, Model.Requests.GetBritetorInfoRequest request)
    {
        _logger.Info("[GetBritetorInfoWithoutSession] START - PumpId={0}, IsQuotaRequest={1}, TypeSearching={2}, ValueSearching={3}",
            request.PumpId, request.IsQuotaRequest, request.TypeSearching, request.ValueSearching);
        bool requestNationDebt = false;
        // The connection may be null. It is used only for logging, as the focus argument of the
        // Agas check (0 when null), and as an argument to GetQuota.
        var connection = _connectionManager.GetConnection(connectionId);
        if (request.TypeSearching == "9")
        {
            request.ValueSearching = request.ValueSearching.PadLeft(9, '0');
        }

        var pumpConfig = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, request.PumpId);
        _logger.Info("[GetBritetorInfoWithoutSession]: PUMP_RESULT - PumpId={0}, Found={1}, ConnectionId={2}, PumpFocus={3}", 
            request.PumpId, pumpConfig != null, connectionId, connection?.PumpFocus);
        
        // A quota request needs a pump config for the checks and saves below, so a missing pump
        // aborts here. A non-quota request may continue without one.
        if (request.IsQuotaRequest && pumpConfig == null)
        {
            _logger.Error("[GetBritetorInfoWithoutSession]: PUMP_NOT_FOUND - PumpId={0} không tìm thấy, không thể thực hiện định danh. ConnectionId={1}", 
                request.PumpId, connectionId);
            throw new Exceptions.StationException(Utils.Response.PumpFailed, $"Không tìm thấy cấu hình vòi bơm {request.PumpId}");
        }
        
        // The pump must appear in the live Agas pump list before identification.
        // ValidatePumpWithAgas retries once and throws PumpNotFound if the pump is still missing.
        if (pumpConfig != null)
        {
            await ValidatePumpWithAgas(pumpConfig.PumpId, connection?.PumpFocus ?? 0);
        }
        
        var britetorPartner = new Model.MasterData.BritetorInfo { Price = pumpConfig?.SalePrice ?? 0 };

        if (request.IsQuotaRequest)
        {
            _logger.Info("[GetBritetorInfoWithoutSession]: IsQuotaRequest=true, calling AccessData for PumpId={0}", pumpConfig.PumpId);
            var quotaStore = await _webSocketManager.Execute<Model.Storage.PresetDataStore>(Enums.ServerAction.SendCommandToPump, pumpConfig.PumpId,
                Enums.PumpAction.AccessData);
            _logger.Info("[GetBritetorInfoWithoutSession]: QuotaStore={0}, TxnIdPreset={1}", quotaStore != null, pumpConfig.TxnIdPreset);
            // Identification is refused while the pump has both stored preset data and a preset
            // transaction id, since a transaction is then already running.
            if (quotaStore != null && !string.IsNullOrEmpty(pumpConfig.TxnIdPreset))
                throw new Exceptions.StationException(Utils.Response.IdentifyFailed, "Giao dịch đang thực hiện, không thể thực hiện định danh");

            try
            {
                // Unlike GetBritetorInfo, a POS hit is not written to the pump with
                // SaveIdentityTransaction before it is returned.
                britetorPartner = await CheckCustomerIsCustomerOfPos(request.ValueSearching,
                    pumpConfig.ProductId, null, request.IsRequireDebt);
            }
            catch (Exceptions.InvalidCustomerToPosException ex)
            {
                // A customer outside the POS is logged as a warning. The flow continues to the
                // remote service, with the flag selecting order type "1" in the fallback path.
                _logger.Warn("[GetBritetorInfoWithoutSession]: InvalidCustomerToPosException - {0}", ex.Message);
                requestNationDebt = true;
            }
        }

        // Returns the POS result directly when it carries a BritetorId.
        if (britetorPartner.BritetorId != null)
        {
            return britetorPartner;
        }

        string britetorUrl = await _commonRepository.GetSysParamConfig("KTM_BRITETOR_URL_GET_PLXID");
        var currentDate = DateTime.Now;
        var content = new
        {
            requestId = $"{currentDate:ddMMyyyyHHmmss}",
            requestDate = $"{currentDate:dd-MM-yyyy HH:mm:ss}",
            idType = request.TypeSearching,
            idNumber = request.ValueSearching,
            pumpSerialNo = "",
            txnType = "1",
            amountEmbedded = 0,
            embeddedRef = string.Empty,
            checksum = "checksum"
        };

        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(britetorUrl)
            .AddContent(content)
            .CallAsync(HttpMethod.Post);
        _logger.Info("[GetBritetorInfoWithoutSession]: Response from britetor: {0}", responseData);
        var britetorInfo = responseData.GetContent<Model.MasterData.BritetorInfo>();
        // The remote identity call succeeds only with StatusCode "1"; any other status throws with
        // the service's message.
        if (britetorInfo.StatusCode != "1")
        {
            _logger.Error("[GetBritetorInfoWithoutSession]: Get britetor info error: {0}", britetorInfo.Message);
            throw new Exceptions.StationException(britetorInfo.Message);
        }
        
        // A non-quota request ends here with the raw remote identity, even when a pump config was
        // found.
        if (!request.IsQuotaRequest)
        {
            return britetorInfo;
        }

        // The same merge as in GetBritetorInfo: the POS price wins unless it is 0, and PriceId,
        // contract and address are copied from the POS result.
        britetorInfo.Price = britetorPartner.Price == 0 ? pumpConfig.SalePrice : britetorPartner.Price;
        britetorInfo.PriceId = britetorPartner.PriceId;
        britetorInfo.ContractNo = britetorPartner.ContractNo;
        britetorInfo.Address = britetorPartner.Address;
        britetorPartner = britetorInfo;

        // Write data to PumpLog for update invoice with britetor information
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, pumpConfig.PumpId,
            Enums.PumpAction.SaveIdentityTransaction, britetorPartner, request.License);

        try
        {
            // Enrichment happens after the identity is saved to the pump, so a failure here only
            // triggers the credit-order fallback below.
            var quotaResult = await GetQuota(connection, pumpConfig, britetorPartner.BritetorId, request.License);
            britetorPartner.CustQuota = quotaResult.Qhm;
            britetorPartner.DriverQuota = quotaResult.Data;
            long creditRemain = await GetAvailableCreditLimitFromEsc(null, britetorPartner.BritetorId, null, pumpConfig.ProductCode);
            britetorPartner.CreditRemain = creditRemain;
        }
        catch (Exception webEx)
        {
            StringBuilder detailError = new();
            ADODB.Connection conn = new ADODB.Connection();
            conn.Open("Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "");
            ADODB.Recordset rs = new ADODB.Recordset();
            rs.ActiveConnection = conn;

            string companyCode = Config.Container.GetConfiguration<string>(CompanyCode);
            string posCode = Config.Container.GetConfiguration<string>(PosCode);

            var orderCredit = new APP_BRITETOR.BritetorOrderFuel();
            // GetOrderCredit must both return an empty string and fill fuelOrderId. Otherwise the
            // original quota or credit error is rethrown.
            var s = APP_BRITETOR.GetOrderCredit(ref rs, companyCode, posCode, britetorPartner.BritetorId, requestNationDebt ? "1" : "2",
                britetorPartner.Phone ?? britetorPartner.OrgPhone, request.License, pumpConfig.ProductCode, ref orderCredit, ref detailError);
            Console.WriteLine(detailError);
            if (!string.IsNullOrEmpty(s) || string.IsNullOrEmpty(orderCredit.fuelOrderId))
            {
                throw new Exceptions.StationException(webEx.Message);
            }
            // The order total is converted to litres at the merged price, rounded to 3 places.
            // Example: 500,000 / 25,000 gives 20.000.
            orderCredit.quantityBuy = Math.Round(orderCredit.totalAmountOrder / britetorPartner.Price, 3);
            britetorPartner.OrderFuel = orderCredit;
            britetorPartner.CustomerType = Enums.CustomerType.Ecommerce;
        }

        return britetorPartner;
    }

    /// <summary>
    /// Records loyalty for a completed transaction. When the request carries no customer identity,
    /// the identity saved with the invoice info in StationCache is reused; that entry is keyed
    /// "InvoiceInfo_" plus the TxnId, and a missing entry fails with CustomerInfoNotFound. Accounts
    /// whose BalanceStatus starts with "0" are rejected. The overload below posts the record, and
    /// the pump log it returns is saved with UpdatePumpLog.
    /// </summary>
    public async Task SendLoyaltyData(Guid connectionId, Model.Requests.LoyaltyData loyalty)
    {
        var client = _connectionManager.GetConnection(connectionId);
        _logger.Info("[SendLoyaltyData]: Get loyalty info: {0}", loyalty);
        // The pump log is resolved before the identity check because the cache key is built from
        // the log's TxnId. It is looked up with payment type 0.
        var pumpLog = await Utils.CommonService.GetPumpLog(loyalty.TxnId, client.ConnectionId, 0);
        if (loyalty.BritetorInfo == null)
        {
            var invoiceInfo = Config.StationCache.Instance().Get<Model.Requests.CreateInvoiceRequest>($"InvoiceInfo_{pumpLog.TxnId}");
            if (invoiceInfo == null)
            {
                _logger.Error("[SendLoyaltyData]: Invoice info not found for txnId: {0}", loyalty.TxnId);
                throw new Exceptions.StationException(Utils.Response.CustomerInfoNotFound);
            }
            
            loyalty.BritetorInfo = invoiceInfo.BritetorInfo;
        }
        // A null BalanceStatus passes; only a status beginning with "0" blocks loyalty.
        if (loyalty.BritetorInfo.BalanceStatus != null && loyalty.BritetorInfo.BalanceStatus.StartsWith("0"))
            throw new Exceptions.StationException(Utils.Response.LoyaltyFailed, "Tài khoản không sử dụng tích điểm");

        // The product name sent with loyalty comes from the client's focused pump.
        var pump = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, client.PumpFocus);
        pumpLog = await SendLoyaltyData(loyalty.BritetorInfo, loyalty.Vehicle, pump, pumpLog);
        await Utils.CommonService.UpdatePumpLog(pumpLog);
    }

    /// <summary>
    /// Posts one loyalty transaction with a bearer token to KTM_BRITETOR_URL_WRITELOG. It then
    /// marks the pay log and copies the customer id and tax number onto the returned pump log.
    /// pointSaved is subtracted from the computed amount: AmountCal 300,000 with 20,000 saved posts
    /// 280,000. Every failure is logged and rethrown as a StationException carrying the original
    /// message.
    /// </summary>
    public async Task<Model.Transaction.PumpLog> SendLoyaltyData(
        Model.MasterData.BritetorInfo britetor,
        string license,
        Model.Configuration.PumpConfig pump,
        Model.Transaction.PumpLog pumpLog,
        double pointSaved = 0)
    {
        string url = await _commonRepository.GetSysParamConfig("KTM_BRITETOR_URL_WRITELOG");
        
        // batchId is a fresh GUID on each call, so a repeated call is sent as a new batch.
        var content = new
        {
            batchId = Guid.NewGuid(),
            batchDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
            transactions = new[] {
                new
                {
                    txnId = pumpLog.TxnId,
                    amount = pumpLog.AmountCal - pointSaved,
                    txnType = 101,
                    embedRef = string.Empty,
                    pumpSerialNo = "1",
                    britetorId = britetor.BritetorId,
                    amountEmbedded = 0d,
                    txnDatetime = $"{pumpLog.LogTime:dd-MM-yyyy HH:mm:ss}",
                    extTxnType = 6,
                    licensePlate = license,
                    productId = pumpLog.ProductCode,
                    productName = pump?.ProductName,
                    volume = pumpLog.Volume,
                    price = 0d
                }
            },
            checksum = "checksum"
        };

        try
        {
            string token = await Utils.CommonService.GetBritetorAccessToken();
            Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(url)
                .AddToken(token)
                .AddContent(content)
                .CallAsync(HttpMethod.Post);
            // Data is expected to be a list of per-transaction results. Only the first item's
            // Reason is used for the error text.
            Model.Responses.BritetorResponse response = responseData.GetContent<Model.Responses.BritetorResponse>();

            var britetorResponseData = JsonConvert.DeserializeObject<List<Model.Responses.GetDataBritetorResponse>>(JsonConvert.SerializeObject(response?.Data));
            
            _logger.Info("[SendLoyaltyData]: Response loyalty info: {0}", responseData);
            // StatusCode must be exactly "1". A null response also fails, with a null message when
            // no reasons came back.
            if (response?.StatusCode != "1")
            {
                _logger.Error("[SendLoyaltyData]: Loyalty error: {0}", britetorResponseData?.FirstOrDefault()?.Reason);
                throw new Exceptions.StationException(britetorResponseData?.FirstOrDefault()?.Reason);
            }

            // The repository update runs only after a successful remote post, so a failed post
            // leaves the pay log unmarked.
            await _pumpLogRepository.UpdateLoyaltyStatusForPayLog(britetor.BritetorId, pumpLog.TxnId, britetor.TaxNumber);
            pumpLog.BritetorId = britetor.BritetorId;
            pumpLog.TaxNumber = britetor.TaxNumber;
            return pumpLog;
        }
        catch (Exception ex)
        {
            // The status-check exception above is also caught here and wrapped again, keeping its
            // message.
            _logger.Error("[SendLoyaltyData]: Loyalty error: {0}", ex, ex.Message);
            throw new Exceptions.StationException(ex.Message);
        }
    }

    #region Preset

    /// <summary>
    /// Sets a preset (quota) order on a pump whose identity was stored earlier. It requires
    /// pump-side preset data, attaches the request, saves it back, validates against the shift and
    /// pump, and sends the settransaction command via HandlePresetPumpLog. On success it inserts a
    /// pay log and caches a PumpLog under the new transaction id for two hours. A missing store
    /// sends an error to the client and returns without throwing. A failed preset returns quietly,
    /// because HandlePresetPumpLog has already told the client.
    /// </summary>
    public async Task PresetPumpLog(Guid connectionId, Model.Requests.PresetRequest preset)
    {
        _logger.Info("[PresetPumpLog]: preset info: {0}", preset);
        var client = _connectionManager.GetConnection(connectionId);
        var quotaStore = await _webSocketManager.Execute<Model.Storage.PresetDataStore>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.AccessData);
        if (quotaStore == null)
        {
            _connectionManager.SendMessage(connectionId, new Model.Communicate.ResponseBase
            {
                Command = nameof(PresetPumpLog),
                Code = Utils.Response.SystemError.Code,
                Message = "Không thể tiến hành đặt lệnh ra vòi do chưa lựa chọn loại giao dịch"
            }, true);

            return;
        }

        // The request is saved onto the pump's store before validation, so it stays there even
        // when validation throws.
        quotaStore.PresetRequest = preset;
        quotaStore.IsExportInvoice = true;
        quotaStore.PumpId = preset.PumpId;
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.SaveQuotaTransaction, quotaStore);

        var workShift = await _workShiftRepository.GetCurrentWorkShiftInfo();
        var pumpConfig = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, preset.PumpId);
        // Throws on an existing preset, a missing identity, a credit or quota failure, or no open
        // shift. Some of these cases message the client first.
        await ValidatePreSetData(quotaStore, preset, client, workShift, pumpConfig);
        // The transaction id is the pump id followed by the SQL date number with no separator.
        // Later code parses TxnId as a decimal and a long, so it must stay all digits.
        var preTransaction = $"{preset.PumpId}{JALBEZA.localsetting.SQLgetDate()}";
        bool isPresetSuccess = await HandlePresetPumpLog(client, preTransaction, quotaStore, pumpConfig);
        if (!isPresetSuccess)
        {
            return;
        }
        
        // Shift fields use the "code-number" form, so WorkPeriodId and WorkShiftCode hold the same
        // string.
        Model.Transaction.PumpLog pumpLog = new Model.Transaction.PumpLog()
        {
            PumpId = preset.PumpId,
            TxnId = preTransaction,
            Amount = preset.Amount,
            Volume = preset.Quantity,
            SalePrice = preset.Price,
            TransactionType = Enums.TransactionType.QuotaTransaction,
            WorkPeriodId = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
            WorkShiftCode = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
            WorkShiftId = workShift.WorkShiftId,
            ConnectionFocus = client.ConnectionId
        };
        
        // Ecommerce customers get the app pay log with payment type 3; every other type gets the
        // quota pay log with payment type 5. CreateEInvoice reads this cached PaymentType to find
        // the pump log.
        if (quotaStore.BritetorInfo.CustomerType == Enums.CustomerType.Ecommerce)
        {
            await _pumpLogRepository.InsertPayLogWithAppBritetor(client.DeviceId, quotaStore, preTransaction, workShift, pumpConfig);
            pumpLog.PaymentType = 3;
        }
        else
        {
            await _pumpLogRepository.InsertPayLogWithQuotaTransaction(client.DeviceId, quotaStore, preTransaction, workShift, pumpConfig);
            pumpLog.PaymentType = 5;
        }

        // The cache entry expires after two hours. After that, CreateEInvoice finds no cached log
        // and looks up the pump log with payment type 0.
        await _webSocketManager.Execute<Model.Transaction.PumpLog>(Enums.ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog, new System.Runtime.Caching.CacheItemPolicy { AbsoluteExpiration = DateTimeOffset.Now.AddHours(2) });
    }
    
    /// <summary>
    /// Variant of PresetPumpLog where the identity arrives with the request instead of from pump
    /// storage. The store is built here from the request and client, then saved three times: before
    /// validation, after the preset attempt, and once the transaction id is known. Validation
    /// failures and failed presets send StopQuota to the pump before leaving. Unlike PresetPumpLog,
    /// the cached PumpLog also carries the licence plate and is stored without an expiry policy.
    /// </summary>
    public async Task PresetPumpLogWithoutSession(Guid connectionId, Model.Requests.PresetRequest preset)
    {
        _logger.Info("[PresetPumpLog]: preset info: {0}", preset);
        var client = _connectionManager.GetConnection(connectionId);
        // Without an identity there is nothing to check limits against, so the client gets an
        // error and the method returns without throwing.
        if (preset.BritetorInfo == null)
        {
            _connectionManager.SendMessage(connectionId, new Model.Communicate.ResponseBase
            {
                Command = nameof(PresetPumpLog),
                Code = Utils.Response.SystemError.Code,
                Message = "Thiếu thông tin định danh"
            }, true);

            return;
        }

        var quotaStore = new Model.Storage.PresetDataStore
        {
            PresetRequest = preset,
            IsExportInvoice = true,
            BritetorInfo = preset.BritetorInfo,
            License = preset.License,
            DeviceId = client.DeviceId,
            ConnectionId = client.ConnectionId,
            PumpId = preset.PumpId
        };
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.SaveQuotaTransaction, quotaStore);
        
        var workShift = await _workShiftRepository.GetCurrentWorkShiftInfo();
        var pumpConfig = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, preset.PumpId);
        try
        {
            await ValidatePreSetData(quotaStore, preset, client, workShift, pumpConfig);
        }
        catch (Exception)
        {
            // StopQuota is sent before the exception is rethrown, so the pump gets the stop
            // command on every validation failure.
            await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.StopQuota, client.DeviceId, false);
            throw;
        }

        string preTransaction = $"{preset.PumpId}{JALBEZA.localsetting.SQLgetDate()}";
        var isPresetSuccess = await HandlePresetPumpLog(client, preTransaction, quotaStore, pumpConfig);
        // Saved again whether or not the preset succeeded, because validation may have added
        // QuotaData or TaxInfo to the store.
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.SaveQuotaTransaction, quotaStore);
        if (!isPresetSuccess)
        {
            // A failed preset also sends StopQuota; the client was already told by
            // HandlePresetPumpLog.
            await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.StopQuota, client.DeviceId, false);
            return;
        }
        
        Model.Transaction.PumpLog pumpLog = new Model.Transaction.PumpLog()
        {
            PumpId = preset.PumpId,
            TxnId = preTransaction,
            Amount = preset.Amount,
            Volume = preset.Quantity,
            SalePrice = preset.Price,
            TransactionType = Enums.TransactionType.QuotaTransaction,
            WorkPeriodId = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
            WorkShiftCode = $"{workShift.WorkShiftCode}-{workShift.WorkShiftNo}",
            WorkShiftId = workShift.WorkShiftId,
            ConnectionFocus = client.ConnectionId,
            LicensePlate = preset.License
        };
        
        // The customer type picks the pay-log table and payment type: 3 for Ecommerce, 5
        // otherwise.
        if (quotaStore.BritetorInfo.CustomerType == Enums.CustomerType.Ecommerce)
        {
            await _pumpLogRepository.InsertPayLogWithAppBritetor(client.DeviceId, quotaStore, preTransaction, workShift, pumpConfig);
            pumpLog.PaymentType = 3;
        }
        else
        {
            await _pumpLogRepository.InsertPayLogWithQuotaTransaction(client.DeviceId, quotaStore, preTransaction, workShift, pumpConfig);
            pumpLog.PaymentType = 5;
        }
        
        // The store gets its TxnId only after the pay log is inserted. It is saved once more so
        // the pump's stored data points to the new transaction.
        quotaStore.TxnId = preTransaction;
        await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, preset.PumpId, Enums.PumpAction.SaveQuotaTransaction, quotaStore);
        await _webSocketManager.Execute<Model.Transaction.PumpLog>(Enums.ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog);
    }

    #endregion

    #region Invoice

    /// <summary>
    /// Generate einvoice data before create invoice
    /// </summary>
    /// <param name="connectionId"></param>
    /// <param name="createInvoiceRequest"></param>
    /// <param name="quotaStore"></param>
    /// <returns></returns>
    public async Task<string> CreateEInvoice(Guid connectionId, Model.Requests.CreateInvoiceRequest createInvoiceRequest,
        Model.Storage.PresetDataStore quotaStore = null)
    {
        // Checks invoice permission, finds the pump log for the TxnId, and routes the work. Goods
        // orders go to CreateEInvoiceWithOrder and everything else to the private CreateEInvoice
        // overload. Returns the TxnId on success; a TxnId with no pump log throws a SystemError.
        // The trace below dereferences clients directly, so the connection must be registered.
        var clients = _connectionManager.GetConnection(connectionId);
        _logger.Info("[CreateEInvoice]: Config: {0}", Config.Container.Configuration);
        _logger.Trace("[CreateEInvoice]: txnId: {0}, pumpId: {1}\n taxInfo: {2}", createInvoiceRequest.TxnId, clients.PumpFocus, createInvoiceRequest.TaxInfo);
        
        string posId = Config.Container.GetConfiguration<string>("POS_ID");
        int ktmSystem = Config.Container.GetConfiguration<int>("KTM_SYSTEM");
        _logger.Trace("[CreateEInvoice]: STEP1 - ktmSystem={0}, posId={1}, connectionId={2}, clientPumpFocus={3}, quotaStore={4}",
            ktmSystem, posId, connectionId, clients?.PumpFocus, quotaStore != null ? "provided" : "null");
        // The per-POS permission is checked only when KTM_SYSTEM is 3, and POS_ID must then parse
        // as a long. Other systems skip the check because of the short-circuit.
        bool isValidKtmSysWithPos = ktmSystem == 3 && !await _invoiceRepository.IsPermissionExportInvoice(long.Parse(posId));
        if (isValidKtmSysWithPos)
        {
            _logger.Error("[CreateEInvoice]: Error: Cửa hàng không có quyền phát hành hóa đơn điện tử!");
            throw new Exceptions.StationException(Utils.Response.InvoiceFailed,
                "Cửa hàng không có quyền phát hành hóa đơn điện tử!");
        }
        _logger.Trace("[CreateEInvoice]: STEP2 - permission check passed");

        // The cached PumpLog written by the preset methods supplies the payment type (3 or 5).
        // With no cache entry or a non-positive type, 0 is passed to GetPumpLog.
        var cachedLog = await _webSocketManager.Execute<Model.Transaction.PumpLog>(Enums.ServerAction.AccessData, createInvoiceRequest.TxnId);
        _logger.Trace("[CreateEInvoice]: STEP3 - cachedLog={0}, cachedPaymentType={1}, txnId={2}",
            cachedLog != null ? "found" : "null", cachedLog?.PaymentType, createInvoiceRequest.TxnId);
        int paymentTypeTranType = cachedLog?.PaymentType > 0 ? cachedLog.PaymentType : 0;

        // Get data with txnId
        var pumpLog =
            await Utils.CommonService.GetPumpLog(createInvoiceRequest.TxnId, clients.ConnectionId, paymentTypeTranType);
        _logger.Trace("[CreateEInvoice]: STEP4 - pumpLog={0}, txnId={1}", pumpLog != null ? "found" : "null", createInvoiceRequest.TxnId);
        // Goods transactions take the order path and return early, so the FuelOrderTransaction
        // message below is never sent for them.
        if (pumpLog != null && pumpLog.TransactionType == Enums.TransactionType.GoodsTransaction)
        {
            _logger.Info("[CreateEInvoice]: STEP7 - TransactionType=GoodsTransaction, calling CreateEInvoiceWithOrder");
            return await CreateEInvoiceWithOrder(pumpLog, createInvoiceRequest, ktmSystem, clients.DeviceId);
        }

        if (pumpLog != null)
        {
            _logger.Info("[CreateEInvoice]: STEP8 - pumpLog found, transactionType={0}, custId={1}, calling inner CreateEInvoice",
                pumpLog.TransactionType, createInvoiceRequest.TaxInfo?.CustomerId);
            // Collects invoice numbers from the goods and point invoices made by the recursive
            // overload. The list ends up, joined, in the app order notification.
            var allRefCode = new List<string>();
            // TaxInfo must be present here, because its CustomerId is passed on as custId.
            string result = await CreateEInvoice(pumpLog, createInvoiceRequest, ktmSystem, allRefCode, quotaStore,
                createInvoiceRequest.TaxInfo.CustomerId);
            _logger.Info("[CreateEInvoice]: STEP9 - inner CreateEInvoice completed, result={0}", result);
            // Fuel-order transactions also push a CreateInvoiceResult message with the updated
            // pump log to the client. Other types get only the returned id.
            if (pumpLog.TransactionType == Enums.TransactionType.FuelOrderTransaction)
            {
                _connectionManager.SendMessage(connectionId, new Model.Communicate.ResponseBase
                {
                    Command = "CreateInvoiceResult",
                    Data = pumpLog,
                    Message = Utils.Response.Success.Message,
                    Code = Utils.Response.Success.Code
                }, true);
            }

            return result;
        }

        _logger.Error("[CreateEInvoice]: STEP-FAIL - pumpLog is null, txnId={0}, clientConnectionId={1}, paymentTypeTranType={2}, cachedLog={3}",
            createInvoiceRequest.TxnId, clients?.ConnectionId, paymentTypeTranType,
            cachedLog != null ? $"paymentType={cachedLog.PaymentType},connectionFocus={cachedLog.ConnectionFocus}" : "null");
        throw new Exceptions.StationException(Utils.Response.SystemError, "Mã log không hợp lệ");
    }
    
    #endregion
    
    #region Private Function Zone
    
    /// <summary>
    /// Checks a preset against pump state and the customer's limits, in this order: no existing
    /// preset on the pump, an identity on the store, a limit check for the customer type, then an
    /// open shift. The shift check runs last, so with no open shift the earlier checks, including
    /// remote calls for NationDebt, still run first. Customer types not listed in the switch skip
    /// the limit check.
    /// </summary>
    private async Task ValidatePreSetData(Model.Storage.PresetDataStore quotaStore, Model.Requests.PresetRequest preset, Model.Communicate.ClientManager<WebSocket> client, Model.MasterData.WorkShiftInfo workShift, Model.Configuration.PumpConfig pumpConfig)
    {
        // An existing preset is reported to the client with the success code and the existing
        // transaction id as data, while the caller still gets a PresetFailed exception.
        if (!string.IsNullOrEmpty(pumpConfig.TxnIdPreset))
        {
            _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
            {
                Command = "PresetPumpLogResult",
                Data = pumpConfig.TxnIdPreset,
                Message = "Đã có lệnh tại cột bơm",
                Code = Utils.Response.Success.Code
            }, true);
            
            throw new Exceptions.StationException(Utils.Response.PresetFailed, "Đã có lệnh tại cột bơm");
        }
        if (quotaStore.BritetorInfo == null)
        {
            _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
            {
                Command = "PresetPumpLogResult",
                Data = null,
                Message = "Không thể thực hiện trả hàng khi chưa định danh",
                Code = Utils.Response.SystemError.Code
            }, true);
            
            throw new Exceptions.StationException(Utils.Response.PresetFailed, "Không thể thực hiện trả hàng khi chưa định danh");
        }
        switch (quotaStore.BritetorInfo.CustomerType)
        {
            // NationDebt is checked against the portal quota and ESC credit in CheckNationDebt,
            // which sends its own result messages to the client.
            case Enums.CustomerType.NationDebt:
                await CheckNationDebt(preset, client, pumpConfig, quotaStore);
                Console.WriteLine("Save QuotaTransaction: {0}", JsonConvert.SerializeObject(quotaStore));
                break;
            // StationDebt and ArchivedProduct are checked against the POS contract's money or
            // litres. Any failure is sent to the client and rethrown as a StationException
            // carrying only the message.
            case Enums.CustomerType.StationDebt:
            case Enums.CustomerType.ArchivedProduct:
                try
                {
                    // Passing the store makes the customer-type branch run and set TaxInfo on the
                    // store. The return value is null and is not used.
                    await CheckCustomerIsCustomerOfPos(quotaStore.BritetorInfo.BritetorId, pumpConfig.ProductId, preset, true, quotaStore);
                }
                catch (Exception ex)
                {
                    _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
                    {
                        Command = "PresetPumpLogResult",
                        Data = null,
                        Message = ex.Message,
                        Code = Utils.Response.SystemError.Code
                    }, true);
            
                    throw new Exceptions.StationException(ex.Message);
                }
                break;
            case Enums.CustomerType.Ecommerce:
                // An amount of 0 means the preset was given in litres, so the amount is price
                // times quantity. Example: 20 L at 23,000 is 460,000, which must not exceed
                // totalAmountOrder; an equal amount passes.
                var presetAmounts = preset.Amount.Equals(0) ? preset.Price * preset.Quantity : preset.Amount;
                if (presetAmounts > quotaStore.BritetorInfo.OrderFuel.totalAmountOrder)
                {
                    throw new Exceptions.StationWarningException(Utils.Response.QuotaInvalid.Code, "Vượt quá hạn mức của đơn hàng");
                }
                break;
        }

        // PresetPumpLog reads the shift's code, number and id right after validation, so this
        // check guards those reads.
        if (workShift == null)
        {
            throw new Exceptions.StationWarningException(Utils.Response.QuotaInvalid.Code, "Không có ca nào đang mở");
        }
    }
    


    /// <summary>
    /// Remote tax lookup. KTM_SYSTEM 1 goes to the Britetor identity service through
    /// GetTaxInfoWithBritetor. Any other value calls STATION_GET_TAX_URL with the tax code and
    /// company code as query parameters and requires code "00-001-00". The Data payload becomes a
    /// TaxInfo list through a JSON round trip.
    /// </summary>
    private async Task<List<Model.Transaction.TaxInfo>> GetTaxInfosFromCenter(Model.Requests.SearchTaxRequest taxCode, CancellationToken cancellationToken)
    {
        if (Config.Container.GetConfiguration<int>("KTM_SYSTEM") == 1)
        {
            return await GetTaxInfoWithBritetor(taxCode, cancellationToken);
        }

        string companyCode = Config.Container.GetConfiguration<string>(CompanyCode);
        string url = await _commonRepository.GetSysParamConfig("STATION_GET_TAX_URL");
        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(url + "?taxCode=" + taxCode.Value + "&companyCode=" + companyCode)
            .CallAsync(HttpMethod.Get, cancellationToken: cancellationToken);
        _logger.Info("[GetTaxInfosFromCenter] Response from center: {0}", responseData);
        Model.Responses.AlsavoResponse responseContent = responseData.GetContent<Model.Responses.AlsavoResponse>();
        if (responseContent.Code != "00-001-00")
        {
            _logger.Error("[GetTaxInfosFromCenter]: Error: " + responseContent.Message);
            throw new Exceptions.HttpCallException(responseContent.Message);
        }
        
        _logger.Info("[GetTaxInfosFromCenter] content: {0}", responseContent);
        return JsonConvert.DeserializeObject<List<Model.Transaction.TaxInfo>>(JsonConvert.SerializeObject(responseContent.Data));
    }

    /// <summary>
    /// Posts a URL-encoded form with the company, the POS, a search name and the JSON request
    /// string. QHNS searches use "getqhns" and all others "gettax", while idType is always "1".
    /// StatusCode "01" yields an empty list, which GetBritetorTaxInfo treats as not found. Every
    /// other status produces a one-element list built by ToTaxInfo.
    /// </summary>
    private async Task<List<Model.Transaction.TaxInfo>> GetTaxInfoWithBritetor(Model.Requests.SearchTaxRequest taxCode, CancellationToken cancellationToken)
    {
        var britetorGetTaxUrl = await _commonRepository.GetSysParamConfig("KTM_BRITETOR_URL_GET_PLXID_VIA_ZALTALIO");
        var content = new
        {
            requestId = DateTime.Now.ToString("ddMMyyyyHHmmss"),
            requestDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
            idType = "1",
            idNumber = taxCode.Value,
            pumpSerialNo = "",
            txnType = "",
            amountEmbedded = 0,
            embeddedRef = string.Empty,
        };
        
        var response = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(britetorGetTaxUrl)
            .AddContent(new Dictionary<string, string>
            {
                {"comcode", Config.Container.GetConfiguration<string>(CompanyCode)},
                {"posc", Config.Container.GetConfiguration<string>(PosCode)},
                {"searchname", taxCode.Type == Enums.SearchTaxType.QHNS ? "getqhns" : "gettax"},
                {"reqstr", JsonConvert.SerializeObject(content)},
            }, "application/x-www-form-urlencoded")
            .CallAsync(HttpMethod.Post, cancellationToken: cancellationToken);
        Console.WriteLine(JsonConvert.SerializeObject(response));
        var britetorInfo = response.GetContent<Model.MasterData.BritetorInfo>();
        if (britetorInfo.StatusCode == "01")
        {
            return new List<Model.Transaction.TaxInfo>();
        }

        return new List<Model.Transaction.TaxInfo> { britetorInfo.ToTaxInfo() };
    }
    
    #region Get Credit
    /// <summary>
    /// Looks up the POS customer for a Britetor id on the current SQL date. A missing customer or
    /// Id 0 throws InvalidCustomerToPosException, which the identification methods read as "not a
    /// POS customer". With a preset store of type StationDebt or ArchivedProduct, it only checks
    /// the contract limit, sets TaxInfo on the store and returns null. Otherwise it returns pricing
    /// plus credit or quantity info.
    /// </summary>
    private async Task<Model.MasterData.BritetorInfo> CheckCustomerIsCustomerOfPos(string britetorId, long productId, Model.Requests.PresetRequest preset, bool isRequireDebt = true, Model.Storage.PresetDataStore presetData = null)
    {
        long currentDate = JALBEZA.localsetting.SQLgetDate();
        // The task is awaited on the next line, so the lookup runs sequentially.
        var customerTask = _customerRepository.FindCustomerByBritetorId(britetorId, currentDate);
        var customer = await customerTask;
        if (customer == null || customer.Id == 0)
        {
            throw new Exceptions.InvalidCustomerToPosException();
        }

        // Matches only when presetData is given and its identity has a customer type.
        // ValidatePreSetData has already rejected a null BritetorInfo before calling with a store.
        if (presetData?.BritetorInfo.CustomerType is Enums.CustomerType customerType)
        {
            switch (customerType)
            {
                case Enums.CustomerType.StationDebt:
                    // An amount of 0 means a litre preset, so the amount is quantity times price.
                    // A remaining credit of 0 or null (date-only stopper) is not compared and
                    // passes. Example: a remaining 1,000,000 against a preset of 1,200,000 throws.
                    double presetAmount = preset.Amount.Equals(0) ? (preset.Quantity * preset.Price) : preset.Amount;
                    var stationDebt = await GetRemainingCredit(customer, currentDate, isRequireDebt);
                    if (stationDebt.Item1 != 0 && stationDebt.Item1 < (decimal)presetAmount) // check for with remain of company contract
                        throw new Exceptions.StationException($"Vượt hạn mức Hợp đồng: số tiền {stationDebt.Item1}");
                    presetData.TaxInfo = customer.ToTaxInfo();
                    return null;
                case Enums.CustomerType.ArchivedProduct:
                    // Amount presets are converted to litres rounded to 3 places away from zero:
                    // 500,000 / 23,450 = 21.322. Fewer remaining litres than that throws
                    // QuotaInvalid.
                    double presetQty = preset.Quantity.Equals(0) ? Math.Round(preset.Amount / preset.Price, 3, MidpointRounding.AwayFromZero) : preset.Quantity;
                    var quantityCredit = await _transaction.GetRemainingQuantity(customer.Id, currentDate, productId);
                    if (quantityCredit < presetQty)
                        throw new Exceptions.StationException(Utils.Response.QuotaInvalid, "Vượt hạn mức Hợp đồng: số lít");
                    presetData.TaxInfo = customer.ToTaxInfo();
                    return null;
            }
        }

        // Reached only without a typed preset store, as in identification, where price and debt
        // info are returned to the caller.
        return await GetCustomerDebtWithoutCustomerType(customer, productId, currentDate, isRequireDebt);
    }

    /// <summary>
    /// Looks up the customer's price for the product, then chooses credit info. Customers with Role
    /// above 2 get only price, contract and address. Otherwise remaining credit and remaining
    /// litres are queried in parallel. A successful credit check wins; if it failed, positive
    /// remaining litres are used instead, and if neither applies the credit error and a no-order
    /// text are combined into one StationException.
    /// </summary>
    private async Task<Model.MasterData.BritetorInfo> GetCustomerDebtWithoutCustomerType(Model.MasterData.Customer customer, long productId, long currentDate, bool isRequireDebt)
    {
        var priceCustomer = await _priceRepository.GetPriceByProductAndCustomer(productId, customer);
        var britetor = new Model.MasterData.BritetorInfo { PriceId = priceCustomer.PriceId, Price = priceCustomer.Price, ContractNo = customer.ContractNo, Address = customer.Address};
        if (customer.Role > 2)
            return britetor;
        
        StringBuilder detailError = new();
        var getRemainingCreditTask = GetRemainingCredit(customer, currentDate, isRequireDebt);
        var remainingQuantityTask = _transaction.GetRemainingQuantity(customer.Id, currentDate, productId);
        try
        {
            // Both tasks are awaited together and the combined exception is discarded, because
            // each task's own state is inspected below.
            await Task.WhenAll(getRemainingCreditTask, remainingQuantityTask);
        }
        catch (Exception)
        {
        }

        // The credit task faults on an exceeded money limit or an overdue date (see
        // CheckCreditByType). Its message is kept for the final error.
        if (getRemainingCreditTask.IsFaulted)
        {
            detailError.AppendLine(getRemainingCreditTask.Exception?.InnerException?.Message);
        }
        else
        {
            var customerDebt = getRemainingCreditTask.Result;

            // Only Price and ContractNo are copied onto the credit result; PriceId and Address
            // from the price lookup are not.
            var currentCustomer = customer.ToBritetorInfoWithCredit(customerDebt.Item1, customerDebt.Item2);
            currentCustomer.Price = britetor.Price;
            currentCustomer.ContractNo = britetor.ContractNo;
            return currentCustomer;
        }

        // If the quantity task faulted, reading Result throws an AggregateException here.
        var remainingQuantity = remainingQuantityTask.Result;
        if (remainingQuantity > 0)
        {
            var currentCustomer = customer.ToBritetorInfoWithQuantity(remainingQuantity);
            currentCustomer.Price = britetor.Price;
            currentCustomer.ContractNo = britetor.ContractNo;
            return currentCustomer;
        }

        detailError.Append("Không tìm thấy lệnh xuất hàng.");
        throw new Exceptions.StationException(detailError.ToString());
    }

    /// <summary>
    /// Validates a NationDebt preset in two stages, each reporting to the client. First comes the
    /// portal quota, which is fetched and stored on the preset store unless QuotaData is already
    /// there. Second is the ESC credit limit for the preset amount. When the portal returns no
    /// quota holder, one is built with every id set to the POS customer id. Each stage sends a
    /// success or error message, and errors are rethrown.
    /// </summary>
    private async Task CheckNationDebt(Model.Requests.PresetRequest preset, Model.Communicate.ClientManager<WebSocket> client, Model.Configuration.PumpConfig pumpConfig, Model.Storage.PresetDataStore presetStore)
    {
        Model.Responses.AlsavoResponse result;
        if (presetStore.QuotaData == null)
        {
            try
            {
                // GetQuota stores the result on presetStore and saves it to the pump, so a later
                // call with the same store takes the cached branch.
                result = await GetQuota(client, pumpConfig, presetStore.BritetorInfo.BritetorId, presetStore.License, preset, presetStore);
                if (result.Qhm == null)
                {
                    // The fallback holder is set on the same object held in presetStore.QuotaData,
                    // so later uses of the store see the filled-in ids.
                    string customerId = await _customerRepository.GetCustomerId(presetStore.BritetorInfo.BritetorId);
                    result.Qhm = new Model.Responses.CustQuota
                    {
                        creditCustId = customerId, ivCustId = customerId, pointCustId = customerId, britetorIdOfPointCust = customerId, toCustId = customerId,
                    };
                }
                
                _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
                {
                    Command = "PresetPumpLogResult",
                    Data = new { result.Data, result.Qhm },
                    Message = Utils.Response.QuotaSuccess.Message,
                    Code = Utils.Response.QuotaSuccess.Code
                }, true);
                
            }
            catch (Exception ex)
            {
                _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
                {
                    Command = "PresetPumpLogResult",
                    Data = null,
                    Message = ex.Message,
                    Code = Utils.Response.SystemError.Code
                }, true);

                throw;
            }
        }
        else
        {
            result = presetStore.QuotaData;
        }
        
        try
        {
            
            // With a preset, ESC throws when used credit plus the preset amount reaches the limit.
            // The return value, 0 when a preset is given, is not needed here.
            await GetAvailableCreditLimitFromEsc(result.Qhm, presetStore.BritetorInfo.BritetorId, preset, pumpConfig.ProductCode);
            var responseData = new Model.Communicate.ResponseBase
            {
                Command = "PresetPumpLogResult",
                Data = null,
                Message = Utils.Response.QuotaSuccess.Message,
                Code = Utils.Response.QuotaSuccess.Code
            };
            
            _connectionManager.SendMessage(client.ConnectionId, responseData, true);
        }
        catch (Exception ex)
        {
            _connectionManager.SendMessage(client.ConnectionId, new Model.Communicate.ResponseBase
            {
                Command = "PresetPumpLogResult",
                Data = null,
                Message = ex.Message,
                Code = Utils.Response.SystemError.Code
            }, true);

            throw;
        }
    }
    
    /// <summary>
    /// Reads the source class from the "411" tran-type config and delegates to CheckCreditByType
    /// with the customer's Stopper. Item1 is the remaining money (null or 0 when not limited by
    /// money); Item2 is the due time when limited by date.
    /// </summary>
    private async Task<Tuple<decimal?, DateTime?>> GetRemainingCredit(Model.MasterData.Customer customer, long currentDate, bool isRequireDebt)
    {
        var config = await _commonRepository.GetTranTypeConfig("411");
        return await CheckCreditByType(customer.Stopper, customer, config.SrcClass, currentDate, isRequireDebt);
    }
    
    /// <summary>
    /// Stopper "1" checks a money limit, "2" a due date, "3" both (only when debt is required), and
    /// any other value means no limit. Violations throw StationException instead of returning a
    /// flag.
    /// </summary>
    private async Task<Tuple<decimal?, DateTime?>> CheckCreditByType(string stopper, Model.MasterData.Customer customer, string srcClass, long currentDate, bool isRequireDebt)
    {
        Tuple<decimal?, DateTime?> cusDebt;
        switch (stopper)
        {
            case "1":
                var moneyCredit = await _transaction.GetUsedCredit(currentDate, srcClass, customer.Id);
                // Remaining credit is the contract limit minus credit already used in this source
                // class. Example: CLimit 10,000,000 with 10,000,000 used gives 0, which throws; a
                // negative remainder also throws.
                var remainingCredit = customer.CLimit - moneyCredit;
                if (remainingCredit <= 0)
                {
                    throw new Exceptions.StationException(Utils.Response.QuotaInvalid, $"Vượt hạn mức Hợp đồng: số tiền còn có thể trả 0.");
                }
                return new Tuple<decimal?, DateTime?>(remainingCredit, null);
            case "2":
                // A due date of 0 means there is no dated debt, and the result is (null, null).
                var dueDate = await _transaction.GetDueDate(customer.Id, currentDate, srcClass, customer.CPeriodGrace);
                if (dueDate == 0)
                {
                    return new Tuple<decimal?, DateTime?>(null, null);
                }
                // The text from DateTimeStr is parsed with the fixed pattern M/d/yyyy H:m:s and
                // the invariant culture. A string in any other shape throws FormatException.
                var dueTime = DateTime.ParseExact(JALBEZA.localsetting.DateTimeStr(dueDate), "M/d/yyyy H:m:s", System.Globalization.CultureInfo.InvariantCulture);
                // A due time already in the past throws; otherwise it is returned as Item2 with no
                // money value.
                if (dueTime < DateTime.Now)
                {
                    throw new Exceptions.StationException($"Vượt hạn mức Hợp đồng: ngày nợ < {dueTime:dd-MM-yyyy HH:mm:ss}");
                }
                return new Tuple<decimal?, DateTime?>(null, dueTime);
            case "3":
                // When debt is not required, stopper "3" returns (0, null), which the StationDebt
                // check reads as no money limit.
                if (!isRequireDebt)
                    return new Tuple<decimal?, DateTime?>(0, null);
                
                // Runs the money and date checks in parallel and combines them as (remaining
                // money, due time). If either throws, awaiting WhenAll rethrows the first failure.
                var taskDebtMoney = CheckCreditByType("1", customer, srcClass, currentDate, true);
                var taskDebtDate = CheckCreditByType("2", customer, srcClass, currentDate, true);
                try
                {
                    var customerDebt = await Task.WhenAll(taskDebtMoney, taskDebtDate);
                    cusDebt = new Tuple<decimal?, DateTime?>(customerDebt[0].Item1, customerDebt[1].Item2);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex);
                    throw;
                }
                break;
            default:
                // Unknown stopper values impose no limit and return (0, null).
                cusDebt = new Tuple<decimal?, DateTime?>(0, null);
                break;
        }

        return cusDebt;
    }

    /// <summary>
    /// Gets a portal token, then posts a one-product quota check for the pump's product to
    /// PORTAL_URL_CHECKQUOTA. Without a preset, quantity, price and amount are all 0. The portal
    /// code's last '-' segment must be "00". When a preset store is given, the result is stored on
    /// it and saved to the pump before being returned.
    /// </summary>
    private async Task<Model.Responses.AlsavoResponse> GetQuota(Model.Communicate.ClientManager<WebSocket> client, Model.Configuration.PumpConfig pumpConfig, string britetorId, string license, Model.Requests.PresetRequest preset = null, Model.Storage.PresetDataStore presetDataStore = null)
    {
        string token = await GetPortalToken();
        string url = await _commonRepository.GetSysParamConfig("PORTAL_URL_CHECKQUOTA");
        var quota = 0d;
        var amount = 0d;
        var price = 0d;
        if (preset != null)
        {
            // Litre presets send their quantity as is. Amount presets send amount over price
            // rounded to 3 places with the default to-even midpoint rule: 460,000 / 23,000 =
            // 20.000. For litre presets the amount is derived as quantity times price.
            quota = preset.Quantity.Equals(0) ? Math.Round(preset.Amount/preset.Price, 3) : preset.Quantity;
            amount = preset.Amount.Equals(0) ? (preset.Quantity * preset.Price) : preset.Amount;
            price = preset.Price;
        }
        List<object> prdList = new List<object>
        {
            new
            {
                stt = 0,
                productId = pumpConfig.ProductCode,
                productName = pumpConfig.ProductName,
                quantity = quota,
                price = price,
                amount = amount,
                isQuotaCheck = false
            },
        }; 
        
        
        var content = new
        {
            dt = JALBEZA.localsetting.SQLgetDate(),
            comC = Config.Container.GetConfiguration<string>(CompanyCode),
            pos = Config.Container.GetConfiguration<string>(PosCode),
            britetorId = britetorId,
            license = license,
            ldpId = string.Empty,
            idNumber = string.Empty,
            prdList = prdList
        };
        _logger.Info("[GetQuota] Request: {0}", content);
        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(url)
            .AddToken(token)
            .AddContent(content)
            .CallAsync(HttpMethod.Post);
        _logger.Info("[GetQuota] Response from portal: {0}", responseData);
        var result = responseData.GetSuccessContent<Model.Responses.AlsavoResponse>();
        // Splitting on '-' keeps the last segment, so "00-001-00" passes. A code with no '-' is
        // compared whole.
        if (result.Code.Split('-').LastOrDefault() != "00")
        {
            throw new Exceptions.HttpCallException(result.Message);
        }
        if (presetDataStore != null)
        {
            presetDataStore.QuotaData = result;
            Console.WriteLine("Save QuotaTransaction: {0}", JsonConvert.SerializeObject(presetDataStore));
            await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump, pumpConfig.PumpId, Enums.PumpAction.SaveQuotaTransaction, presetDataStore);
        }
        return result;
    }

    /// <summary>
    /// Posts to ESC_URL_CUSTARCHECK with type=1, as a form whose one field has an empty name and
    /// holds the JSON. The JSON carries the customer, company, POS, date and one product line. A
    /// missing response, a ResponseStatus other than "0", or used credit plus the preset amount
    /// reaching the limit throws. Without a preset it returns CLimit minus CUsed; with one it
    /// returns 0 once the check passes.
    /// </summary>
    private async Task<long> GetAvailableCreditLimitFromEsc(Model.Responses.CustQuota quota, string britetorId, Model.Requests.PresetRequest presetRequest, string productCode)
    {
        string escUsr = await _commonRepository.GetSysParamConfig("ESC_AUTH_USR");
        string escPwd = await _commonRepository.GetSysParamConfig("ESC_AUTH_PWD");

        var quantity = 0d;
        var amount = 0d;
        var price = 0d;
        if (presetRequest != null)
        {
            // Same derivation as in GetQuota: litres from amount over price to 3 places when
            // quantity is 0, and amount from quantity times price when amount is 0.
            quantity = presetRequest.Quantity.Equals(0) ? Math.Round(presetRequest.Amount/presetRequest.Price, 3) : presetRequest.Quantity;
            amount = presetRequest.Amount.Equals(0) ? (presetRequest.Quantity * presetRequest.Price) : presetRequest.Amount;
            price = presetRequest.Price;
        }
        
        var listProductHaveQuantity = new List<object>
        {
            new
            {
                // The invariant culture keeps '.' as the decimal separator, so 20.5 is sent as
                // "20.5" whatever the machine's locale.
                PrdId = productCode,
                Quantity = quantity.ToString(System.Globalization.CultureInfo.InvariantCulture),
                Price = price.ToString(System.Globalization.CultureInfo.InvariantCulture),
                Amount = amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            },
        };
        string dataContent = JsonConvert.SerializeObject(new
        {
            escUsr = escUsr,
            escPwd = escPwd,
            britetorId = britetorId,
            companyId = Config.Container.GetConfiguration<string>(CompanyCode),
            posId = Config.Container.GetConfiguration<string>(PosCode),
            txDate = JALBEZA.localsetting.SQLgetDate().ToString(),
            paymentMethod = "-1",
            listProduct = listProductHaveQuantity
        });

        _logger.Info("[GetAvailableCreditLimitFromEsc] Request: britetorId={0}, listProduct={1}", britetorId, JsonConvert.SerializeObject(listProductHaveQuantity));
        string url = await _commonRepository.GetSysParamConfig("ESC_URL_CUSTARCHECK");
        //lay thong tin hạn mức
        Utils.HttpCall httpCall = Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(url + "?type=1")
            .AddContent(new Dictionary<string, string>
            {
                {string.Empty, dataContent}
            }, "application/x-www-form-urlencoded");
        Model.Responses.HttpResponseData responseData = await httpCall.CallAsync(HttpMethod.Post);
        _logger.Info("[GetAvailableCreditLimitFromEsc] response from esc: {0}", responseData);
        var response = responseData.GetContent<Model.Responses.EscResponse>();
        if (response == null)
        {
            throw new Exceptions.StationException(Utils.Response.QuotaInvalid, "Truy cập đến ESC thất bại");
        }

        if (response.ResponseStatus != "0")
        {
            throw new Exceptions.StationException(response.StatusDescription + " - " + response.ResponseStatus);
        }
        
        // When both CUsed and CLimit are 0 the limit check is skipped. Otherwise, CLimit 5,000,000
        // with CUsed 4,600,000 and amount 400,000 reaches the limit exactly and fails, since
        // equality also throws.
        if (response.CUsed != 0 || response.CLimit != 0)
        {
            if (response.CUsed + amount >= response.CLimit)
            {
                throw new Exceptions.StationException(Utils.Response.QuotaInvalid, "Vượt quá hạn mức trả hàng");
            }
        }

        if (presetRequest == null)
        {
            // Only identification calls (no preset) use the remaining credit, which is returned
            // here as CLimit minus CUsed.
            return response.CLimit - response.CUsed;
        }

        return 0;
    }

    #endregion
    
    /// <summary>
    /// Authenticates to PORTAL_URL_AUTH with the configured portal user and password plus a
    /// checksum. The checksum covers requestId|requestDate|user|password and a fixed trailing
    /// segment, hashed and RSA-encoded with KTM_PORTAL_PUBLKEY. A code whose last segment is not
    /// "00" throws PortalRequestException. An HttpCallException while reading the response becomes
    /// a StationException prefixed "Portal call: ".
    /// </summary>
    private async Task<string> GetPortalToken()
    {
        var userName = await _commonRepository.GetSysParamConfig("PORTAL_USR");
        var password = await _commonRepository.GetSysParamConfig("PORTAL_PWD");
        var url = await _commonRepository.GetSysParamConfig("PORTAL_URL_AUTH");
        var publicKey = await _commonRepository.GetSysParamConfig("KTM_PORTAL_PUBLKEY");
        var requestId = Guid.NewGuid();
        // The signed text is built from the same strings sent in the payload, so both must keep
        // the same format.
        var requestDate = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss");
        var dataToSignature = new StringBuilder()
            .Append(requestId)
            .Append('|')
            .Append(requestDate)
            .Append('|')
            .Append(userName)
            .Append('|')
            .Append(password)
            .Append('|')
            .Append("PORTAL_CHECKSUM_SECRET");
        var content = new
        {
            requestId = requestId,
            requestDate = requestDate,
            username = userName,
            password = password,
            chksum = GetPortalChecksum(dataToSignature.ToString(), publicKey)
        };
        Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
            .AddUrl(url)
            .AddContent(content)
            .CallAsync(HttpMethod.Post);
        try
        {
            Model.Responses.AlsavoResponse response = responseData.GetSuccessContent<Model.Responses.AlsavoResponse>();
            if (response.Code.Split('-').LastOrDefault() != "00")
            {
                throw new Exceptions.PortalRequestException(response.Message, response.Code);
            }
            // Data is parsed again as a JObject to read "token"; a missing field yields null.
            return (string)Newtonsoft.Json.Linq.JObject.Parse(JsonConvert.SerializeObject(response.Data))["token"];
        }
        catch (Exceptions.HttpCallException ex)
        {
            throw new Exceptions.StationException("Portal call: " + ex.Message);
        }
    }

    /// <summary>
    /// Hashes the text with SHA-256 after encoding it with Encoding.Default, which is the system
    /// code page on .NET Framework and UTF-8 on .NET Core and later. The hash is turned into a
    /// string by ByteArrayToString and then encrypted by WebUtils.RSA with the given public key.
    /// </summary>
    private static string GetPortalChecksum(string plainText, string publicKey)
    {
        var data = System.Text.Encoding.Default.GetBytes(plainText);
        System.Security.Cryptography.SHA256Managed sha256Hash = new System.Security.Cryptography.SHA256Managed();
        var bodyHashStr = Utils.Extension.ByteArrayToString(sha256Hash.ComputeHash(data));
        Console.WriteLine(bodyHashStr);
        var rsa = new WebUtils.RSA(publicKey);
        return rsa.Encode(bodyHashStr);
    }

    /// <summary>
    /// Sends the settransaction command to the Agas controller and reports the outcome to the
    /// client as PresetPumpLogResult. Returns true only when statuscode is "00", after also telling
    /// the pump PresetPumpLog with the new transaction id. On a rejection it asks Agas for the pump
    /// status so the pump's own message can be appended to the failure text. Failures during the
    /// exchange are caught, so the caller learns of them only through false and the client message.
    /// </summary>
    internal async Task<bool> HandlePresetPumpLog(Model.Communicate.ClientManager<WebSocket> client, string preTransaction, Model.Storage.PresetDataStore presetStore, Model.Configuration.PumpConfig pumpConfig)
    {
        bool result = false;
        // An amount of 0 means a litre preset (mode 1); any non-zero amount is a money preset
        // (mode 2).
        var textProcessFuel = presetStore.PresetRequest.Amount.Equals(0) ? 1 : 2;
        // The price is rounded to whole units. The preset value is litres to 3 places in mode 1,
        // or the money amount from PreCalculatePreset in mode 2.
        var cmdPump = new
        {
            cmdname = "settransaction",
            pumpId = pumpConfig.PumpNo,
            txnId = preTransaction,
            textProcessFuel = textProcessFuel,
            priceSale = Math.Round(presetStore.PresetRequest.Price, 0, MidpointRounding.AwayFromZero),
            quantityPreset = textProcessFuel == 1 ? Math.Round(presetStore.PresetRequest.Quantity, 3, MidpointRounding.AwayFromZero) : PreCalculatePreset(presetStore),
            fuelSalePoint = 1,
            cashAutoPay = "N",
            pumpStatus = "4", // Quota
            timeLogRequest = JALBEZA.localsetting.SQLgetDate().ToString()
        };

        var taskInfo = new Model.Communicate.ResponseBase { Command = "PresetPumpLogResult", Data = null };
        try
        {
            var response = await _webSocketManager.Execute<string>(Enums.ServerAction.SendToAgas, JsonConvert.SerializeObject(cmdPump), $"{"PresetPumpLog"}-{pumpConfig.PumpId}");
            _logger.Info("[HandlePresetPumpLog]: response: {0}", response);

            // A missing statuscode or any value other than "00" counts as a rejection.
            if (Newtonsoft.Json.Linq.JObject.Parse(response).GetValue("statuscode")?.ToObject<string>() != "00")
            {
                var requestStatus = new
                {
                    cmdname = "requeststatus",
                    param = new List<object>
                    {
                        new
                        {
                            // Under the dbo schema Agas identifies pumps by PumpNo, otherwise by
                            // PumpId; ValidatePumpWithAgas applies the same rule.
                            pumpid = Config.Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo" 
                                ? pumpConfig.PumpNo 
                                : pumpConfig.PumpId
                        }
                    },
                    timeLogRequest = JALBEZA.localsetting.SQLgetDate()
                };
                
                var  responseCheckStatus = await _webSocketManager.Execute<string>(Enums.ServerAction.SendToAgas, requestStatus, $"GetPumpStatus-{pumpConfig.PumpId}");
                _logger.Info("[HandlePresetPumpLog]: responseCheckStatus: {0}", responseCheckStatus);
                try
                {
                    var resultData = Newtonsoft.Json.Linq.JObject.Parse(responseCheckStatus);

                    // A failed status query is rethrown to the outer catch, which replaces the
                    // message with the generic PresetFailed text.
                    if (resultData["statuscode"]?.ToObject<string>() != "00")
                    {
                        throw new Exceptions.StationException("Lấy cấu hình vòi từ Agas thất bại");
                    }

                    // Only the first pump in the status data supplies the extra message, which is
                    // appended in parentheses.
                    var agasPumpConfig = resultData["data"]?.ToObject<List<Model.Communicate.AgasPumpConfig>>()?.FirstOrDefault();
                    var message = string.IsNullOrEmpty(agasPumpConfig?.message) ? "" : $"({agasPumpConfig.message})";
                    taskInfo.Message = Utils.Response.PresetFailed.Message + message;
                    taskInfo.Code = Utils.Response.SystemError.Code;
                }
                catch (Exception ex)
                {
                    _logger.Error("[HandlePresetPumpLog]: get message preset fail: {0}", ex, ex.Message);
                    throw;
                }
            }
            else
            {
                taskInfo.Message = Utils.Response.PresetSuccess.Message;
                taskInfo.Code = Utils.Response.PresetSuccess.Code;
                taskInfo.Data = preTransaction;
                // The pump learns its preset transaction id only after Agas accepts the command.
                await _webSocketManager.Execute<object>(Enums.ServerAction.SendCommandToPump,
                    presetStore.PumpId, Enums.PumpAction.PresetPumpLog, preTransaction);
                result = true;
            }
        }
        catch (Exception ex)
        {
            _logger.Error("[HandlePresetPumpLog]: preset fail: {0}", ex, ex.Message);
            taskInfo.Message = Utils.Response.PresetFailed.Message;
            taskInfo.Code = Utils.Response.SystemError.Code;
        }

        // Exactly one result message is sent per call, whether the preset succeeded, was rejected
        // or failed.
        _connectionManager.SendMessage(client.ConnectionId, taskInfo, true);
        return result;
    }
    
    /// <summary>
    /// Computes the money amount for a money-mode preset. When the actual price differs from the
    /// requested one, litres at the requested price (3 places) are revalued at the actual price and
    /// rounded to whole units. Example: 460,000 at 23,000 gives 20.000 L, which at an actual 23,500
    /// becomes 470,000. With equal prices the amount is simply rounded.
    /// </summary>
    private static double PreCalculatePreset(Model.Storage.PresetDataStore presetDataStore)
    {
        if (!presetDataStore.PresetRequest.RealityPrice.Equals(presetDataStore.PresetRequest.Price))
            return Math.Round(presetDataStore.PresetRequest.RealityPrice * Math.Round(presetDataStore.PresetRequest.Amount / presetDataStore.PresetRequest.Price, 3), 0, MidpointRounding.AwayFromZero);
        return Math.Round(presetDataStore.PresetRequest.Amount, 0, MidpointRounding.AwayFromZero);
    }
    

    #region CreateInvoice

    /// <summary>
    /// Invoice path for goods orders. It loads the pay log and order lines for the TxnId, stamps
    /// each line with the device and the pay log's tran types, and calls AutoCreateInvoice with
    /// code "406" and isFuelOrder false. The order session is updated in finally, so it runs
    /// whether invoicing succeeds or throws.
    /// </summary>
    private async Task<string> CreateEInvoiceWithOrder(Model.Transaction.PumpLog pumpLog, Model.Requests.CreateInvoiceRequest createInvoiceRequest, int ktmSystem, string deviceId)
    {
        var paylogData = await _pumpLogRepository.GetDataPayLogWithTxnId(pumpLog.TxnId);
        try
        {
            var listPrZaltalio = await _transaction.GetOrderData(pumpLog.TxnId);
            listPrZaltalio.ForEach(zaltalio =>
            {
                zaltalio.TerminalID = deviceId;
                zaltalio.tranType = paylogData.TransType;
                zaltalio.PumpTranType = paylogData.PumpTranType;
            });
            // custId is 0 here and createTt3 keeps its default of false, so no TT3 follow-up
            // transaction is created.
            await AutoCreateInvoice(ktmSystem, "406", listPrZaltalio, createInvoiceRequest, paylogData.BritetorId,
                paylogData.WorkShiftCode, paylogData.PayReqDate, paylogData.TransType, pumpLog, 0, false);
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex);
            throw;
        }
        finally
        {
            await Utils.CommonService.UpdateOrderSession(pumpLog);
        }

        return pumpLog.TxnId;
    }

    /// <summary>
    /// Builds invoices from the pump log's detail rows. Rows with tranType "9" form a point list
    /// and the rest a goods list. The first call (isPoint false) invoices the goods; if point rows
    /// exist, it records the app transaction through PLXID and calls itself with isPoint true to
    /// invoice the points. Its finally block always saves the pump log. On the non-point call it
    /// also sends the app order notification for Ecommerce customers, and the ESC, portal and
    /// e-receipt pushes for NationDebt quota transactions on KTM_SYSTEM 1.
    /// </summary>
    private async Task<string> CreateEInvoice(Model.Transaction.PumpLog pumpLog, Model.Requests.CreateInvoiceRequest createInvoiceRequest, int ktmSystem,
        List<string> allRefCode, Model.Storage.PresetDataStore presetDataStore, long custId, bool isPoint = false)
    {
        _logger.Trace("[AutoCreateInvoice]: GetPumpLogDetail - txnId={0}, isPoint={1}", pumpLog.TxnId, isPoint);
        var listPrZaltalio = await _pumpLogRepository.GetPumpLogDetail(pumpLog.TxnId);
        _logger.Trace("[AutoCreateInvoice]: GetPumpLogDetail count={0}", listPrZaltalio?.Count ?? 0);
        // No detail rows means the transaction has no matching sale or pay log entries, so nothing
        // can be invoiced.
        if (listPrZaltalio == null || !listPrZaltalio.Any())
        {
            _logger.Error("[AutoCreateInvoice]: GetPumpLogDetail trả về rỗng cho txnId={0}. Kiểm tra: giao dịch có tồn tại trong Sale_Log/Pay_Log chưa? ReceiptExportStatus={1}, PaymentState={2}, PaymentType={3}",
                pumpLog.TxnId, pumpLog.ReceiptExportStatus, pumpLog.PaymentState, pumpLog.PaymentType);
            throw new Exceptions.StationException(Utils.Response.SystemError, "Không có log thỏa mãn");
        }

        var listPrZaltalioGoods = new List<Model.Transaction.PumpLogDetail>();
        var listPrZaltalioPoint = new List<Model.Transaction.PumpLogDetail>();
        // Shift, date, customer id and tran type come from the first row and are used for both
        // invoices.
        var zaltalioPumpLogInfo = listPrZaltalio[0];
        var wShiftId = zaltalioPumpLogInfo.WshiftId;
        var tranDate = zaltalioPumpLogInfo.TranDate;
        var britetorId = zaltalioPumpLogInfo.BritetorId;
        var tranType = zaltalioPumpLogInfo.tranType;
        var tCode = string.Empty;
        var tCodePoint = string.Empty;

        foreach (var zaltalio in listPrZaltalio)
        {
            if (zaltalio.tranType == "9")
            {
                listPrZaltalioPoint.Add(zaltalio);
                // tCode and tCodePoint end up as the TrType of the last row in each group.
                tCodePoint = zaltalio.TrType;
            }
            else
            {
                listPrZaltalioGoods.Add(zaltalio);
                tCode = zaltalio.TrType;
            }
            
            // Per-row discount status is "Y" only when the pump log has a discount entry for the
            // row's numeric tranType with a positive value and HasPayment "YES". It is "N" when a
            // discount map exists without such a match, and with no map it is the pump log's
            // DiscountStatus or "N".
            zaltalio.discountstatus = pumpLog.Discounts != null && int.TryParse(zaltalio.tranType, out int pType) && pumpLog.Discounts.TryGetValue(pType, out var discountItem) && (discountItem.DiscountValue) > 0 && (discountItem.HasPayment == "YES")
                ? "Y"
                : pumpLog.Discounts != null ? "N" : pumpLog.DiscountStatus ?? "N";
        }

        // Total points spent, from each point row's CalculateDispamt. It sets PayType 5 instead of
        // 1 in the app record and is subtracted from the notified amount.
        var sumPoint = listPrZaltalioPoint.Sum(zaltalio => zaltalio.CalculateDispamt(pumpLog.TransactionType));

        EvvaVio.Model.Transaction.ZaltalioTransactionInfo zaltalioTransaction = null;

        try
        {
            try
            {
                _logger.Trace("[CreateEInvoice]: STEP5 - isPoint={0}, listPrZaltalio.Count={1}, listPrZaltalioPoint.Count={2}, tCode={3}, tCodePoint={4}, TxnId={5}",
                    isPoint, listPrZaltalioGoods?.Count ?? 0, listPrZaltalioPoint?.Count ?? 0, tCode, tCodePoint, createInvoiceRequest.TxnId);
                // Invoices the goods list on the first call and the point list on the recursive
                // call. A call whose list is empty skips invoicing but still runs the finally
                // block.
                if ((listPrZaltalioGoods.Count > 0 && !isPoint) || (listPrZaltalioPoint.Count > 0 && isPoint))
                {
                    _logger.Trace("[CreateEInvoice]: STEP6 - Calling AutoCreateInvoice, TxnId={0}, TranType={1}, CustId={2}, PumpId={3}",
                        createInvoiceRequest.TxnId, tranType, custId, pumpLog?.PumpId);
                    var invoiceResult = await AutoCreateInvoice(ktmSystem, isPoint ? tCodePoint : tCode, isPoint ? listPrZaltalioPoint : listPrZaltalioGoods,
                        createInvoiceRequest, britetorId, wShiftId, tranDate, tranType, pumpLog, custId, true, presetDataStore?.BritetorInfo?.CustomerType == Enums.CustomerType.Ecommerce);

                    zaltalioTransaction = invoiceResult;
                    _logger.Trace("[CreateEInvoice]: STEP7 - AutoCreateInvoice success, InvoiceNumber={0}, TxnId={1}",
                        zaltalioTransaction?.InvoiceNumber, createInvoiceRequest.TxnId);
                    // Invoice numbers are appended in creation order, goods before points.
                    allRefCode.Add(zaltalioTransaction.InvoiceNumber);
                }

                if (listPrZaltalioPoint.Count > 0 && !isPoint)
                {
                    // The app record uses the request's BritetorId and the first row's TrType as
                    // TransType (1 when not numeric). HoldId is the app order's fuelOrderId when
                    // an order is attached.
                    var britetorRecord = new PLXID.BritetorTransRecord
                    {
                        BritetorId = createInvoiceRequest.BritetorId,
                        TransType = int.TryParse(zaltalioPumpLogInfo.TrType, out int ttr) ? ttr : 1,
                        PayType = (sumPoint > 0 ? 5 : 1),
                        ProductId = pumpLog.ProductCode,
                        ProductUnit = "lít",
                        ProductQuantity = pumpLog.Volume,
                        Amount = (long)pumpLog.Amount,
                        RemainingAmount = 0,
                        PointEarned = 0,
                        PointSpent = (long)sumPoint,
                        AppId = "ZALTALIO",
                        TxnId = pumpLog.TxnId,
                        StoreName = Config.Container.GetConfiguration<string>("POS_NAME"),
                        StoreCode = Config.Container.GetConfiguration<string>(PosCode),
                        Note = "Khách thanh toán bằng app",
                        PartnerId = null,
                        InvoiceCode = zaltalioTransaction?.InvoiceNumber,
                        TransDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                        OrderType = 4, //App thanh toan
                        HoldId = presetDataStore?.BritetorInfo?.OrderFuel?.fuelOrderId
                    };

                    string ex = Config.Container.GetConfiguration<string>("ZaltalioSqlCon");
                    var conn = new ADODB.ConnectionClass();
                    conn.Open("Provider=SQLOledb;" + ex, "", "");
                    ADODB.Recordset rs = new ADODB.RecordsetClass { ActiveConnection = conn };
                    long iFlag = 0;
                    string sInfo = null;
                    string logm = null;
                    StringBuilder logs = new();
                    try
                    {
                        // The ADODB connection is closed in finally even if the PLXID call throws.
                        PLXID.SendSingleBritetorTransAndHandel(ref rs, britetorRecord, ref iFlag, ref sInfo, ref logm, ref logs);
                    }
                    finally
                    {
                        conn.Close();
                    }
                    // The recursive call with isPoint true creates the point invoice. Its own
                    // finally saves the pump log again and, because isPoint is true, skips the
                    // notification and sync steps.
                    await CreateEInvoice(pumpLog, createInvoiceRequest, ktmSystem, allRefCode, presetDataStore, custId, true);
                }
            }
            catch (Exceptions.CreateInvoiceException zaltalioEx)
            {
                // ERRH results arrive as CreateInvoiceException after the invoice got a number.
                // The number and transaction info are kept so the finally block can still use them
                // before the exception is rethrown.
                allRefCode.Add(zaltalioEx.ZaltalioTransactionInfo.InvoiceNumber);
                zaltalioTransaction = zaltalioEx.ZaltalioTransactionInfo;
                throw;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
        }
        finally
        {
            // Saved in every case, so the fields set by AutoCreateInvoice (success data or the
            // error status) persist even when invoicing throws.
            await Utils.CommonService.UpdatePumpLog(pumpLog);
            // The Ecommerce notification runs even after a failure, with the joined invoice
            // numbers (empty if none). Its amount is AmountCal minus points: 500,000 with 20,000
            // points spent gives 480,000.
            if (!isPoint && presetDataStore?.BritetorInfo?.CustomerType == Enums.CustomerType.Ecommerce)
            {
                ADODB.Connection conn = new ADODB.ConnectionClass();
                conn.Open("Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);
                ADODB.Recordset rs = new ADODB.RecordsetClass { ActiveConnection = conn };
                var pumpConfig = await _webSocketManager.Execute<Model.Configuration.PumpConfig>(Enums.ServerAction.GetPumpWithPumpId, pumpLog.PumpId);
                string errorCode = string.Empty;
                string errorMessage = string.Empty;
                StringBuilder notifyLog = new();
                var orderNotify = new APP_BRITETOR.BritetorOrderFuelNotify
                {
                    requestId = Guid.NewGuid().ToString(),
                    requestDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                    britetorId = presetDataStore.BritetorInfo.BritetorId,
                    licensePlate = presetDataStore.License,
                    phoneNumber = presetDataStore.BritetorInfo.Phone,
                    orderCode = presetDataStore.BritetorInfo.OrderFuel.orderCode,
                    storeCode = Config.Container.GetConfiguration<string>(PosCode),
                    storeName = Config.Container.GetConfiguration<string>("POS_NAME"),
                    storeAddress = Config.Container.GetConfiguration<string>("POS_ADDRESS"),
                    productCode = pumpConfig.ProductCode,
                    productName = pumpConfig.ProductName,
                    amount = (decimal)(pumpLog.AmountCal - (double)sumPoint),
                    quantityBuy = pumpLog.Volume,
                    finishTime = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
                    paymentType = short.TryParse("9", out short paymentType) ? paymentType : 1,
                    pointSave = (long)sumPoint,
                    txnId = createInvoiceRequest.TxnId,
                    billingLookupCode = string.Join(",", allRefCode)
                };
                try
                {
                    APP_BRITETOR.SendOrderFuelNotify(ref rs, orderNotify, ref errorCode, ref errorMessage, ref notifyLog);
                    _logger.Trace("[CreateEInvoice]: SendOrderFuelNotify: {0}", notifyLog);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex);
                    throw;
                }
                finally
                {
                    conn.Close();
                }
            }

            // The ESC, portal and e-receipt pushes need a created invoice (set by an OK or ERRH
            // result) and KTM_SYSTEM 1.
            if (!isPoint && pumpLog.TransactionType == Enums.TransactionType.QuotaTransaction && presetDataStore?.BritetorInfo?.CustomerType == Enums.CustomerType.NationDebt)
            {
                if (zaltalioTransaction != null && ktmSystem == 1)
                {
                    PutDataToEsc(zaltalioTransaction.Batch);
                    PutDataToPortal(zaltalioTransaction.Batch, presetDataStore, zaltalioTransaction.UserCreate, zaltalioTransaction.TransactionCode, listPrZaltalioGoods.Select(detail => detail.UpdateBaseData(pumpLog.TransactionType)).ToList(), tranDate, pumpLog.TxnId);
                    SendEReceipt(listPrZaltalioGoods, tranType, wShiftId, britetorId, pumpLog);
                }
            }
        }

        _logger.Info("[CreateEInvoice] Create invoice success!");
        return createInvoiceRequest.TxnId;
    }

    /// <summary>
    /// Creates the invoice with the VALLENEX call createAllNORVOVAN over a fresh ADODB connection,
    /// but only when ktmSystem is 1. It then reads the '|'-separated result by its first field. OK
    /// records the invoice on the pay and pump logs and returns the transaction info, with an
    /// optional TT3 transaction for tCode "411". ERRH records the error state and throws
    /// CreateInvoiceException carrying the partial info. ERRC saves the lines to Sale_Log_Prepare
    /// and throws; anything else throws with the raw result.
    /// </summary>
    private async Task<Model.Transaction.ZaltalioTransactionInfo> AutoCreateInvoice(int ktmSystem, string tCode,
        List<Model.Transaction.PumpLogDetail> listPrZaltalio, Model.Requests.CreateInvoiceRequest createInvoiceRequest, string britetorId, string wShiftId, long tranDate,
        string tranType, Model.Transaction.PumpLog pumpLog, long custId = 0, bool isFuelOrder = true, bool createTt3 = false)
    {
        _logger.Trace("[AutoCreateInvoice]: START - ktmSystem={0}, tCode={1}, txnId={2}, britetorId={3}, wShiftId={4}, tranDate={5}, tranType={6}, custId={7}, isFuelOrder={8}, createTt3={9}, detailCount={10}",
            ktmSystem, tCode, createInvoiceRequest.TxnId, britetorId, wShiftId, tranDate, tranType, custId, isFuelOrder, createTt3,
            listPrZaltalio?.Count ?? 0);
        StringBuilder zaltalioLog = new();
        ADODB.Connection eConnection = new ADODB.Connection();
        _logger.Trace("[AutoCreateInvoice]: Opening ADODB connection...");
        eConnection.Open("Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);
        _logger.Trace("[AutoCreateInvoice]: ADODB connection opened OK");

        string result = string.Empty;
        List<VALLENEX.Model.PrZaltalio> prZaltalioBritetor = null;

        // The buyer code is the tax number, or "tax|qhns" when a QHNS code exists: tax "123" with
        // QHNS "45" gives "123|45".
        var taxOrQhnsCode = string.IsNullOrEmpty(createInvoiceRequest.TaxInfo.Qhns) ? createInvoiceRequest.TaxInfo.TaxNumber : $"{createInvoiceRequest.TaxInfo.TaxNumber}|{createInvoiceRequest.TaxInfo.Qhns}";
        _logger.Trace("[AutoCreateInvoice]: taxOrQhnsCode={0}, name={1}, address={2}, email={3}",
            taxOrQhnsCode,
            createInvoiceRequest.TaxInfo.OrgName ?? createInvoiceRequest.TaxInfo.Name,
            createInvoiceRequest.TaxInfo.InvoiceAddress ?? createInvoiceRequest.TaxInfo.Address,
            createInvoiceRequest.TaxInfo.EmailAddress);
        try
        {
            if (ktmSystem == 1)
            {
                prZaltalioBritetor = listPrZaltalio.Select(detail => detail.UpdateBaseData(pumpLog.TransactionType)).ToList();

                _logger.Trace("[AutoCreateInvoice]: prZaltalioBritetor count={0}, calling ServiceEINVVNPT.createAllNORVOVAN", prZaltalioBritetor?.Count ?? 0);
                _logger.Trace("[AutoCreateInvoice]: calling createAllNORVOVAN - tCode={0}, britetorId={1}, wShiftId={2}, tranDate={3}, tranType={4}",
                    tCode, britetorId, wShiftId, tranDate, tranType);
                // TxnId is parsed as a decimal here, so it must be all digits.
                result = VALLENEX.ServiceEINVVNPT.createAllNORVOVAN(tCode, "T2011", prZaltalioBritetor, britetorId, taxOrQhnsCode,
                    createInvoiceRequest.TaxInfo.OrgName ?? createInvoiceRequest.TaxInfo.Name, 
                    createInvoiceRequest.TaxInfo.InvoiceAddress ?? createInvoiceRequest.TaxInfo.Address,
                    createInvoiceRequest.TaxInfo.EmailAddress,
                    Config.Container.GetConfiguration<string>(PosCode), wShiftId,
                    eConnection, ref zaltalioLog, decimal.Parse(createInvoiceRequest.TxnId), tranDate, tranType, "2", custId,
                    createInvoiceRequest.BritetorType, string.Empty, createInvoiceRequest.VehicleInfo, isFuelOrder);
                _logger.Trace("[AutoCreateInvoice]: createAllNORVOVAN returned={0}", result);
            }
        }
        finally
        {
            eConnection.Close();
        }

        // For any other ktmSystem the result stays empty and splits into one empty field, which
        // falls to the default branch and throws with an empty message.
        string[] resultInvoiceArr = result.Split('|');
        _logger.Info("[AutoCreateInvoice]: createAllNORVOVAN returned resultCode={0}, fullResult={1}", resultInvoiceArr[0], result);

        _logger.Info("[CreateEInvoice]: Log: {0}", zaltalioLog);
        _logger.Trace("[CreateEInvoice] result: {0}", result);
        Model.Transaction.ZaltalioTransactionInfo zaltalioTransaction;
        // Fields used below: 1 is the batch, 2 the transaction code, 3 to 6 invoice data with 6
        // the invoice number. The creating user is field 9 for ERRH, and for OK field 10 when
        // tCode is "411" or field 3 otherwise. A result with fewer fields throws
        // IndexOutOfRangeException.
        switch (resultInvoiceArr[0])
        {
            case "ERRH":
                zaltalioTransaction = new Model.Transaction.ZaltalioTransactionInfo
                {
                    TxnId = createInvoiceRequest.TxnId,
                    Batch = resultInvoiceArr[1],
                    TransactionCode = resultInvoiceArr[2],
                    InvoiceNumber = resultInvoiceArr[6],
                    UserCreate = resultInvoiceArr[9],
                };
                // ERRH still stamps the transaction code and writes the invoice number and batch
                // to the pay log before throwing.
                pumpLog.UpdateSuccessInvoice(resultInvoiceArr[2], null, null, null, createInvoiceRequest);
                pumpLog.ReceiptExportStatus = Enums.ReceiptExportEnums.Error;
                await _pumpLogRepository.UpdatePayLog(resultInvoiceArr[6], resultInvoiceArr[1], createInvoiceRequest.TxnId, tranType);
                _logger.Error($"[CreateEInvoice]: Error: {resultInvoiceArr[4]}");
                throw new Exceptions.CreateInvoiceException(zaltalioTransaction, result);
            case "OK":
                zaltalioTransaction = new Model.Transaction.ZaltalioTransactionInfo
                {
                    TxnId = createInvoiceRequest.TxnId,
                    Batch = resultInvoiceArr[1],
                    TransactionCode = resultInvoiceArr[2],
                    InvoiceNumber = resultInvoiceArr[6],
                    UserCreate = tCode == "411" ? resultInvoiceArr[10] : resultInvoiceArr[3]
                };
                await _pumpLogRepository.UpdatePayLog(resultInvoiceArr[6], resultInvoiceArr[1], createInvoiceRequest.TxnId, tranType);
                pumpLog.UpdateSuccessInvoice(resultInvoiceArr[2], $"{resultInvoiceArr[4]}|{resultInvoiceArr[3]}",
                    resultInvoiceArr[5], resultInvoiceArr[6], createInvoiceRequest);
                _logger.Info("[CreateEInvoice] Create invoice success!");
                if (tCode == "411")
                {
                    if (prZaltalioBritetor?.Count > 0 && createTt3)
                    {
                        try
                        {
                            // Every line is linked to the new batch, which Convert.ToInt64
                            // requires to be numeric, before the TT3 transaction is created.
                            prZaltalioBritetor.ForEach(zaltalio => { zaltalio.ZaltalioRefI = Convert.ToInt64(zaltalioTransaction.Batch); });
                            CreateZaltalioTranType(wShiftId, "TT3", prZaltalioBritetor, britetorId, tranDate, tranType, pumpLog, createInvoiceRequest);
                        }
                        catch (Exception ex)
                        {
                            _logger.Error(ex.Message);
                            throw;
                        }
                    }
                }
                return zaltalioTransaction;

            case "ERRC":
                _logger.Error($"[CreateEInvoice]: Error: {resultInvoiceArr[2]}");
                if (prZaltalioBritetor?.Count > 0)
                {
                    try
                    {
                        // A failure to insert the prepared lines is only logged. The ERRC error is
                        // thrown either way, using field 2 or, when that is empty, field 1.
                        await _commonRepository.InsertSaleLogPrepare(prZaltalioBritetor, pumpLog.TxnId, tranType, Config.Container.GetConfiguration<string>(CompanyCode), Config.Container.GetConfiguration<string>("POS_ID"),
                            (await _webSocketManager.Execute<Model.MasterData.WorkShiftInfo>(Enums.ServerAction.GetWorkShift)).WorkShiftId, britetorId, tCode, createInvoiceRequest.TaxInfo.OrgName ?? createInvoiceRequest.TaxInfo.Name, createInvoiceRequest.TaxInfo.TaxNumber,
                            createInvoiceRequest.TaxInfo.Address,
                            createInvoiceRequest.TaxInfo.Phone ?? createInvoiceRequest.TaxInfo.OrgPhone);
                        _logger.Info("[CreateEInvoice]: Insert Sale_Log_Prepare success");
                    }
                    catch (Exception ex)
                    {
                        _logger.Error("[CreateEInvoice]: Insert Sale_Log_Prepare error, {0}", ex, ex.Message);
                    }
                }
                throw new Exceptions.StationException(!string.IsNullOrEmpty(resultInvoiceArr[2]) ? resultInvoiceArr[2] : resultInvoiceArr[1]);
            default:
                _logger.Error($"[CreateEInvoice]: Error: {result}");
                throw new Exceptions.StationException(result);
        }
    }

    /// <summary>
    /// Creates an extra transaction of the given type (TT3 when called from AutoCreateInvoice)
    /// through VALLENEX.EGASTT, closing its ADODB connection in finally. The result must start with
    /// "OKC"; otherwise the whole result string is thrown as a plain Exception.
    /// </summary>
    private void CreateZaltalioTranType(string workShiftId, string trType, List<VALLENEX.Model.PrZaltalio> listPrZaltalio, string britetorId, long tranDate, string tranType, Model.Transaction.PumpLog pumpLog, Model.Requests.CreateInvoiceRequest createInvoiceRequest)
    {
        StringBuilder zaltalioLog =  new();

        var conn = new ADODB.Connection();
        conn.Open("Provider=SQLOledb;" + Config.Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);

        string returnCode;
        try
        {
            returnCode = new VALLENEX.EGASTT(Config.Container.GetConfiguration<string>(PosCode), workShiftId, conn, tranDate,
                    Convert.ToDecimal(pumpLog.TxnId))
                .createZaltalioTransaction(trType, 1, "T2011", listPrZaltalio, britetorId, createInvoiceRequest.TaxInfo.TaxNumber, 
                    createInvoiceRequest.TaxInfo.OrgName ?? createInvoiceRequest.TaxInfo.Name,
                    createInvoiceRequest.TaxInfo.Address, createInvoiceRequest.TaxInfo.EmailAddress, zaltalioLog, tranType,
                    "2", 0, createInvoiceRequest.BritetorType, string.Empty, createInvoiceRequest.VehicleInfo);
        }
        finally
        {
            conn.Close();
        }
        _logger.Info("[CreateZaltalioTranType]: Log: {0}", zaltalioLog);
        _logger.Trace("[CreateZaltalioTranType]: Result: {0}", returnCode);
        string[] returnCodeArr = returnCode.Split('|');
        if (returnCodeArr[0] != "OKC")
        {
            throw new Exception(returnCode);
        }
        // Field 2 of the result is appended to ZaltalioTCode, comma-separated: "A1" followed by
        // "B2" gives "A1, B2".
        pumpLog.ZaltalioTCode = !string.IsNullOrEmpty(pumpLog.ZaltalioTCode) ? pumpLog.ZaltalioTCode + ", " + returnCodeArr[2] : returnCodeArr[2];
    }

    /// <summary>
    /// Syncs one batch to ESC in two calls. The first is a session request authenticated by an MD5
    /// of the POS code and the K1 value, and its "$OK:" reply gives MKSK. The second sends the
    /// transaction data through EscSendT with MKSK added. An EscRequestException from either step
    /// is logged and written to ESCSynchLog through InsertSqlLog instead of propagating.
    /// </summary>
    private async Task PutDataToEsc(string batch)
    {
        var k1 = await _commonRepository.GetK1WithPosId();
        var escArClearMod = await _commonRepository.GetSysParamConfig("ESC_AR_CLEAR_MODE");
        var companyCode = Config.Container.GetConfiguration<string>(CompanyCode);
        var posCode = Config.Container.GetConfiguration<string>(PosCode);

        var param = new Dictionary<string, string>
        {
            {"COMPANYID", companyCode},
            {"POSID", posCode},
            {"TKSK", Utils.Extension.Md5Hash(posCode + "_" + k1)},
            {"ESC_AR_CLEAR_MODE", escArClearMod}
        };
        string escPutUrl = await _commonRepository.GetSysParamConfig("ESC_URL");
        int baseTimeout = int.Parse(await _commonRepository.GetSysParamConfig("ESC_BTIMEOUT"));
        try
        {
            var mksk = await PutDataToEsc(escPutUrl, param, baseTimeout);
            param.Add("MKSK", mksk);
            await EscSendT(batch, "I", escPutUrl, baseTimeout, param);
            _logger.Info("[PutDataToEsc] Put data to esc success!");
        }
        catch (Exceptions.EscRequestException ex)
        {
            _logger.Error("[PutDataToEsc] Put data to esc error: {0}!", ex, ex.Message);
            // Single quotes in the message become backticks so the text cannot end the SQL string
            // literal.
            var errorQuery = $"Insert Into ESCSynchLog \r\n                       Values({JALBEZA.localsetting.SQLgetDate()}, '{companyCode}', '{posCode}', 'T', \r\n                              'I', {batch}, '{ex.Code}', '{ex.Message.Replace("'", "`")}')";
            await _commonRepository.InsertSqlLog(-2, "ESC", "I", errorQuery, JALBEZA.localsetting.SQLgetDate());
        }
    }
    
    /// <summary>
    /// A transport failure becomes an EscRequestException with code "408". A body containing "$ERR"
    /// throws with the code and message parsed from it; otherwise the value after "$OK:" up to the
    /// next '$' is returned.
    /// </summary>
    private async Task<string> PutDataToEsc(string url, Dictionary<string, string> param, int timeout)
    {
        var message = string.Empty;
        var responseData = await EscCall(url, param, timeout);
        if (!responseData.IsSuccess)
        {
            throw new Exceptions.EscRequestException(responseData.Message, "408");
        }
        if (responseData.Content.Contains("$ERR"))
        {
            var code = ESC_ERRParse(responseData.Content, out message);
            throw new Exceptions.EscRequestException(message, code);
        }
        return ESC_OKParse(responseData.Content, out message);
    }
    
    /// <summary>
    /// Any exception from the HTTP call, timeouts included, is rethrown as an EscRequestException
    /// with code "408".
    /// </summary>
    private async Task<Model.Responses.HttpResponseData> EscCall(string url, Dictionary<string, string> param, int timeout)
    {
        try
        {
            return await Utils.HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(url)
                .AddContent(param, "application/x-www-form-urlencoded")
                .CallAsync(HttpMethod.Post, timeout);
        }
        catch (Exception ex)
        {
            throw new Exceptions.EscRequestException(ex.Message, "408");
        }
    }

    private string ESC_ERRParse(string r, out string errMsg)
    {
        return ERR_ResultParse(r, "$ERR", out errMsg);
    }

    private string ESC_OKParse(string r, out string errMsg)
    {
        return ERR_ResultParse(r, "$OK:", out errMsg);
    }

    /// <summary>
    /// Returns the text between the token and the next '$'. retMsg gets everything from that '$'
    /// on, with tabs turned to spaces, CRLFs removed and the result trimmed. Example:
    /// "$OK:abc$done" gives "abc" and "$done". The input must contain the token and a later '$';
    /// otherwise the Substring length goes negative and the call throws.
    /// </summary>
    private string ERR_ResultParse(string r, string retToken, out string retMsg)
    {
        var iPos1 = r.IndexOf(retToken, StringComparison.Ordinal);
        var iPos2 = r.IndexOf("$", iPos1 + retToken.Length, StringComparison.Ordinal);

        var retResult = r.Substring(iPos1 + retToken.Length, iPos2 - iPos1 - retToken.Length);

        if (r.Length > iPos2)
        {
            retMsg = r.Substring(iPos2, r.Length - iPos2);
            retMsg = retMsg.Replace("\t", " ");
            retMsg = retMsg.Replace("\r\n", "");
            retMsg = retMsg.Trim();
        }
        else
        {
            retMsg = "";
        }
        return retResult;
    }

    /// <summary>
    /// Adds the batch's transaction fields to the session parameters and posts them. glType is true
    /// when ESC_GL_TCODES lists "411", and it selects both the repository query and whether a
    /// waterID value is written into the line text.
    /// </summary>
    private async Task EscSendT(string batch, string opType, string url, int timeout,
        Dictionary<string, string> param)
    {
        var tCode = await _commonRepository.GetSysParamConfig("ESC_GL_TCODES");
        bool glType = tCode.Split(',').Contains("411");

        var terminal = await _transaction.GetTransactionData(batch, glType);
        param.Add("OPNAME", "T");
        param.Add("OPTYPE", opType);
        param.Add("TranB", batch);
        param.Add("TranD", terminal.D.ToString());
        param.Add("TCode", terminal.T);
        param.Add("TranTT", terminal.TT);
        param.Add("TranN", terminal.N);
        param.Add("SysV", terminal.SysV);
        param.Add("SysD", terminal.SysD);

        var i5 = terminal.I5 ?? string.Empty;
        var icust = terminal.Cust;
        var carea = terminal.CArea ?? string.Empty;

        // Tranlines
        var tranlines = new StringBuilder(terminal.I + ";" + icust + ";" + carea + ";" + terminal.RefI + ";");

        // The line text is ';'-joined as I;Cust;CArea;RefI;waterID;I1..I10;Amt;DispAmt. waterID
        // (default "0") is written only when glType is false; otherwise its slot is left empty.
        if (!glType)
        {
            tranlines.Append(terminal.waterID ?? "0");
        }

        tranlines.Append(';');
        tranlines.Append(terminal.I1).Append(';')
            .Append(terminal.I2 ?? "0").Append(';')
            .Append(terminal.I3).Append(';')
            .Append(terminal.I4).Append(';')
            .Append(terminal.I5).Append(';')
            .Append(terminal.I6).Append(';')
            .Append(terminal.I7).Append(';')
            .Append(terminal.I8).Append(';')
            .Append(terminal.I9).Append(';')
            .Append(terminal.I10).Append(';')
            .Append(terminal.Amt).Append(';')
            .Append(terminal.DispAmt);
        param.Add("TranLines", tranlines.ToString());
        //contract
        var acc = await _transaction.GetContractId(terminal.T, glType, i5, terminal.dstId, icust,
            terminal.D, carea);
        // Contract ids from GetContractId complete the parameters before the final post.
        param.Add("OrderI", acc.OrderI.ToString());
        param.Add("CreditI", acc.CreditI.ToString());
        
        await EscCall(url, param, timeout);
    }

    /// <summary>
    /// Reports the invoiced quota purchase to PORTAL_URL_PUTDATA with a PUT, one product line per
    /// invoice line. Each line uses the quota id and product name from the first item of the stored
    /// quota data. batch, sysU and txnId must parse as long. A PortalRequestException is logged to
    /// PORTALSynchLog with up to the first 1,800 characters of the request.
    /// </summary>
    private async Task PutDataToPortal(string batch, Model.Storage.PresetDataStore presetDataStore, string sysU, string trNumber,
        List<VALLENEX.Model.PrZaltalio> listPrZaltalio, long tranDate, string txnId)
    {
        var companyCode = Config.Container.GetConfiguration<string>(CompanyCode);
        var posCode = Config.Container.GetConfiguration<string>(PosCode);
        var posName = Config.Container.GetConfiguration<string>("POS_NAME");
        string requestStr = string.Empty;
        
        var prdList = new List<object>();
        // First() throws when the stored quota data is empty, so QuotaData must have been filled
        // by GetQuota during preset validation.
        var cutQuotaData = JsonConvert
            .DeserializeObject<List<Model.Responses.CheckQuotaDataResponse>>(JsonConvert.SerializeObject(presetDataStore.QuotaData.Data)).First();
        foreach (var zaltalio in listPrZaltalio)
        {
            // Quantity per line is amount over unit price to 3 places away from zero: 460,000 /
            // 23,000 = 20.000.
            prdList.Add(new
            {
                quotaId = cutQuotaData.QuotaId,
                custQuotaId = presetDataStore.QuotaData.Qhm?.custQuotaId ?? "0",
                prdId = zaltalio.productC,
                prdName = cutQuotaData.ProductName,
                quantity = Math.Round(zaltalio.dispamt / zaltalio.donGia, 3, MidpointRounding.AwayFromZero),
                price = zaltalio.donGia,
                amount = zaltalio.dispamt
            });
        }

        try
        {
            var token = await GetPortalToken();
            var url = await _commonRepository.GetSysParamConfig("PORTAL_URL_PUTDATA");
            var content = new
            {
                dt = tranDate,
                comC = companyCode,
                pos = posCode,
                posName = posName,
                britetorId = presetDataStore.BritetorInfo.BritetorId,
                license = presetDataStore.License,
                ldpId = string.Empty,
                prdList = prdList,
                contractNo = presetDataStore.BritetorInfo.ContractNo,
                batch = long.Parse(batch),
                trNumber = trNumber,
                opName = "I",
                sysU = long.Parse(sysU),
                txnId = long.Parse(txnId)
            };
            requestStr = JsonConvert.SerializeObject(content);
            _logger.Trace("[PutDataToPortal]: request: {0}", requestStr);
            Model.Responses.HttpResponseData responseData = await Utils.HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(url)
                .AddToken(token)
                .AddContent(content)
                .CallAsync(HttpMethod.Put);
            _logger.Trace("[PutDataToPortal]: response: {0}", responseData);
            if (!responseData.IsSuccess)
            {
                throw new Exceptions.PortalRequestException(responseData.Message, responseData.StatusCode.ToString());
            }
            
            Model.Responses.AlsavoResponse response = responseData.GetContent<Model.Responses.AlsavoResponse>();
            if (response.Code.Split('-').LastOrDefault() != "00")
            {
                throw new Exceptions.PortalRequestException(response.Message, response.Code);
            }
            _logger.Info("[PutDataToPortal]: success");
        }
        catch (Exceptions.PortalRequestException ex)
        {
            _logger.Error("[PutDataToPortal]: Error: {0}", ex, ex.Message);
            // Quotes become backticks and the request text is cut to 1,800 characters before it is
            // embedded in the SQL text.
            requestStr = requestStr.Replace("'", "`").Substring(0, Math.Min(1800, requestStr.Length));
            string query = $"Insert Into PORTALSynchLog(LogTime, CompanyId, POSID, OPName, OPType, Tbatch, ErrCode, ErrMsg) \r\n                       Values({JALBEZA.localsetting.SQLgetDate()},'{companyCode}','{posCode}','PURCHASE','I',{batch},'{ex.Code}',\r\n                              '{requestStr}')";
            await _commonRepository.InsertSqlLog(-2, "PORTAL", "I", query, JALBEZA.localsetting.SQLgetDate());
        }
    }

    /// <summary>
    /// Builds an e-receipt from the pump log and the first detail row, which supplies the payment
    /// process, terminal, merchant, plate and unit price. It reads the token URL, account, endpoint
    /// and signing key from sys-param config and sends the receipt through CommonService. Total
    /// quantity and amount come from the whole pump log, not from the rows. The row list must not
    /// be empty, and errors are logged and rethrown.
    /// </summary>
    private async Task SendEReceipt(List<Model.Transaction.PumpLogDetail> listPrZaltalio, string tranType, string wsId, string britetorId, Model.Transaction.PumpLog pumpLog)
    {
        var eReceipt = new Model.Requests.EReceipt
        {
            paymentProcess = listPrZaltalio[0].PumpTranType.ToString(),
            tranType = tranType,
            terminalId = listPrZaltalio[0].TerminalID,
            merchantId = listPrZaltalio[0].MerchantID,
            txnId = pumpLog.TxnId,
            britetorId = britetorId,
            licensePlate = listPrZaltalio[0].licenseId,
            tranDate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"),
            workPeriodId = wsId,
            product = pumpLog.ProductCode,
            trace = pumpLog.TxnId,
            customerName = pumpLog.CustomerName,
            identityId = null,
            emailAddress = pumpLog.CustomerEmail,
            foneNumber = pumpLog.CustomerPhone,
            dataSignature = "",
            totalAmount = (decimal)pumpLog.AmountCal,
            totalQuantity = (decimal)pumpLog.Volume,
            bonusQuantity = 0,
            retailUnitPrice = listPrZaltalio[0].SalePrice,
            revertAmount = 0,
            revertType = null,
            bonusAmount = 0,
            quantity = (decimal)pumpLog.Volume,
            unitPrice = listPrZaltalio[0].SalePrice,
            amount = (decimal)pumpLog.AmountCal,
        };
        _logger.Info("[SendEReceipt]: request: {0}", eReceipt);
        string authUrl = await _commonRepository.GetSysParamConfig("KTM_HDB_URL_GET_TOKEN");
        string authenticateData = await _commonRepository.GetSysParamConfig("KTM_HDB_ACCOUNT");
        string eReceiptUrl = await _commonRepository.GetSysParamConfig("KTM_HDB_E_RECEIPT_URL");
        string rsaPrivateKey = await _commonRepository.GetSysParamConfig("KTM_HDB_E_RECEIPT_SECRET_KEY");
        try
        {
            await Utils.CommonService.SendHdBankEReceipt(eReceipt, authUrl, authenticateData, eReceiptUrl, rsaPrivateKey);
            _logger.Info("[SendEReceipt]: success");
        }
        catch (Exception ex)
        {
            _logger.Error("[SendEReceipt]: Error: {0}", ex, ex.Message);
            throw;
        }
    }

    /// <summary>
    /// Confirms that the requested pump is known to the Agas controller, with at most two attempts.
    /// Each attempt reads every cached pump config, asks Agas for the status of all of them, and
    /// looks for the requested pump by PumpNo (dbo schema) or PumpId. A pump missing on the first
    /// attempt waits 3 seconds before retrying. Any other StationException on the first attempt
    /// retries at once, while any non-station exception fails immediately with PumpNotFound.
    /// </summary>
    private async Task ValidatePumpWithAgas(long requestPumpId, long clientPumpFocus)
    {
        int maxRetries = 2;
        int attempt = 1;
        
        while (attempt <= maxRetries)
        {
            try
            {
                var pumpConfigs = await _webSocketManager.Execute<List<Model.Configuration.PumpConfig>>(
                    Enums.ServerAction.GetPumps, 1, null);
                
                if (!pumpConfigs.Any())
                {
                    _logger.Error("[ValidatePumpWithAgas]: PUMP_NOT_FOUND_CACHE_EMPTY - Không có pump config nào trong server cache. RequestPumpId={0}, Attempt={1}", 
                        requestPumpId, attempt);
                    throw new Exceptions.StationException(Utils.Response.PumpNotFound);
                }
                
                var request = new
                {
                    cmdname = "requeststatus",
                    param = pumpConfigs.Select(config => new
                    {
                        pumpid = Config.Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo" 
                            ? config.PumpNo 
                            : config.PumpId
                    }).ToList(),
                    timeLogRequest = JALBEZA.localsetting.SQLgetDate()
                };
                
                var agasResponse = await _webSocketManager.Execute<string>(
                    Enums.ServerAction.SendToAgas, request, "GetPumpConfigFromAgas");
                
                var resultData = Newtonsoft.Json.Linq.JObject.Parse(agasResponse);
                
                if (resultData["statuscode"]?.ToObject<string>() != "00")
                {
                    _logger.Error("[ValidatePumpWithAgas]: PUMP_NOT_FOUND_AGAS_ERROR - AGAS trả về statuscode != 00. RequestPumpId={0}, StatusCode={1}, Response={2}", 
                        requestPumpId, resultData["statuscode"]?.ToObject<string>(), agasResponse);
                    throw new Exceptions.StationException(Utils.Response.PumpNotFound);
                }
                
                var agasPumpList = resultData["data"]?.ToObject<List<Model.Communicate.AgasPumpConfig>>();
                if (agasPumpList == null || agasPumpList.Count == 0)
                {
                    _logger.Error("[ValidatePumpWithAgas]: PUMP_NOT_FOUND_AGAS_EMPTY - AGAS trả về danh sách pump rỗng. RequestPumpId={0}, Response={1}", 
                        requestPumpId, agasResponse);
                    throw new Exceptions.StationException(Utils.Response.PumpNotFound, "Không có pump nào được cấu hình trên AGAS.");
                }
                
                // Under the dbo schema the requested PumpId is mapped to its PumpNo through the
                // cache. A pump absent from the cache maps to null, which matches no Agas entry.
                var requestAgasPumpId = Config.Container.GetConfiguration<string>("AGAS_SCHEMA") == "dbo"
                    ? pumpConfigs.FirstOrDefault(config => config.PumpId == requestPumpId)?.PumpNo
                    : requestPumpId;
                var pumpExistsInAgas = agasPumpList.Any(p => p.pumpid == requestAgasPumpId);
                
                if (!pumpExistsInAgas)
                {
                    if (attempt == 1)
                    {
                        _logger.Warn("[ValidatePumpWithAgas]: PumpId={0} chưa sync với AGAS, thử lại sau 3 giây. AGAS hiện tại: [{1}]", 
                            requestPumpId, string.Join(", ", agasPumpList.Select(p => p.pumpid)));
                        // The wait gives the Agas list 3 seconds to include the pump before the
                        // second and final attempt.
                        await Task.Delay(3000);
                        attempt++;
                        continue;
                    }
                    
                    _logger.Error("[ValidatePumpWithAgas]: PUMP_NOT_FOUND_AGAS_SYNC - PumpId={0} không tồn tại trên AGAS DB sau {1} lần thử. Danh sách AGAS: [{2}]. Cache count: {3}", 
                        requestPumpId, attempt, string.Join(", ", agasPumpList.Select(p => p.pumpid)), pumpConfigs.Count);
                    throw new Exceptions.StationException(Utils.Response.PumpNotFound);
                }
                
                _logger.Info("[ValidatePumpWithAgas]: PUMP_VALIDATED_OK - PumpId={0} đã sync với AGAS. Attempt={1}, ClientPumpFocus={2}, AgasPumpCount={3}, CachePumpCount={4}", 
                    requestPumpId, attempt, clientPumpFocus, agasPumpList.Count, pumpConfigs.Count);
                
                // PumpId validation passed, break out of retry loop
                break;
            }
            catch (Exceptions.StationException)
            {
                // On the last attempt the StationException propagates. A pump still missing on
                // attempt 2 throws and is rethrown from here.
                if (attempt == maxRetries)
                    throw;
                attempt++;
                continue;
            }
            catch (Exception ex)
            {
                _logger.Error("[ValidatePumpWithAgas]: PUMP_NOT_FOUND_EXCEPTION - Lỗi exception khi validate với AGAS. RequestPumpId={0}, Exception={1}, Attempt={2}", 
                    requestPumpId, ex.Message, attempt);
                throw new Exceptions.StationException(Utils.Response.PumpNotFound);
            }
        }
    }
    #endregion

    #endregion
}
