/*
 * Holds one sale document line as flat properties with no logic. Every property is a string except
 * D, which is a long, so callers must turn numbers into text themselves before they fill the rest.
 */
namespace EvvaVio.Model.Transaction
{
    /// <summary>
    /// The line of a sale document (T2011) that is sent to ESC, as text.
    /// </summary>
    public class EscData
    {
        public string I { get; set; }

        public string TT { get; set; }

        public string T { get; set; }

        public long D { get; set; }

        public string N { get; set; }

        public string SysD { get; set; }

        public string SysV { get; set; }

        public string RefI { get; set; }

        public string CArea { get; set; }

        public string waterID { get; set; }

        public string Cust { get; set; }

        public string dstId { get; set; }

        /// <summary>
        /// I1 through I10 are ten plain string slots of the same shape.
        /// </summary>
        public string I1 { get; set; }

        public string I2 { get; set; }

        public string I3 { get; set; }

        public string I4 { get; set; }

        public string I5 { get; set; }

        public string I6 { get; set; }

        public string I7 { get; set; }

        public string I8 { get; set; }

        public string I9 { get; set; }

        public string I10 { get; set; }

        /// <summary>
        /// Amt and DispAmt are text as well, so their precision and decimal separator depend on how
        /// the caller writes them.
        /// </summary>
        public string Amt { get; set; }

        public string DispAmt { get; set; }
    }
}
