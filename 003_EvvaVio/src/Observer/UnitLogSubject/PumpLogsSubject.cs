/*
 * Keeps transaction logs in a concurrent dictionary keyed by transaction id. After each change it
 * rebuilds a newest-first snapshot and notifies attached observers, passing itself so they can
 * read GetLogs. Subscribe attaches an observer and pushes the current state to it at once.
 * UpdateLog inserts or replaces a single entry. UpdateLogs first disposes and removes entries that
 * are at least 30 minutes old, then adds incoming logs without overwriting existing ids.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.Transaction;
using EvvaVio.Observer.Interface;

namespace EvvaVio.Observer.UnitLogSubject
{
    public class PumpLogsSubject : BaseSubject
    {
        public PumpConfig Config { get; }

        private ConcurrentDictionary<string, PumpLog> Data { get; set; } = new();

        private IEnumerable<PumpLog> PumpLogs { get; set; } = new List<PumpLog>();

        public PumpLogsSubject(PumpConfig config)
        {
            Config = config;
        }

        public override async Task NotifyChanged(object message)
        {
            if (message != null)
            {
                // A non-null message replaces the whole dictionary, and any type other than
                // ConcurrentDictionary<string, PumpLog> throws InvalidCastException.
                Data = (ConcurrentDictionary<string, PumpLog>)message;
            }

            await base.NotifyChanged(this);
        }

        public async Task CloseSubject()
        {
            // A null message leaves the data as it is; observers still receive the subject.
            await NotifyChanged(null);

            // Observers get the final notification before the subject is disposed.
            Dispose();
        }

        public async Task Subscribe(IObserver observer)
        {
            Attach(observer);
            // The new observer receives the current state at once instead of waiting for the next
            // change.
            await observer.Update(this);
        }

        public void Unsubscribe(IObserver observer)
        {
            Detach(observer);
        }

        public PumpLog GetLog(string txnId)
        {
            // Returns null for an unknown transaction id.
            return Data.TryGetValue(txnId, out var log) ? log : null;
        }

        public async Task UpdateLog(string txnId, PumpLog log)
        {
            // An existing entry with the same id is replaced by the new log.
            Data.AddOrUpdate(txnId, log, (_, _) => log);
            SaveDataPreSendClient();
            await NotifyChanged(null);
        }

        public async Task UpdateLogs(List<PumpLog> logs)
        {
            var disposeIds = new List<string>();
            // The purge skips entries younger than 30 minutes and checks every entry, since the
            // dictionary keeps no order.
            foreach (var pair in Data)
            {
                if (pair.Value.LogTime > DateTime.Now.AddMinutes(-30)) continue;
                pair.Value.Dispose();
                disposeIds.Add(pair.Key);
            }

            foreach (var id in disposeIds)
            {
                Data.TryRemove(id, out _);
            }

            // Ids already present keep their current entry, so a repeated incoming log never
            // overwrites fresher data.
            foreach (var newPumpLog in logs.Where(newPumpLog => !Data.ContainsKey(newPumpLog.TxnId)))
            {
                Data.TryAdd(newPumpLog.TxnId, newPumpLog);
            }

            SaveDataPreSendClient();
            await NotifyChanged(null);
        }

        private void SaveDataPreSendClient()
        {
            var data = Data?.Values.ToList();

            // The comparer reverses the arguments, which sorts newest first: logs at 10:00 and
            // 10:05 come out as 10:05, then 10:00.
            data?.Sort((log, pumpLog) => pumpLog.LogTime.CompareTo(log.LogTime));

            PumpLogs = data;
        }

        public bool IsLogsAvailable()
        {
            return PumpLogs != null && PumpLogs.Any();
        }

        public IEnumerable<PumpLog> GetLogs()
        {
            return PumpLogs;
        }
    }
}
