namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// The customers a quota bills: credit, invoice, points and receiving customer (Portal's names).
    /// </summary>
    public class CustQuota
    {
        public string custQuotaId { get; set; }

        public string creditCustId { get; set; }

        public string ivCustId { get; set; }

        public string pointCustId { get; set; }

        public string britetorIdOfPointCust { get; set; }

        public string toCustId { get; set; }
    }
}
