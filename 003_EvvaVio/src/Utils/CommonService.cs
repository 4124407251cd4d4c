using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Http;
using System.Net.WebSockets;
using System.Threading.Tasks;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Exceptions;
using EvvaVio.Mediators;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.Requests;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using EvvaVio.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EvvaVio.Utils
{
    /// <summary>
    /// Pump-log handling shared by the handler and the services: taking a log, storing it back and
    /// telling the clients, presets of paid orders, and the tokens of the loyalty and e-receipt services.
    /// </summary>
    public static class CommonService
    {
        private static IMediator<ServerAction> Manager => WebSocketManager.CreateInstant();

        /// <summary>
        /// The stored log, taken by this connection for a payment of paymentType (0: no payment). A log whose
        /// payment another connected client has started stays with that client.
        /// </summary>
        public static async Task<PumpLog> GetPumpLog(string txnId, Guid connectionId, int paymentType)
        {
            var pumpLog = await Manager.Execute<PumpLog>(ServerAction.AccessData, txnId);
            if (pumpLog == null)
            {
                throw new StationException(Response.SystemError, "Mã log không hợp lệ");
            }

            if (pumpLog.PaymentState == PaymentEnums.PaymentPending && pumpLog.ConnectionFocus != connectionId
                && ConnectionManager<WebSocket>.GetInstant().CheckContainsKey(pumpLog.ConnectionFocus))
            {
                return pumpLog;
            }

            pumpLog.ConnectionFocus = connectionId;
            pumpLog.PaymentTypePreCheck = paymentType;
            if (paymentType != 0 && pumpLog.PaymentState == PaymentEnums.Pending)
            {
                pumpLog.PaymentState = PaymentEnums.PaymentPending;
            }

            return pumpLog;
        }

        /// <summary>
        /// Stores the log; its pump's logs then go to every client, or the log to the given client only.
        /// </summary>
        public static async Task UpdatePumpLog(PumpLog pumpLog, ClientManager<WebSocket> client = null)
        {
            await Manager.Execute<PumpLog>(ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog);
            if (client != null)
            {
                ConnectionManager<WebSocket>.GetInstant().SendMessage(client.ConnectionId, ResponseBase.Ok(Commands.SendPumpLogCommand, new List<PumpLog> { pumpLog }));
                return;
            }

            // A log of no pump (goods) has no pump's logs to send.
            if (await Manager.Execute<PumpConfig>(ServerAction.GetPumpWithPumpId, pumpLog.PumpId) != null)
            {
                await Manager.Execute<object>(ServerAction.SendCommandToPump, pumpLog.PumpId, PumpAction.GetPumpLogs);
            }
        }

        /// <summary>
        /// Ends an order's session: the log is released by its connection and stored.
        /// </summary>
        public static async Task UpdateOrderSession(PumpLog pumpLog)
        {
            pumpLog.ConnectionFocus = Guid.Empty;
            await Manager.Execute<PumpLog>(ServerAction.UpdateDataWithKey, pumpLog.TxnId, pumpLog);
        }

        /// <summary>
        /// Presets the pump for a paid log when a preset request waits in the pump's store.
        /// </summary>
        public static async Task HandlePresetPumpLog(ClientManager<WebSocket> client, string txnId, PresetDataStore presetDataStore, PumpConfig pumpConfig)
        {
            if (presetDataStore?.PresetRequest == null || pumpConfig == null) return;
            await Container.Resolve<TransactionService>().HandlePresetPumpLog(client, txnId, presetDataStore, pumpConfig);
        }

        /// <summary>
        /// The loyalty service's access token, for the account KTM_BRITETOR_ACCOUNT at URL_BRITETOR_AUTHENTICATE.
        /// </summary>
        public static async Task<string> GetBritetorAccessToken()
        {
            var response = await HttpCall.CreateNewHttpCallWithSsl()
                .AddUrl(Container.GetConfiguration<string>("URL_BRITETOR_AUTHENTICATE"))
                .AddContent(JsonConvert.SerializeObject(Container.GetConfiguration<JObject>("KTM_BRITETOR_ACCOUNT")))
                .CallAsync(HttpMethod.Post);
            var content = response.GetContent<JObject>();
            if (!response.IsSuccess || content?["statusCode"]?.ToString() != "1")
            {
                throw new HttpCallException(content?["message"]?.ToString() ?? response.Message);
            }

            return content["data"]?["accessToken"]?.ToString();
        }

        public static bool CheckTaxNumber(string taxNumber)
        {
            return VALLENEX.Utilities.Utils.CheckMST(taxNumber);
        }

        /// <summary>
        /// Sends an e-receipt: a token for the account ({"access_token"}), then the receipt with its txnId and
        /// total amount ("txnId|amount") signed with the service's key.
        /// </summary>
        public static async Task SendHdBankEReceipt(EReceipt eReceipt, string authUrl, string account, string eReceiptUrl, string rsaPrivateKey)
        {
            var auth = await HttpCall.CreateNewHttpCallWithSsl().AddUrl(authUrl).AddContent(account).CallAsync(HttpMethod.Post);
            var token = auth.GetSuccessContent<JObject>()["access_token"]?.ToString();
            eReceipt.dataSignature = new WebUtils.RSA(rsaPrivateKey).Encode(eReceipt.txnId + "|" + eReceipt.totalAmount.ToString("0.##", CultureInfo.InvariantCulture));
            var response = (await HttpCall.CreateNewHttpCallWithSsl().AddUrl(eReceiptUrl).AddToken(token).AddContent(eReceipt).CallAsync(HttpMethod.Post)).GetSuccessContent<JObject>();
            if (response?["code"]?.ToString() != "00")
            {
                throw new HttpCallException(response?["message"]?.ToString());
            }
        }
    }
}
