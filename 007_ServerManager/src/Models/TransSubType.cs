namespace ServerManager.Models
{
    /// <summary>
    /// The loyalty service's payment sub-type of a payment kind (PayLog.T: 1 cash, 2 card, ... as 014 PayLogRepository.TransType).
    /// </summary>
    public static class TransSubType
    {
        /// <summary>
        /// 100 + the kind, e.g. "1" gives "101", "22" gives "122"; "" when tranType is not a kind.
        /// </summary>
        public static string GetTransSubType(string tranType)
        {
            return int.TryParse(tranType, out int kind) && kind > 0 && kind < 100 ? (100 + kind).ToString() : "";
        }
    }
}
