using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EvvaVio.Observer.Interface;

namespace EvvaVio.Observer
{
    /// <summary>
    /// Keeps its observers and hands each change to all of them.
    /// </summary>
    public class BaseSubject : ISubject, IDisposable
    {
        private readonly List<IObserver> _observers = new List<IObserver>();

        public void Attach(IObserver observer)
        {
            lock (_observers)
            {
                if (!_observers.Contains(observer)) _observers.Add(observer);
            }
        }

        public void Detach(IObserver observer)
        {
            lock (_observers)
            {
                _observers.Remove(observer);
            }
        }

        public virtual async Task NotifyChanged(object message)
        {
            IObserver[] observers;
            lock (_observers)
            {
                observers = _observers.ToArray();
            }

            foreach (var observer in observers)
            {
                await observer.Update(message);
            }
        }

        public void Dispose()
        {
            lock (_observers)
            {
                _observers.Clear();
            }
        }
    }
}
