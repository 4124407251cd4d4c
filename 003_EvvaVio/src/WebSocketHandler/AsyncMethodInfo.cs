/*
 * Holds a reflected method alongside a delegate of any caller-chosen type.
 */
using System;
using System.Reflection;

namespace EvvaVio.WebSocketHandler
{
    public class AsyncMethodInfo<TDelegate>
    {
        public MethodInfo Method { get; set; }
        public TDelegate Delegate { get; set; }
    }
}
