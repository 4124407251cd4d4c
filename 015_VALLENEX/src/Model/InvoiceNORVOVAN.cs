/*
 * Defines the XML shape of an e-invoice request. InvsNORVOVAN is the root element <Invoices>, and
 * it wraps one InvNORVOVAN that pairs a key with an InvoiceNORVOVAN holding the buyer, product
 * lines and totals. XmlSerializer writes every value as text exactly as it is given, so numbers
 * and dates have to be formatted before they are assigned.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace VALLENEX.Model
{
    /// <summary>The e-invoices sent to the provider: &lt;Invoices&gt;&lt;Inv&gt;&lt;key/&gt;&lt;Invoice/&gt;&lt;/Inv&gt;&lt;/Invoices&gt;.</summary>
    [XmlRoot("Invoices")]
    public class InvsNORVOVAN
    {
        /// <summary>
        /// XmlSerializer needs this parameterless constructor to create the type.
        /// </summary>
        public InvsNORVOVAN() { }
        /// <summary>
        /// Inv is a single property rather than a list, so each document carries exactly one
        /// invoice.
        /// </summary>
        public InvsNORVOVAN(string key, InvoiceNORVOVAN invoice)
        {
            Inv = new InvNORVOVAN { key = key, Invoice = invoice };
        }
        public InvNORVOVAN Inv { get; set; }
    }

    public class InvNORVOVAN
    {
        /// <summary>
        /// The lower-case name is written unchanged as the &lt;key&gt; element because no attribute
        /// renames it.
        /// </summary>
        public string key { get; set; }
        public InvoiceNORVOVAN Invoice { get; set; }
    }

    /// <summary>One e-invoice: buyer, lines (&lt;Products&gt;&lt;Product&gt;) and totals.</summary>
    public class InvoiceNORVOVAN
    {
        public InvoiceNORVOVAN() { }
        /// <summary>
        /// Every parameter is a string and is assigned by position, so swapping two arguments at a
        /// call site compiles but fills the wrong elements. For example, invDate fills ArisingDate
        /// and compName fills ComName.
        /// </summary>
        public InvoiceNORVOVAN(string cusCode, string cusName, string buyer, string cusAddr, string cusPhone, string cusTaxCode, string payMethod,
            List<PrNORVOVAN> products, string total, string vatRate, string vatAmount, string amount, string amountInWords, string invDes,
            string invDate, string invType, string compName, string compAddr, string locationName, string docNo, string compParent,
            string docDate, string invFlag, string shift, string email, string locationCode, string batch, string idt, string vehicleNo,
            string qhnsCode, string businessLocation, string locationAddr)
        {
            CusCode = cusCode; CusName = cusName; Buyer = buyer; CusAddress = cusAddr; CusPhone = cusPhone; CusTaxCode = cusTaxCode;
            PaymentMethod = payMethod; Products = products; Total = total; VATRate = vatRate; VATAmount = vatAmount; Amount = amount;
            AmountInWords = amountInWords; InvDes = invDes; ArisingDate = invDate; InvType = invType; ComName = compName; ComAddress = compAddr;
            LocationName = locationName; DocNo = docNo; ComParent = compParent; DocDate = docDate; InvFlag = invFlag; Shift = shift;
            EmailDeliver = email; LocationCode = locationCode; Batch = batch; Idt = idt; VehicleNo = vehicleNo; QHNSCode = qhnsCode;
            BusinessLocation = businessLocation; LocationAddress = locationAddr;
        }

        public string CusCode { get; set; }
        public string CusName { get; set; }
        public string Buyer { get; set; }
        public string CusAddress { get; set; }
        public string CusPhone { get; set; }
        public string CusTaxCode { get; set; }
        public string PaymentMethod { get; set; }
        /// <summary>
        /// These attributes make the list serialize as &lt;Products&gt; with one &lt;Product&gt;
        /// per item. Without them, the element names would follow the property and class names.
        /// </summary>
        [XmlArray("Products"), XmlArrayItem("Product")]
        public List<PrNORVOVAN> Products { get; set; }
        /// <summary>
        /// Total, VATRate, VATAmount and Amount are plain text, so no rounding or culture
        /// formatting happens here.
        /// </summary>
        public string Total { get; set; }
        public string VATRate { get; set; }
        public string VATAmount { get; set; }
        public string Amount { get; set; }
        public string AmountInWords { get; set; }
        public string InvDes { get; set; }
        public string ArisingDate { get; set; }
        public string InvType { get; set; }
        public string ComName { get; set; }
        public string ComAddress { get; set; }
        public string LocationName { get; set; }
        public string DocNo { get; set; }
        public string ComParent { get; set; }
        public string DocDate { get; set; }
        public string InvFlag { get; set; }
        public string Shift { get; set; }
        public string EmailDeliver { get; set; }
        public string LocationCode { get; set; }
        public string Batch { get; set; }
        public string Idt { get; set; }
        public string VehicleNo { get; set; }
        public string QHNSCode { get; set; }
        public string BusinessLocation { get; set; }
        public string LocationAddress { get; set; }
    }
}
