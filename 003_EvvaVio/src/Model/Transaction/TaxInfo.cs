namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// The buyer on an e-invoice: tax number (and QHNS code), names, addresses and contacts.
    /// </summary>
    public class TaxInfo
    {
        public string TaxNumber { get; set; }

        public string Name { get; set; }

        public string OrgName { get; set; }

        public string Address { get; set; }

        public string InvoiceAddress { get; set; }

        public string EmailAddress { get; set; }

        public string Phone { get; set; }

        public string OrgPhone { get; set; }

        public string Qhns { get; set; }

        public long CustomerId { get; set; }

        public long SysD { get; set; }
    }
}
