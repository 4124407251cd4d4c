// Stand-in for the e-invoice provider's SOAP 1.1 web service (015 ServiceEINVVNPT), one endpoint
// /einvoice/service.asmx for both operations it calls:
// - ImportAndPublishInv(Account, ACpass, xmlInvData, username, password, pattern, serial, convert):
//   issues the next number of the seller's pattern and serial to the invoice key (fkey) in
//   xmlInvData and answers "OK:pattern;serial-fkey_number_ddMMyyyy"; a key it has already issued
//   answers "ERR:5"; missing credentials "ERR:1"; no key "ERR:3".
// - listInvByCusFkey(key, userName, userPass): the issued invoice as HTML-encoded XML
//   (invNum, serial, pattern, publishDate, StatusTax), "ERR:6" for an unknown key.
// Issued invoices are the service's own data, per seller (username).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml;

namespace ServicesStandIn
{
    public static class EInvoice
    {
        public sealed class Issued
        {
            public string Seller, Key, Pattern, Serial, Date;
            public int Number;
        }

        public static readonly List<Issued> Invoices = new List<Issued>();

        [Route("POST", "/einvoice/service.asmx")]
        public static Reply Soap(Request r)
        {
            var doc = new XmlDocument();
            doc.LoadXml(r.Body);
            XmlNode body = doc.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")[0];
            XmlNode call = body.FirstChild;
            Func<string, string> arg = name => call.ChildNodes.Cast<XmlNode>().FirstOrDefault(n => n.LocalName == name)?.InnerText ?? "";
            string result;
            lock (Invoices)
            {
                if (call.LocalName == "ImportAndPublishInv")
                    result = Publish(arg("Account"), arg("ACpass"), arg("username"), arg("password"), arg("pattern"), arg("serial"), arg("xmlInvData"));
                else if (call.LocalName == "listInvByCusFkey")
                    result = Lookup(arg("userName"), arg("key"));
                else
                    return Reply.Text("Unknown operation " + call.LocalName, 500);
            }
            string ns = call.NamespaceURI;
            return Reply.Xml("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                + "<" + call.LocalName + "Response xmlns=\"" + ns + "\"><" + call.LocalName + "Result>" + WebUtility.HtmlEncode(result) + "</" + call.LocalName
                + "Result></" + call.LocalName + "Response></soap:Body></soap:Envelope>");
        }

        private static string Publish(string account, string accountPass, string user, string pass, string pattern, string serial, string invoices)
        {
            if (account == "" || accountPass == "" || user == "" || pass == "") return "ERR:1";
            Match key = Regex.Match(invoices, "<key>(.*?)</key>", RegexOptions.Singleline);
            if (!key.Success || key.Groups[1].Value.Trim() == "") return "ERR:3";
            string fkey = key.Groups[1].Value.Trim();
            if (Invoices.Any(i => i.Seller == user && i.Key == fkey)) return "ERR:5";
            var issued = new Issued
            {
                Seller = user, Key = fkey, Pattern = pattern, Serial = serial, Date = DateTime.Now.ToString("ddMMyyyy"),
                Number = Invoices.Count(i => i.Seller == user && i.Pattern == pattern && i.Serial == serial) + 1
            };
            Invoices.Add(issued);
            return "OK:" + pattern + ";" + serial + "-" + fkey + "_" + issued.Number + "_" + issued.Date;
        }

        private static string Lookup(string user, string fkey)
        {
            Issued i = Invoices.FirstOrDefault(x => x.Seller == user && x.Key == fkey);
            if (i == null) return "ERR:6";
            return "<Data><Item><index>0</index><invNum>" + i.Number + "</invNum><serial>" + i.Serial + "</serial><pattern>" + i.Pattern
                + "</pattern><publishDate>" + i.Date + "</publishDate><StatusTax>1</StatusTax></Item></Data>";
        }
    }
}
