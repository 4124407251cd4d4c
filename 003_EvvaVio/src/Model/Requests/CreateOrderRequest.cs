using System.Collections.Generic;
using EvvaVio.Enums;
using EvvaVio.Model.Transaction;

namespace EvvaVio.Model.Requests
{
    /// <summary>
    /// A new order: goods (Products) or fuel (PresetRequest on the client's pump).
    /// </summary>
    public class CreateOrderRequest
    {
        public OrderType OrderType { get; set; }

        public PaymentType PaymentType { get; set; }

        public PresetRequest PresetRequest { get; set; }

        public List<Product> Products { get; set; }
    }
}
