/*
 * Builds the XML parameter fragment for a cancel request. The constructor stores the credentials,
 * fkey and a CDATA-wrapped note. getCancelParams serializes the object under a Cancel root and
 * then strips that root, so only the child elements remain. The note passes through serialization
 * as a random marker and is spliced back afterwards, so its CDATA markup reaches the output
 * unescaped.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Web;

namespace VALLENEX.Model
{
    [XmlRoot("Cancel")]
    public class xmlCancelInvNORVOVAN
    {
        public xmlCancelInvNORVOVAN()
        {
        }
        public xmlCancelInvNORVOVAN(string account, string aCpass, string fkey, string userName, string userPass, string noteHuy)
        {
            Account = account;
            ACpass = aCpass;
            this.fkey = fkey;
            this.userName = userName;
            this.userPass = userPass;
            // Any "]]>" in the note is split so it cannot close the section early: "a]]>b" becomes
            // "<![CDATA[a]]]]><![CDATA[>b]]>". A null note yields "<![CDATA[]]>", not null.
            this.noteHuy = "<![CDATA[" + escapeCData(noteHuy) + "]]>";
        }

        private static string escapeCData(string s)
        {
            return s == null ? s : s.Replace("]]>", "]]]]><![CDATA[>");
        }

        public string Account { get; set; }
        public string ACpass { get; set; }
        public string fkey { get; set; }
        public string userName { get; set; }
        public string userPass { get; set; }
        public string noteHuy { get; set; }
        //Convert to xmlstring
        public string getCancelParams()
        {
            StringBuilder strXmlInv = new StringBuilder();

            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Encoding = Encoding.UTF8;
            xmlWriterSettings.OmitXmlDeclaration = true;
            xmlWriterSettings.NewLineOnAttributes = true;
            xmlWriterSettings.Indent = true;

            string note = this.noteHuy;
            // The serializer would turn the CDATA brackets into entities, so the note is first
            // swapped for a 32-hex-digit GUID and then restored by text replacement. The finally
            // block puts the property back even if serialization throws. A null note stays null,
            // so its element is omitted.
            string marker = Guid.NewGuid().ToString("N");
            this.noteHuy = note == null ? null : marker;
            try
            {
                using (XmlWriter w = XmlWriter.Create(strXmlInv, xmlWriterSettings))
                {
                    System.Xml.Serialization.XmlSerializer xsSubmit = new System.Xml.Serialization.XmlSerializer(typeof(xmlCancelInvNORVOVAN));

                    xsSubmit.Serialize(w, this, new System.Xml.Serialization.XmlSerializerNamespaces(new[] { XmlQualifiedName.Empty }));
                }
            }
            finally
            {
                this.noteHuy = note;
            }
            // Stripping "<Cancel>\r\n" and "\r\n</Cancel>" relies on the \r\n line break that
            // indented output uses by default. The remaining child elements keep their two-space
            // indentation.
            string xmlInv = strXmlInv.ToString().Replace("<Cancel>\r\n", "").Replace("\r\n</Cancel>", "").Replace(marker, note ?? "");
            return xmlInv;
        }

    }
}
