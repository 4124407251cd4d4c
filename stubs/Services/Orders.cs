// Stand-in for the payment backend's order service (003 TransactionService.GetOrderInfo at GET_ORDER_URL,
// PumpMediator.NotifyOrderTransaction at NOTIFY_ORDER_URL), routes of the services stand-in; 007's App.config
// points those settings at /order and /order/notify here. Orders are its own state (Held, by order code),
// filled by a test or a run.
// - GET /order?orderCode=: {"code":"00","message","data"} with the order held under that code; an unknown
//   code {"code":"01","message","data":null}.
// - PUT /order/notify/{orderCode}?paymentStatus=: sets the order's paymentStatus and answers "00" with it;
//   an unknown code "01".
using System.Collections.Concurrent;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class Orders
    {
        /// <summary>The orders by order code, JSON as the service gives them.</summary>
        public static readonly ConcurrentDictionary<string, JObject> Held = new ConcurrentDictionary<string, JObject>();

        [Route("GET", "/order")]
        public static Reply GetOrder(Request r) => Answer(r.Query("orderCode"), null);

        [Route("PUT", "/order/notify/*")]
        public static Reply Notify(Request r) => Answer(r.Path.Substring(r.Path.LastIndexOf('/') + 1), r.Query("paymentStatus"));

        private static Reply Answer(string code, string paymentStatus)
        {
            if (code == null || !Held.TryGetValue(code, out JObject order))
                return Reply.Json(new JObject { ["code"] = "01", ["message"] = "Không tìm thấy đơn hàng " + code, ["data"] = null }.ToString());
            lock (order)
            {
                if (paymentStatus != null) order["paymentStatus"] = int.Parse(paymentStatus);
                return Reply.Json(new JObject { ["code"] = "00", ["message"] = "Success", ["data"] = order.DeepClone() }.ToString());
            }
        }
    }
}
