/*
 * Keeps a registry of connected clients keyed by `Guid`, with one registry per generic argument
 * `T`. Each `ClientManager` owns a `Queue`, and every send method only enqueues onto it: to one
 * id, a list of ids, all clients, all but one, or one `ClientType`. Nothing here dequeues. Unknown
 * ids are skipped silently when sending, while `GetConnection` throws for them.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using EvvaVio.Enums;
using EvvaVio.LoggerConfig;
using EvvaVio.Model.Communicate;
using Newtonsoft.Json;
using System;

namespace EvvaVio.Config;

public class ConnectionManager<T>
{
    /// <summary>
    /// A static field in a generic class exists once per closed type, so this dictionary's only key
    /// is ever `typeof(T)`.
    /// </summary>
    private static readonly Dictionary<Type, ConnectionManager<T>> Instant = new Dictionary<Type, ConnectionManager<T>>();
    private readonly CustomLogger _logger = LoggerFactory.CreateTraceLogger();
    private readonly ConcurrentDictionary<Guid, ClientManager<T>> _connectionManager;

    private ConnectionManager()
    {
        _connectionManager = new ConcurrentDictionary<Guid, ClientManager<T>>();
    }

    /// <summary>
    /// Creates the instance on the first call for a given `T` and returns the same one afterwards.
    /// </summary>
    public static ConnectionManager<T> GetInstant()
    {
        if (Instant.TryGetValue(typeof(T), out var instant) && instant != null)
        {
            return instant;
        }

        var newInstant = new ConnectionManager<T>();
        Instant.Add(typeof(T), newInstant);
        return newInstant;
    }

    public void AddConnection(Guid id, ClientManager<T> clientManager)
    {
        // With a duplicate id, `TryAdd` keeps the existing client and ignores the new one.
        _connectionManager.TryAdd(id, clientManager);
    }

    public List<ClientManager<T>> GetAllConnection()
    {
        // Returns a snapshot copy, so later adds and removes do not change the list.
        return new List<ClientManager<T>>(_connectionManager.Values);
    }

    public ClientManager<T> GetConnection(Guid id)
    {
        // `Guid.Empty` returns a placeholder that is never stored: default `T`, null device id,
        // `ClientType.Pos`.
        if (id == Guid.Empty)
        {
            return new ClientManager<T>(default(T), Guid.Empty, null, ClientType.Pos);
        }
        _connectionManager.TryGetValue(id, out var client);
        return client ?? throw new InvalidOperationException();
    }

    public bool CheckContainsKey(Guid id)
    {
        return _connectionManager.ContainsKey(id);
    }

    public void UpdateConnection(Guid id, ClientManager<T> clientManager)
    {
        // The indexer throws `KeyNotFoundException` for an unknown id. `TryUpdate` replaces the
        // value only if it still equals the one just read.
        _connectionManager.TryUpdate(id, clientManager, _connectionManager[id]);
    }

    public ClientManager<T> FindConnectionByDeviceId(string deviceId)
    {
        // Takes the first match in dictionary order. With no match, it returns an unstored
        // placeholder that carries the given `deviceId` and `Guid.Empty`.
        var client = _connectionManager.FirstOrDefault(pair =>
            pair.Value.DeviceId == deviceId).Value;
        client ??= new ClientManager<T>(default(T), Guid.Empty, deviceId, ClientType.Pos);
        return client;
    }

    public void RemoveConnection(Guid id)
    {
        _connectionManager.TryRemove(id, out var _);
    }

    public void SendMessageToGroup(List<Guid> connectionIds, ResponseBase reponseBase)
    {
        foreach (var connectionId in connectionIds)
        {
            
            _connectionManager.TryGetValue(connectionId, out var clientManager);
            clientManager?.Queue.Enqueue(reponseBase);
        }
    }

    /// <summary>
    /// `Guid.Empty` returns before logging. An unknown id is still logged, with a null device id,
    /// but nothing is enqueued.
    /// </summary>
    public void SendMessage(Guid connectionId, object responseBase, bool writeLog = true)
    {
        if (connectionId == Guid.Empty)
        {
            return;
        }
        _connectionManager.TryGetValue(connectionId, out var clientManager);
        if (writeLog)
            _logger.Trace("[SendMessageToClient] Client: {0} - message: {1}", clientManager?.DeviceId, JsonConvert.SerializeObject(responseBase));
        clientManager?.Queue.Enqueue(responseBase);
    }

    public void BroadCast(ResponseBase reponseBase)
    {
        foreach (var clientManager in _connectionManager.Values)
        {
            
            clientManager.Queue.Enqueue(reponseBase);
        }
    }
    
    public void SendToClientType(ClientType clientType, ResponseBase responseBase)
    {
        // Materialized first, so the logged count is the number of clients actually sent to.
        var targets = _connectionManager.Values
            .Where(c => c.ClientType == clientType)
            .ToList();
        _logger.Trace("[SendToClientType]: ClientType={0}, Targets={1}, Command={2}",
            clientType, targets.Count, responseBase.Command);
        foreach (var t in targets)
        {
            _logger.Trace("[SendToClientType]: → DeviceId={0}, ConnectionId={1}", t.DeviceId, t.ConnectionId);
            t.Queue.Enqueue(responseBase);
        }
    }

    public void BroadCastWithoutConnectionId(Guid connectionId, ResponseBase reponseBase)
    {
        _logger.Trace("[SendMessageToClient] Message: {0}", JsonConvert.SerializeObject(reponseBase));
        foreach (var clientManager in _connectionManager.Values)
        {
            // Matches on each client's `ConnectionId` property, not on the dictionary key.
            if(connectionId == clientManager.ConnectionId) continue;
            clientManager.Queue.Enqueue(reponseBase);
        }
    }

    /// <summary>
    /// Always throws `NotSupportedException`.
    /// </summary>
    public void UpdateAck()
    {
        throw new NotSupportedException();
    }
}
