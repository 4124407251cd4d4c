/*
 * Holds the settings, connection state and SQL templates used to issue electronic invoices for one
 * point of sale and one batch. The constructor resolves the POS and work-shift codes to ids
 * through Utils.getIdByC, binds a Recordset to the given ADODB connection and writes a header into
 * the caller's log. It then stores the batch and table values and calls readConfigEINVVNPT. Both
 * query templates carry bracketed placeholders such as [=POS], [=B] and [=DBYEAR], which must be
 * replaced before the text is run. One template picks the invoice pattern and series in effect on
 * a date; the other builds the invoice lines of a batch.
 */
using System;
using System.Linq;
using System.Text;
using ADODB;
using VALLENEX.Utilities;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        /// <summary>
        /// Holds the id that Utils.getIdByC returned for the POS code passed to the constructor,
        /// not the code itself.
        /// </summary>
        public string POS;
        public string COMPANY;
        /// <summary>
        /// Set from the first three characters of the POS code, or empty when that code has three
        /// characters or fewer.
        /// </summary>
        public string COMPANYC;
        /// <summary>
        /// Holds the resolved work-shift id, looked up from the part of the shift text before the
        /// first dash.
        /// </summary>
        public string WSHIFT;
        private Recordset recordset = null;
        /// <summary>
        /// Read-only alias for the recordset field, which the constructor binds to the caller's
        /// connection.
        /// </summary>
        private Recordset RS => recordset;
        /// <summary>
        /// Read-only alias for Batch, so both names always give the same value.
        /// </summary>
        private string B => Batch;
        private int einvLength;
        private string einvPattern;
        private string einvSeri;
        private string einvExSeri;
        private string einvExTT;
        private string einvExPattern;
        private string CurrInvPattern;
        private string CurrInvSeri;
        private Exception exception;
        public string einv_uchk;
        public string Batch;
        public string TTab;
        private EinvVersion EInvVer;
        /// <summary>
        /// Returns the series for [=POS] and [=TT] in effect on [=TRDATE]. A row's effective date
        /// is the later of the two EffDate columns; a null ES.EffDate falls back to ESM.EffDate.
        /// For example, with effective dates 100 and 200 and TRDATE 150, MD keeps 100 and only the
        /// rows dated 100 come back. Extension and backup series are left-joined, so their columns
        /// may be null. Only series groups with Status 0 are read. If several rows share the latest
        /// date, all of them are returned.
        /// </summary>
        private const string sqlSeriTmp = "With SR As (" +
                                "     Select IM.N As Pattern, IM.C As Seri, IM.I As SeriId," +
                                "     ExtIM.N As ExtPattern, ExtIM.C As ExtSeri, ExtIM.I As ExtSeriId," +
                                "     BkpIM.N As BkpPattern, BkpIM.C As BkpSeri, BkpIM.I As BkpSeriId," +
                                "     ES.POS, ES.TT, ESG.I As SeriGrpId," +
                                "     Case When ES.EffDate IS NOT NULL And ES.EffDate > ESM.EffDate Then ES.EffDate Else ESM.EffDate End As EffDate" +
                                "     From EInvSeriMaster ESM " +
                                    "     Inner Join InvMaster IM On ESM.Seri=IM.I" +
                                    "     Left Join InvMaster ExtIM On ESM.ExtSeri=ExtIM.I" +
                                    "     Left Join InvMaster BkpIM On ESM.BkpSeri=BkpIM.I" +
                                    "     Inner Join EInvSeriGrp ESG On ESG.I=ESM.SeriGrp" +
                                    "     Inner Join EInvSeri_Remake ES On ESG.I=ES.SeriGrp" +
                                    "     Where ESG.Status=0 And ES.POS=[=POS] " +
                                " ), " +
                                " MD As (" +
                                "	Select POS, TT, Max(EffDate) As EffDate" +
                                "	From SR" +
                                "	Where EffDate <= [=TRDATE]" +
                                "	Group By POS, TT" +
                                ") Select Pattern, Seri, SeriId, ExtPattern, ExtSeri, ExtSeriId, BkpPattern, BkpSeri, BkpSeriId, SeriGrpId From SR Inner Join MD On SR.POS=MD.POS And SR.TT=MD.TT And SR.EffDate=MD.EffDate Where SR.TT=[=TT]";

        /// <summary>
        /// S0 takes the batch header from ET=3 rows. InvDate rounds i2 down to a day boundary, so
        /// 90061 becomes 86400. The output date adds TR.D%86400 to that: with D=176400 the time
        /// part is 3600, giving 90000. PayMethod uses the i4 code, or the T code when i4 is null.
        /// The first branch lists items with VAT = Round(price*rate*Dispamt/i7, 0) and a net amount
        /// of Dispamt minus that VAT. The second branch flips negative-direction 413 rows to
        /// positive with Dir and tags them STT 2, so the Order By puts them after the item rows.
        /// </summary>
        private const string SqlEInv = "With S0 as ( " +
            "Select I As InvKey, B, cast((i2 - i2%86400) as int) As InvDate, i13, i14, i15, i16, " +
            "i17 As Email, Remarks, i18, " +
            "Case When i4 Is Null Then " +
            "Case When T='406' Then N'Thẻ' " +
            "When T='411' Then N'TM/CK' " +
            "When T='416' Then N'TM/CK/Thẻ' " +
            "When T='IV1' Or T='IV2' Then N'Chuyển khoản' " +
            "Else N'TM/CK' " +
            "End " +
            "When i4=1 Then N'TM/CK' " +
            "When i4=2 Then N'Chuyển khoản' " +
            "When i4=3 Then N'Sec' " +
            "When i4=4 Then N'Thẻ' " +
            "When i4=5 Then N'PTT' " +
            "When i4=6 Then N'TM/CK/Thẻ' " +
            "When i4=9 Then N'Khác' " +
            "Else N'N/A' " +
            "End As PayMethod " +
            "From T[=DBYEAR] Where ET=3 And COALESCE(U4,-9)<>22 And ((T <> 'KM01' And Fin=1) Or 1=1) And B=[=B] " +
            "), S1 as ( " +
            "Select B, i11 As VehicleNo, Cast(i16 As Varchar(20)) As SoDT," +
            "i9 As CustType, i17 As CCCD, i10 As NhanDang " +
            "From T[=DBYEAR] Where E=7201 And B = [=B] " +
            ") Select InvKey, TR.B, TR.T, TR.WShift, " +
            "C0.I As CusCode, C0.EinvCustCode, C1.I As MDCusCode, " +
            "Coalesce(S0.i13, C0.N, '') As CusName, Coalesce(S0.i16, '') As Buyer, S1.VehicleNo, " +
            "Coalesce(S0.i15, C0.Address) As CusAddr, Coalesce(S1.SoDT, C0.tel, '') As CusPhone, Coalesce(S0.i14, C0.TaxCode) As CusTaxCode, " +
            "S0.i18 As QHNSCode, " +
            "P0.C As PCode, P0.N As PName, UoM.N As PUnit, " +
            "Sum(TR.i6) As PQty, (TR.i1+TR.i4) As PPrice, " +
            "Sum(Round((TR.i1+TR.i4)*(Case When TR.i3 <= 0 Then 0 Else TR.i3 End)*TR.Dispamt/TR.i7, 0)) As PVATAmount, " +
            "Sum(TR.Dispamt-Round((TR.i1+TR.i4)*(Case When TR.i3 <= 0 Then 0 Else TR.i3 End)*TR.Dispamt/TR.i7, 0)) As PTotal, Sum(TR.Dispamt) As PAmount, " +
            "Case When (PriGrp.C='90' And TR.i3=0) Or (PriGrp1.C='90' And TR.i3=0) Then -1 Else Case When PriGrp.C='91' Then 0 Else (Case When TR.i3 <= 0 Then TR.i3 Else TR.i3*100 End) End End As PVAT, " +
            "S0.InvDate + (TR.D%86400) As InvDate, TR.D As DocDate, TR.B As DocNo,  " +
            "PayMethod, Coalesce(Email, C0.Nationality, '') As Email, S0.Remarks, " +
            "1 As STT, 0 As isSum, 1 As PType, TR.N, " +
            "S1.CustType, S1.CCCD, S1.NhanDang " +
            "From T[=DBYEAR] TR " +

            "Inner Join S0 On TR.B=S0.B " +
            "Left Join S1 On TR.B = S1.B " +

            "Left Join Customer C0 On C0.I=TR.SrcID " +
            "Left Join MD.Customer C1 On C1.I=TR.SrcID " +
            "Left Join v_P P0 On P0.I=TR.WaterID " +
            "Left Join MD.UoM On UoM.I=P0.UoM " +
            "Left Join ( " +
            "Select Distinct TR.B, Case When PricingGroup.C Not In ('90', '91') Then '-1' Else PricingGroup.C End As C " +
            "From T[=DBYEAR] TR " +
            "Inner Join TPrice On TR.I8=TPrice.I " +
            "Inner Join MD.PricingGroup On TPrice.srcID=PricingGroup.I " +
            "Where TR.ET=1 And TR.Fin=1 And TR.B=[=B] " +
            "Group By TR.B, PricingGroup.C " +
            ") PriGrp On TR.B=PriGrp.B " +
            "Left Join ( " +
            "Select Distinct TR.B, Case When Customer.PRICINGGRP<>90 Then '-1' Else '90' End As C " +
            "From T[=DBYEAR] TR " +
            "Inner Join Customer On TR.SRCID=Customer.I " +
            "Where TR.ET=1 And TR.B=[=B] " +
            "Group By TR.B, Customer.PRICINGGRP " +
            ") PriGrp1 On TR.B=PriGrp1.B " +
            "Where TR.ET=1 And TR.Dir>0 And TR.T Not In ('D1', 'D10', 'CK1') " +
            "Group By TR.B, PriGrp.C, PriGrp1.C, TR.D, InvKey, TR.T, TR.WShift, C0.I, C0.EinvCustCode, C1.I, S0.InvDate, S0.i13, C0.N, S0.i16, S1.VehicleNo, " +
            "S0.i15, C0.Address, SoDT, C0.tel, S0.i14, C0.TaxCode, S0.i18, P0.C, P0.N, UoM.N, TR.i1+TR.i4, TR.i3, PayMethod, " +
            "Email, C0.Nationality, S0.Remarks, TR.N, " +
            "S1.CustType, S1.CCCD, S1.NhanDang " +
            "Union All " +
            "Select InvKey, TR.B, TR.T, TR.WShift, " +
            "C0.I As CusCode, C0.EinvCustCode, C1.I As MDCusCode, " +
            "Coalesce(S0.i13, C0.N, '') As CusName, Coalesce(S0.i16, '') As Buyer, S1.VehicleNo, " +
            "Coalesce(S0.i15, C0.Address) As CusAddr, Coalesce(S1.SoDT, C0.tel, '') As CusPhone, Coalesce(S0.i14, C0.TaxCode) As CusTaxCode, " +
            "S0.i18 As QHNSCode, " +
            "P0.C As PCode, TR.I11 As PName, '' As PUnit, 0 As PQty, 0 As PPrice, " +
            "Sum(TR.Dir * (TR.Dispamt-TR.Amt)) As PVATAmount, " +
            "Sum(TR.Dir * TR.Amt) As PTotal, " +
            "Sum(TR.Dir * TR.Dispamt) As PAmount, " +
            "Case When TR.i3 = -1 Then -1 Else TR.i3 * 100 End As PVAT, " +
            "S0.InvDate + (TR.D%86400) As InvDate, TR.D As DocDate, TR.B As DocNo,  " +
            "PayMethod, Coalesce(Email, C0.Nationality, '') As Email, S0.Remarks, " +
            "2 As STT, 2 As isSum, 1 As PType, TR.N, " +
            "S1.CustType, S1.CCCD, S1.NhanDang " +
            "From T[=DBYEAR] TR " +

            "Inner Join S0 On TR.B = S0.B " +
            "Left Join S1 On TR.B = S1.B " +

            "Left Join Customer C0 On C0.I = TR.SrcID " +
            "Left Join MD.Customer C1 On C1.I = TR.SrcID " +
            "Left Join BOS.AY P0 On P0.C = TR.WaterClass " +
            "Where TR.E = '413' And TR.Dir < 0 And TR.T In ('416', '411') And TR.B = [=B] " +
            "Group By TR.B, TR.D, InvKey, TR.T, TR.WShift, C0.I, C0.EinvCustCode, C1.I, S0.InvDate, S0.i13, C0.N, S0.i16, S1.VehicleNo, " +
            "S0.i15, C0.Address, SoDT, C0.tel, S0.i14, C0.TaxCode, S0.i18, P0.C, P0.N, TR.i1+TR.i4, TR.i3, PayMethod, " +
            "Email, C0.Nationality, S0.Remarks, TR.N, " +
            "S1.CustType, S1.CCCD, S1.NhanDang,TR.i11 " +
            "Order By STT, B";

        /// <summary>
        /// Public signing and credential values. They start empty and are assigned by the caller or
        /// by the configuration read.
        /// </summary>
        public string eSign = "";
        public string acctN = "";
        public string acctP = "";
        public string usrN = "";
        public string usrP = "";

        /// <summary>
        /// Service endpoints. They start empty.
        /// </summary>
        public string endPointPublish = "";
        public string endPointCheck = "";
        public string endPointCancel = "";
        public string urlGetMCCQThueByFkeys = "";
        public string urllistInvByCusFkey = "";

        public string posC = "";
        public string posName = "";
        public string posAddr = "";

        public string CompName = "";
        public string CompAddr = "";
        
        public string BusinessLocationCode = "";
        public string CompParent = "";
        public string SysU = "";

        /// <summary>
        /// Default values. The constructor does not change them.
        /// </summary>
        private int timeOut = 3000;
        private int timeCnt = 3;

        private string xmlns = "http://tempuri.org/";

        /// <summary>
        /// Series ids start at -1 and the series text starts empty, so a value set from a query
        /// result can be told apart from the default.
        /// </summary>
        private long InvSeriId = -1;
        private string ExtPattern = "";
        private string ExtSeri = "";
        private long ExtSeriId = -1;
        private string BkpPattern = "";
        private string BkpSeri = "";
        private long BkpSeriId = -1;
        private long SeriGrpId = -1;

        public string EINVService = "NORVOVAN";

        /// <summary>
        /// Operation names kept as plain strings.
        /// </summary>
        private string createFunc = "ImportAndPublishInv";
        private string checkInvFunc = "listInvByCusFkey";
        private string cancelFunc = "cancelInv";

        /// <summary>
        /// The POS parameter hides the POS field inside this constructor, so COMPANYC is taken from
        /// the code passed in, not from the resolved id. The order matters: the lookups and the
        /// Recordset use conn, and Batch and TTab are stored before readConfigEINVVNPT runs.
        /// </summary>
        public ServiceEINVVNPT(string U, string POS, string WSHIFT, Connection conn, StringBuilder sbLog, string batch, string tTab)
        {
            this.SysU = U;
            this.POS = Utils.getIdByC("POS", POS, conn);
            // For example, "ABC01" gives "ABC", while "ABC" gives an empty string.
            COMPANYC = POS.Length > 3 ? POS.Substring(0, 3) : "";
            if (WSHIFT != null)
            {
                // "01-Day" becomes "01". Text with no dash is kept whole, and null is passed to
                // the lookup as it is.
                WSHIFT = WSHIFT.Split('-')[0];
            }
            this.WSHIFT = Utils.getIdByC("WShift", WSHIFT, conn);
           
            recordset = new Recordset();
            recordset.ActiveConnection = conn;

            // Appends a section header to the shared log, which starts after two blank lines.
            sbLog.Append("\r\n\r\nTạo HĐĐT\r\n");

            Batch = batch;
            TTab = tTab;
            readConfigEINVVNPT(sbLog);

        }

        /// <summary>
        /// Only clears the field reference; the recordset is not closed here.
        /// </summary>
        ~ServiceEINVVNPT()
        {
            recordset = null;
        }
    }
}
