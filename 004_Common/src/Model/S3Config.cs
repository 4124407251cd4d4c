/*
 * Per-pump settings: pump and product identifiers, product labels and colour, and integer station,
 * job, layout, size and status values. The class has no constructor and no logic, so every member
 * starts at null or zero until assigned.
 */
using System;

namespace Common.Model
{
    public class S3Config
    {
        public long TDHID { get; set; }
        public string PumpSeri { get; set; }
        public string PumpDispTitle { get; set; }
        public long productId { get; set; }
        public string productName { get; set; }
        public string productFullName { get; set; }
        public string color { get; set; }
        public string DefaultPaid { get; set; }

        public int StationNo {get; set;}
        public int JobLines { get; set; }
        public int JobInserts { get; set; }
        public int colspan1 { get; set; }
        public int rowspan1 { get; set; }
        public Int32 DispHeight { get; set; }
        public Int32 DispWidth { get; set; }
        public Int32 pumpfontsize { get; set; }
        public Int32 RenderNumber { get; set; }
        public Int32 DispKind { get; set; }
        public Int32 RenderKind { get; set; }
        public Int32 Disprow { get; set; }
        public Int32 Dispcol { get; set; }
        public Int32 enableStatus { get; set; }
        public Int32 playStatus { get; set; }
    }
}
