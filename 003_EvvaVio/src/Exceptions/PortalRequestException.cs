/*
 * An exception with a Code string; its constructor takes the message first, then the code.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class PortalRequestException : Exception
    {
        public string Code { get; }

        public PortalRequestException(string message, string code) : base(message)
        {
            Code = code;
        }
    }
}
