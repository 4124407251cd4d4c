/*
 * An exception with a Code string; the constructor takes message, then code.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class EscRequestException : Exception
    {
        public string Code { get; }

        public EscRequestException(string message, string code) : base(message)
        {
            Code = code;
        }
    }
}
