/*
 * Typed singleton facade over `MemoryCache.Default`. Each value is wrapped in a `CacheEntry<T>`
 * that also stores the expiry settings and callbacks, so `Update` can rebuild a policy when none
 * is passed. `Add` never overwrites an existing key; `Update` does, and throws when the key is
 * missing.
 */
using EvvaVio.Model.Storage;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;

namespace EvvaVio.Config
{
    public class StationCache
    {
        private MemoryCache _cache;
        private static StationCache _instance;
        private StationCache()
        {
            _cache = MemoryCache.Default;
        }

        public static StationCache Instance()
        {
            // Every instance wraps the same `MemoryCache.Default`, so entries are process-wide
            // either way.
            return _instance ?? (_instance = new StationCache());
        }
        
        /// <summary>
        /// Add new object into cache
        /// </summary>
        public void Add<T>(string key, T data, CacheItemPolicy policy = null)
        {
            var keyValues = new CacheEntry<T>
            {
                Value = data
            };
            if (policy != null)
            {
                keyValues.AbsoluteExpiration = policy.AbsoluteExpiration;
                keyValues.ExpireTimeSpan = policy.SlidingExpiration;
                keyValues.OnRemoveCallback = policy.RemovedCallback;
                keyValues.OnUpdateCallback = policy.UpdateCallback;
            }
            // `MemoryCache.Add` keeps an existing entry under the same key and discards the new
            // one; use `Update` to replace it.
            _cache.Add(key, keyValues, policy);
        }

        /// <summary>
        /// Get object stored from cache
        /// </summary>
        public T Get<T>(string key)
        {
            // `dynamic` reads `Value` from any `CacheEntry` at runtime. For a missing key, the
            // null result is cast to `T`.
            dynamic entry = _cache.Get(key);
            return (T)entry?.Value;
        }

        /// <summary>
        /// Check if object exist in cache
        /// </summary>
        public bool CheckExist(string key)
        {
            return _cache.Contains(key);
        }

        public void Remove(string key)
        {
            _cache.Remove(key);
        }

        public void Update<T>(string key, T value, CacheItemPolicy cacheItemPolicy = null)
        {
            // A missing key throws `NullReferenceException`; an entry stored with a different `T`
            // fails this cast with `InvalidCastException`.
            var currentData = (CacheEntry<T>)_cache.Get(key);
            if (currentData == null)
            {
                throw new NullReferenceException();
            }

            currentData.Value = value;
            var cachePolicy = new CacheItemPolicy();
            if (cacheItemPolicy is not null)
            {
                cachePolicy = cacheItemPolicy;
                currentData.AbsoluteExpiration = cacheItemPolicy.AbsoluteExpiration;
                currentData.ExpireTimeSpan = cacheItemPolicy.SlidingExpiration;
                currentData.OnRemoveCallback = cacheItemPolicy.RemovedCallback;
                currentData.OnUpdateCallback = cacheItemPolicy.UpdateCallback;
            }
            else
            {
                // Without a new policy, expiry is extended by 5 minutes: an absolute time of 10:00
                // becomes 10:05, and a 2-minute sliding window becomes 7 minutes. The stored
                // fields are not changed, so repeated updates always compute from the original
                // values. `MaxValue` and `Zero` mean no expiry and are left unset.
                if (currentData.AbsoluteExpiration != DateTimeOffset.MaxValue)
                {
                    cachePolicy.AbsoluteExpiration = currentData.AbsoluteExpiration.AddMinutes(5);
                }

                if (currentData.ExpireTimeSpan != TimeSpan.Zero)
                {
                    cachePolicy.SlidingExpiration = currentData.ExpireTimeSpan.Add(TimeSpan.FromMinutes(5));
                }

                cachePolicy.RemovedCallback = (CacheEntryRemovedCallback)currentData.OnRemoveCallback;
                cachePolicy.UpdateCallback = (CacheEntryUpdateCallback)currentData.OnUpdateCallback;

            }
            // `Set` overwrites the existing entry, unlike `Add`.
            _cache.Set(key, currentData, cachePolicy);
        }

        public List<T> GetAll<T>()
        {
            // Scans the whole shared cache and keeps only entries whose exact type is
            // `CacheEntry<T>`.
            return _cache.
                Where(pair => pair.Value is CacheEntry<T>)
                .Select(pair => ((CacheEntry<T>)pair.Value).Value).ToList();
        }
    }
};
