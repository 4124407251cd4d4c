/*
 * Holds one terminal's client id, merchant and terminal identifiers, and the POS, printer and
 * bank-server address strings, with no logic.
 */
using System;

namespace Common.Model
{
    public class OPTConfig
    {
        public Int32 ClientId { get; set; }
        public string MerchantId { get; set; }
        public string TerminalId { get; set; }
        public string POSIP { get; set; }
        public string PRINTIP { get; set; }
        public string BANKSVR { get; set; }

        public OPTConfig() { }
    }
}
