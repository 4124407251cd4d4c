/*
 * A message-only exception with no data beyond the text given.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class UnsupportedConvertHttpContentException : Exception
    {
        public UnsupportedConvertHttpContentException(string message) : base(message)
        {
        }
    }
}
