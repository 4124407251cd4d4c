using System.Collections.Generic;
using System.Threading.Tasks;
using EvvaVio.Model.Communicate;
using EvvaVio.Observer.Interface;
using EvvaVio.Utils;

namespace EvvaVio.Observer.UnitLogSubject
{
    /// <summary>
    /// Forwards pump log lists to the socket client; any other payload is ignored.
    /// </summary>
    public class ProtocolSubscriber : IObserver
    {
        private readonly WebSocketClient _clientWebSocket;

        public ProtocolSubscriber(WebSocketClient clientWebSocket)
        {
            _clientWebSocket = clientWebSocket;
        }

        public async Task Update(object data)
        {
            // A pump's subject passes itself; its logs go to the hub. Any other payload is ignored.
            if (data is not PumpLogsSubject subject) return;
            await _clientWebSocket.AddMessage(ResponseBase.Ok("SendPumpLogCommand", subject.GetLogs()));
        }
    }
}
