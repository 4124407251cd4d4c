/*
 * Forwards every observer update to a single WebSocket connection through the shared
 * ConnectionManager instance. Update returns an already completed task and does not await
 * SendMessage.
 */
using System;
using System.Net.WebSockets;
using System.Threading.Tasks;
using EvvaVio.Config;
using EvvaVio.Observer.Interface;

namespace EvvaVio.Observer.UnitLogSubject
{
    public class UserSubscriber : IObserver
    {
        private readonly Guid _connectionId;

        private readonly ConnectionManager<WebSocket> _connectionManager = ConnectionManager<WebSocket>.GetInstant();

        public UserSubscriber(Guid connectionId)
        {
            _connectionId = connectionId;
        }

        public Task Update(object data)
        {
            _connectionManager.SendMessage(_connectionId, data, true);
            return Task.FromResult(0);
        }
    }
}
