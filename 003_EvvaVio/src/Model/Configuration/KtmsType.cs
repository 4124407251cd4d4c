namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// The station's system, as the KTM_SYSTEM setting holds it.
    /// </summary>
    public enum KtmsType
    {
        RetailOil = 2,
        TrueUp = 3
    }
}
