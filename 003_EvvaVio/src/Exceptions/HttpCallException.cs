/*
 * A message-only exception type with no data of its own.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class HttpCallException : Exception
    {
        public HttpCallException(string message) : base(message)
        {
        }
    }
}
