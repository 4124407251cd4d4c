/*
 * Client kinds; only Pos clients receive pushed pump-state broadcasts.
 */
namespace EvvaVio.Enums
{
    public enum ClientType
    {
        Pos,
        Zaltalio
    }
}
