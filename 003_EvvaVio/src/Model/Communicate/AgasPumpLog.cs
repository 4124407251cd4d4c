namespace EvvaVio.Model.Communicate
{
    /// <summary>
    /// A pump log as forwarded to the central hub.
    /// </summary>
    public class AgasPumpLog
    {
    }
}
