/*
 * Holds process-wide shared lookup tables and a subject as static properties. The concurrent
 * dictionaries allow access from several threads, and each property stays null until other code
 * assigns it.
 */
using EvvaVio.CustomAttributes;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace EvvaVio.Utils
{
    [GlobalData]
    public static class GlobalData
    {
        public static ConcurrentDictionary<string, string> MappingFocusGroup { get; set; }

        public static ConcurrentDictionary<long, List<string>> PumpConfigsGroup { get; set; }

        public static ConcurrentDictionary<string, string> DeviceWithConnectionId { get; set; }

        public static Observer.BaseSubject GaldevioSubject { get; set; }

        public static ConcurrentDictionary<string, long> PumpWaiting { get; set; }
    }
}
