/*
 * Receipt export outcomes with explicit values 0 to 3, None first.
 */
namespace EvvaVio.Enums
{
    public enum ReceiptExportEnums
    {
        None = 0,
        Error = 1,
        Success = 2,
        Hold = 3
    }
}
