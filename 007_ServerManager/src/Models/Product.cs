namespace ServerManager.Models
{
    /// <summary>
    /// A product line of a loyalty payment (014 PLXID's).
    /// </summary>
    public class Product : PLXID.Product
    {
    }
}
