/*
 * Builds the XML parameter fragment for a check request. The key, the date range and the user
 * credentials are serialized under a Check root, which is then cut away to leave only the child
 * elements. Values go through the serializer's normal escaping, with no CDATA handling.
 */
using System;
using System.Text;
using System.Xml.Serialization;
using System.Xml;
using System.IO;
using System.Web;

namespace VALLENEX.Model
{
    [XmlRoot("Check")]
    public class xmlCheckInvNORVOVAN
    {
        public xmlCheckInvNORVOVAN()
        {
            
        }
        public xmlCheckInvNORVOVAN(string key, string userName, string userPass) {
            this.key = key;
            // fromDate and toDate start as "" rather than null, so the serializer still writes
            // them as empty elements instead of omitting them.
            this.fromDate = "";
            this.toDate = "";
            this.userName = userName;
            this.userPass = userPass;
        }
        public string key { set; get; }        
        public string fromDate { set; get; }
        public string toDate { set; get; }
        public string userName { set; get; }
        public string userPass { set; get; }        

        //Convert to xmlstring
        public string getCheckParams()
        {
            StringBuilder strXmlInv = new StringBuilder();
            
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = Encoding.UTF8;
            xmlWriterSettings.OmitXmlDeclaration = true;
            xmlWriterSettings.NewLineOnAttributes = true;
            xmlWriterSettings.Indent = true;

            using (XmlWriter w = XmlWriter.Create(strXmlInv, xmlWriterSettings))
            {
                System.Xml.Serialization.XmlSerializer xsSubmit = new System.Xml.Serialization.XmlSerializer(typeof(xmlCheckInvNORVOVAN));

                xsSubmit.Serialize(w, this, new System.Xml.Serialization.XmlSerializerNamespaces(new[] { XmlQualifiedName.Empty }));
            }
            // These replacements match the \r\n that indented output places after the opening tag
            // and before the closing one. With any other newline sequence the root tags would stay
            // in the result.
            string xmlInv = strXmlInv.ToString().Replace("<Check>\r\n", "").Replace("\r\n</Check>", "");
            return xmlInv;
        }

    }


}
