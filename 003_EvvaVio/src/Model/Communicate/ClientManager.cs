using System;
using System.Collections.Concurrent;
using EvvaVio.Enums;
using EvvaVio.Observer.Interface;

namespace EvvaVio.Model.Communicate
{
    /// <summary>
    /// One connected client: its socket, the device behind it, the pump it works on and the queue of
    /// messages waiting to be sent to it.
    /// </summary>
    public class ClientManager<T>
    {
        public ClientManager(T socket, Guid connectionId, string deviceId, ClientType clientType)
        {
            Socket = socket;
            ConnectionId = connectionId;
            DeviceId = deviceId;
            ClientType = clientType;
        }

        public T Socket { get; set; }

        public Guid ConnectionId { get; set; }

        public string DeviceId { get; set; }

        public ClientType ClientType { get; set; }

        /// <summary>
        /// The pump the client works on; 0 when none is chosen.
        /// </summary>
        public long PumpFocus { get; set; }

        /// <summary>
        /// Receives the logs of the focused pump.
        /// </summary>
        public IObserver Subscriber { get; set; }

        /// <summary>
        /// Messages (ResponseBase or any other object) waiting to be sent to the client.
        /// </summary>
        public ConcurrentQueue<object> Queue { get; set; } = new();
    }
}
