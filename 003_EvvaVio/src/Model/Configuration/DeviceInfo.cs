namespace EvvaVio.Model.Configuration
{
    /// <summary>
    /// A client device as the token check returns it and AccessDevice stores it.
    /// </summary>
    public class DeviceInfo
    {
        public string UserId { get; set; }

        public string DeviceId { get; set; }

        public string DeviceModel { get; set; }

        public string UserAgent { get; set; }

        public string DeviceToken { get; set; }
    }
}
