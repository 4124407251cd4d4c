using System;
using System.Runtime.Caching;

namespace EvvaVio.Model.Storage
{
    /// <summary>
    /// A cached value with the policy it was stored under, so that an update can store it again
    /// under the same expirations and callbacks. Without a policy it never expires.
    /// </summary>
    public class CacheEntry<T>
    {
        public T Value { get; set; }

        public DateTimeOffset AbsoluteExpiration { get; set; } = ObjectCache.InfiniteAbsoluteExpiration;

        public TimeSpan ExpireTimeSpan { get; set; } = ObjectCache.NoSlidingExpiration;

        /// <summary>
        /// A CacheEntryRemovedCallback, or null.
        /// </summary>
        public object OnRemoveCallback { get; set; }

        /// <summary>
        /// A CacheEntryUpdateCallback, or null.
        /// </summary>
        public object OnUpdateCallback { get; set; }
    }
}
