/*
 * Plain configuration classes with public parameterless constructors and settable properties, so a
 * serializer or caller can fill them member by member. None of them checks or computes anything.
 * DbConfig is the root: it holds its own station and company identity strings, two groups of
 * provider, server, database and login strings under the E_ and A_ prefixes, numeric limits and
 * sync settings. It also nests an InvoiceCfg, which carries arrays of SubObject type/value pairs,
 * and a KTMConfig. Any nested object or array stays null until something assigns it, so readers
 * must check before dereferencing.
 */
namespace Common.Model
{
    /// <summary>
    /// A generic Type/Value string pair, used as the element type of InvoiceCfg's TCode and PayCard
    /// arrays.
    /// </summary>
    public class SubObject
    {
        public string Type { get; set; }
        public string Value { get; set; }

        public SubObject()
        { }
    }

    public class InvoiceCfg
    {
        public string EInvUrlCheck { get; set; }
        public string ZaltalioTrTab { get; set; }
        public SubObject[] TCode { get; set; }
        public SubObject[] PayCard { get; set; }

        public InvoiceCfg()
        { }
    }

    public partial class DbConfig
    {
        public string zaltalioServerIP { get; set; }
        public string zaltalioServerPort { get; set; }
        public string POSID { get; set; }
        public string POSC { get; set; }
        public string POSNAME { get; set; }
        public string POSADD { get; set; }
        public string COMI { get; set; }
        public string COMCODE { get; set; }
        public string COMNAME { get; set; }
        public string COMADD { get; set; }
        public string COMTAX { get; set; }
        public string E_PROVIDER { get; set; }
        public string E_SERVER { get; set; }
        public string E_DBNAME { get; set; }
        public string E_USERID { get; set; }
        public string E_PWD { get; set; }
        public string A_PROVIDER { get; set; }
        public string A_SERVER { get; set; }
        public string A_DBNAME { get; set; }
        public string A_USERID { get; set; }
        public string A_PWD { get; set; }
        public string A_CONNSTR { get; set; }
        public string A_HOSTIP { get; set; }
        public string A_PORT { get; set; }
        public string A_AUTHOR { get; set; }
        public string A_ESERIAL { get; set; }
        public string A_PSERIAL { get; set; }
        /// <summary>
        /// Each Min/Max pair is stored independently: nothing here keeps a minimum at or below its
        /// maximum, or rejects negative values.
        /// </summary>
        public decimal MinQty { get; set; }
        public decimal MaxQty { get; set; }
        public decimal MinAmt { get; set; }
        public decimal MaxAmt { get; set; }
        public decimal AmtMin2Print { get; set; }
        public int Start2Play { get; set; }
        public int ShowPlayPause { get; set; }
        public int ConfirmSS { get; set; }

        public int IsMembershipByPayment { get; set; }

        public string ZaltalioServerHttp { get; set; }
        public string ZaltalioSyncServerHttp { get; set; }
        public int SynchCheckRepeat_Seconds { get; set; }
        public long SynchMax_Records { get; set; }
        public InvoiceCfg InvoiceCfg { get; set; }
        public int SwitchWSTime { get; set; }

        public string connectionStringAgas { get; set; }
        public KTMConfig KTMConfig { get; set; }

        public DbConfig() { }
    }
}
