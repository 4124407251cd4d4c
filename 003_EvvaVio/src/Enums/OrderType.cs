/*
 * Order kinds: goods or fuel, with GoodsOrder as the default.
 */
namespace EvvaVio.Enums
{
    public enum OrderType
    {
        GoodsOrder,
        FuelOrder
    }
}
