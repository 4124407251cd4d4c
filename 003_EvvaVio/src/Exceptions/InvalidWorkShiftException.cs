/*
 * A message-only exception; callers supply the whole text themselves.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class InvalidWorkShiftException : Exception
    {
        public InvalidWorkShiftException(string message) : base(message)
        {
        }
    }
}
