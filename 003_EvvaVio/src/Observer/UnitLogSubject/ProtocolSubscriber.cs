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
            // The subject passes itself rather than a list, so only callers that send a
            // List<AgasPumpLog> reach the client.
            if (data is not List<AgasPumpLog> ps) return;
            await _clientWebSocket.AddMessage(ResponseBase.Ok("SendPumpLogCommand", ps));
        }
    }
}
