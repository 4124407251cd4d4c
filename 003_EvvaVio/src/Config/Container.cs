/*
 * Process-wide service locator plus a string-keyed configuration bag. Each `Type` maps to one
 * factory: singletons are built lazily on first resolve and cached, transients call the factory
 * every time. Registering a type again replaces its entry, dropping any cached singleton.
 * Registration access is guarded by one lock, held even while factories run; nested resolves on
 * the same thread re-enter it because `lock` is reentrant. `Configuration` is not guarded by that
 * lock.
 */
using System;
using System.Collections.Generic;

namespace EvvaVio.Config;

public static class Container
{
    public static Dictionary<string, object> Configuration { get; } = new Dictionary<string, object>();
    private static readonly object Lock = new object();
    private static readonly Dictionary<Type, Registration> Registrations = new Dictionary<Type, Registration>();
    // Registration class to store metadata about dependencies

    public delegate object Creator();

    private class Registration
    {
        public Creator Factory { get; set; }
        /// <summary>
        /// Null until the first resolve of a singleton.
        /// </summary>
        public object Instance { get; set; } // Singleton instance
        public bool IsSingleton { get; set; }
    }

    // Method to register a singleton instance
    public static void RegisterSingleton<T>(Func<T> factory)
    {
        lock (Lock)
        {
            // Indexer assignment overwrites any earlier registration of the same type.
            Registrations[typeof(T)] = new Registration
            {
                Factory = () => factory(),
                IsSingleton = true
            };
        }
    }

    // Method to register a transient instance
    public static void RegisterTransient<T>(Func<T> factory)
    {
        lock (Lock)
        {
            Registrations[typeof(T)] = new Registration
            {
                Factory = () => factory(),
                IsSingleton = false
            };
        }
    }

    public static void RegisterTransient(Type type, Func<object> factory)
    {
        lock (Lock)
        {
            Registrations[type] = new Registration
            {
                Factory = () => factory(),
                IsSingleton = false
            };
        }
    }

    // Resolve method to get an instance of the registered type
    public static T Resolve<T>()
    {
        var type = typeof(T);
        lock (Lock)
        {
            if (!Registrations.TryGetValue(type, out var registration))
                throw new Exception($"Type {type.Name} not registered");

            if (registration.IsSingleton)
            {
                // Return existing singleton instance, create it if necessary
                registration.Instance ??= registration.Factory();
                return (T)registration.Instance;
            }

            // Return a new instance for transient dependencies
            return (T)registration.Factory();
        }
    }

    public static object Resolve(Type type)
    {
        lock (Lock)
        {
            if (!Registrations.TryGetValue(type, out var registration))
                throw new Exception($"Type {type.Name} not registered");

            // Because `??=` tests for null, a singleton factory that returns null is called again
            // on the next resolve.
            return registration.IsSingleton ? registration.Instance ??= registration.Factory() : registration.Factory();
        }
    }

    /// <summary>
    /// A missing key throws. The cast is exact, so a boxed string "5" requested as `int` throws
    /// `InvalidCastException`, not a parse.
    /// </summary>
    public static T GetConfiguration<T>(string name)
    {
        if (Configuration.TryGetValue(name, out var config))
        {
            return (T)config;
        }
        throw new Exception($"Configuration {name} not found");
    }

    /// <summary>
    /// `CreateComponent` uses this to choose between registering a type and only resolving it.
    /// </summary>
    public static bool IsExistComponent(Type type)
    {
        lock (Lock)
        {
            return Registrations.ContainsKey(type);
        }
    }
}
