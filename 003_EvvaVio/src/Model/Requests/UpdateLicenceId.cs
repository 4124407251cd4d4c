/*
 * Carries a licence id and a transaction id, both as strings.
 */
namespace EvvaVio.Model.Requests
{
    public class UpdateLicenceId
    {
        public string LicenceId { get; set; }

        public string TxnId { get; set; }
    }
}
