/*
 * A parameterless exception whose fixed message is set in its constructor.
 */
using System;

namespace EvvaVio.Exceptions
{
    public class InvalidCustomerToPosException : Exception
    {
        public InvalidCustomerToPosException() : base("Khách hàng không có hợp đồng tại cửa hàng")
        {
        }
    }
}
