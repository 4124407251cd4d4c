/*
 * Tax search kinds; the single member is numbered 1, not 0.
 */
namespace EvvaVio.Enums
{
    public enum SearchTaxType
    {
        QHNS = 1
    }
}
