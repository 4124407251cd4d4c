namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// The station settings the KTM configuration server returns for the station's serials.
    /// </summary>
    public class StationConfig
    {
        public string IpKtms { get; set; }

        public string AgasDbConnection { get; set; }

        public string StationId { get; set; }

        public string StationCode { get; set; }

        public string StationName { get; set; }

        public string CompanyCode { get; set; }

        public string Username { get; set; }

        public string Password { get; set; }
    }
}
