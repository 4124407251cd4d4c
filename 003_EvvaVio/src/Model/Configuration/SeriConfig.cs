namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// An e-invoice series of the station.
    /// </summary>
    public class SeriConfig
    {
        public string Code { get; set; }

        public string Name { get; set; }
    }
}
