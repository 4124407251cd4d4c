/*
 * Builds the XML parameter fragment for a create request and defines PrNORVOVAN, a product line
 * whose fields are all strings. The constructor serializes the given InvsNORVOVAN, HTML-decodes
 * the text and stores it in xmlInvData wrapped in a CDATA section. getCreateParams then serializes
 * the whole object under a Create root and strips the root tags. During that step it swaps
 * xmlInvData for a marker so the invoice markup is not escaped. The invoice text appears in the
 * output only if the full constructor ran or xmlInvData was set first.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Web;

namespace VALLENEX.Model
{
    [XmlRoot("Create")]
    public class xmlCreateInvNORVOVAN
    {
        public xmlCreateInvNORVOVAN()
        {
        }
        public xmlCreateInvNORVOVAN(string account, string aCpass, InvsNORVOVAN invsNORVOVAN, string username, string password, string pattern, string serial, string convert)
        {
            Account = account;
            ACpass = aCpass;
            //Convert invoicesNORVOVAN to xmlInvData            

            StringBuilder strXmlInv = new StringBuilder();

            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = Encoding.UTF8;
            xmlWriterSettings.OmitXmlDeclaration = true;
            xmlWriterSettings.NewLineOnAttributes = true;
            xmlWriterSettings.Indent = true;

            using (XmlWriter w = XmlWriter.Create(strXmlInv, xmlWriterSettings))
            {
                System.Xml.Serialization.XmlSerializer xsSubmit = new System.Xml.Serialization.XmlSerializer(typeof(InvsNORVOVAN));

                xsSubmit.Serialize(w, invsNORVOVAN, new System.Xml.Serialization.XmlSerializerNamespaces(new[] { XmlQualifiedName.Empty }));
            }
            // HtmlDecode turns the entities that the serializer wrote, such as &lt;, &gt; and
            // &amp;, back into raw characters. As a result, the invoice XML sits inside the CDATA
            // section as literal markup.
            this.xmlInvData = "<![CDATA[" + HttpUtility.HtmlDecode(strXmlInv.ToString()) + "]]>";
            this.username = username;
            this.password = password;
            this.pattern = pattern;
            this.serial = serial;
            this.convert = convert;
        }

        public string Account { get; set; }
        public string ACpass { get; set; }
        public string xmlInvData { get; set; }
        public string username { get; set; }
        public string password { get; set; }
        public string pattern { get; set; }
        public string serial { get; set; }
        public string convert { get; set; }

        //Convert to xmlstring
        public string getCreateParams()
        {
            StringBuilder strXmlInv = new StringBuilder();

            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = Encoding.UTF8;
            xmlWriterSettings.OmitXmlDeclaration = true;
            xmlWriterSettings.NewLineOnAttributes = true;
            xmlWriterSettings.Indent = true;
            // NewLineChars is pinned to \r\n because the Replace calls below strip the root tags
            // by matching exactly that sequence.
            xmlWriterSettings.NewLineChars = "\r\n";

            string invData = this.xmlInvData;
            // The serializer sees only a GUID in place of the invoice data, and the finally block
            // restores xmlInvData even on failure. The marker is then replaced with the raw CDATA
            // text. A null xmlInvData stays null, so its element is omitted and the final Replace
            // finds nothing to substitute.
            string marker = Guid.NewGuid().ToString("N");
            this.xmlInvData = invData == null ? null : marker;
            try
            {
                using (XmlWriter w = XmlWriter.Create(strXmlInv, xmlWriterSettings))
                {
                    System.Xml.Serialization.XmlSerializer xsSubmit = new System.Xml.Serialization.XmlSerializer(typeof(xmlCreateInvNORVOVAN));

                    xsSubmit.Serialize(w, this, new System.Xml.Serialization.XmlSerializerNamespaces(new[] { XmlQualifiedName.Empty }));
                }
            }
            finally
            {
                this.xmlInvData = invData;
            }
            string xmlInv = strXmlInv.ToString().Replace("<Create>\r\n","").Replace("\r\n</Create>","").Replace(marker, invData ?? "");
            return xmlInv;
        }

    }
    public class PrNORVOVAN
    {
        public PrNORVOVAN()
        {
        }
        public PrNORVOVAN(string code, string prodName, string prodUnit, string prodQuantity, string prodPrice, string amount, string isSum, string pType, string pVat, string total, string vatAmount)
        {
            // Code, ProdName and ProdUnit pass through cdData and so carry CDATA markup, while the
            // quantity, price and amount strings are stored as given. pType is kept in Extra1, and
            // Remark is left unset.
            Code = cdData(code);
            ProdName = cdData(prodName);
            ProdUnit = cdData(prodUnit);
            ProdQuantity = prodQuantity;
            ProdPrice = prodPrice;
            VATRate = pVat;
            Total = total;
            VATAmount = vatAmount;
            Amount = amount;
            IsSum = isSum;
            Extra1 = pType;
        }

        public string Code { get; set; }
        public string ProdName { get; set; }
        public string ProdUnit { get; set; }
        public string ProdQuantity { get; set; }
        public string ProdPrice { get; set; }
        public string Remark { get; set; }
        public string VATRate { get; set; }
        public string Total { get; set; }
        public string VATAmount { get; set; }
        public string Amount { get; set; }
        public string IsSum { get; set; }
        public string Extra1 { get; set; }
        public string cdData(string s)
        {
            return "<![CDATA[" + escapeCData(escapeCData(s)) + "]]]]><![CDATA[>";
        }

        /// <summary>
        /// Splits each "]]&gt;" into "]]" and "&gt;" across two CDATA sections; a null input is
        /// returned as null.
        /// </summary>
        private static string escapeCData(string s)
        {
            return s == null ? s : s.Replace("]]>", "]]]]><![CDATA[>");
        }

    }
}
