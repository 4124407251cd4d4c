/*
 * An exception type that carries nothing beyond its message text.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class IdIsNullOrEmptyException : Exception
    {
        public IdIsNullOrEmptyException(string message) : base(message)
        {
        }
    }
}
