/*
 * Holds URLs, keys, accounts and per-group timeouts for several external services, grouped by name
 * prefix, plus checkFull, which reports whether the required fields are present.
 * KTM_BRITETOR_ACCOUNT is a Newtonsoft JObject, so it can hold any JSON object structure rather
 * than a single string.
 */
using Newtonsoft.Json.Linq;
using System;

namespace Common.Model
{
    public class KTMConfig
    {
        public string port { get; set; }
        public Decimal MinRevert { get; set; }
        public string KTM_BRITETOR_URL_GET_PLXID_VIA_ZALTALIO { get; set; }
        /// <summary>
        /// Timeouts are plain Int32 values that stay 0 when unset, and this class fixes no unit for
        /// them.
        /// </summary>
        public Int32 KTM_GET_PLXID_VIA_ZALTALIO_TIMEOUT { get; set; }
        public String RSA_BRITETOR_PRIVATE_KEY_PEM { get; set; }
        public String RSA_BRITETOR_PUBLIC_KEY_PEM { get; set; }
        public String KTM_BRITETOR_SECRET_KEY { get; set; }
        public String KTM_BRITETOR_SCKEY_GEN { get; set; }
        public String KTM_BRITETOR_SCKEY_GENOTP { get; set; }
        public String KTM_BRITETOR_URL_GET_PLXID { get; set; }
        public String KTM_BRITETOR_URL_WRITELOG { get; set; }
        public String KTM_BRITETOR_URL_WRITELOG_POINT { get; set; }
        public String KTM_BRITETOR_URL_UPDATE_INVOICE_INFO { get; set; }
        public String KTM_BRITETOR_SEND_SMS_RECEIVE_PRODUCT { get; set; }
        public Int32 KTM_BRITETOR_TIMEOUT { get; set; }
        public String KTM_BRITETOR_URL_GET_TOKEN { get; set; }
        public String KTM_BRITETOR_URL_GET_OTP { get; set; }
        public String KTM_BRITETOR_URL_VERIFY_OTP { get; set; }
        public Newtonsoft.Json.Linq.JObject KTM_BRITETOR_ACCOUNT { get; set; }

        public String KTM_SOLRITO_SECRET_KEY { get; set; }
        public String KTM_SOLRITO_URL_GET_TOKEN { get; set; }
        public String KTM_SOLRITO_URL_GET_DATA { get; set; }
        public String KTM_SOLRITO_ACCOUNT { get; set; }
        public String KTM_SOLRITO_URL_TRANS_STATUS { get; set; }
        public String KTM_SOLRITO_URL_TRANS_STATUS_SECRET_KEY { get; set; }
        public Int32 KTM_SOLRITO_TIMEOUT { get; set; }
        public String KTM_SOLRITO_E_RECEIPT_URL { get; set; }
        public String KTM_SOLRITO_E_RECEIPT_SECRET_KEY { get; set; }
        public Int32 KTM_ZALTALIO_SERVICE_TIMEOUT { get; set; }
        public String KTM_ZALTALIO_SERVICE_URL_SENDLOG { get; set; }
        public String KTM_ZALTALIO_SERVICE_URL_AUTH { get; set; }
        public String KTM_ZALTALIO_SERVICE_ACCOUNT { get; set; }        

        public KTMConfig() { }

        /// <summary>
        /// Returns false as soon as any of nine strings is null or empty, and true otherwise. Those
        /// nine are both PEM key fields, the first group's secret key, PLXID URL and write-log URL,
        /// and the second group's secret key, token URL, data URL and account. Timeouts, the
        /// JObject account, the OTP, token and SMS URLs and all KTM_ZALTALIO_SERVICE_ fields are
        /// not checked, so true does not mean those are set. A whitespace-only string passes the
        /// check.
        /// </summary>
        public Boolean checkFull()
        {
            if (String.IsNullOrEmpty(RSA_BRITETOR_PRIVATE_KEY_PEM) || String.IsNullOrEmpty(RSA_BRITETOR_PUBLIC_KEY_PEM) || String.IsNullOrEmpty(KTM_BRITETOR_SECRET_KEY) || String.IsNullOrEmpty(KTM_BRITETOR_URL_GET_PLXID) || String.IsNullOrEmpty(KTM_BRITETOR_URL_WRITELOG) || String.IsNullOrEmpty(KTM_SOLRITO_SECRET_KEY) || String.IsNullOrEmpty(KTM_SOLRITO_URL_GET_TOKEN) || String.IsNullOrEmpty(KTM_SOLRITO_URL_GET_DATA) || String.IsNullOrEmpty(KTM_SOLRITO_ACCOUNT))
                return false;
            return true;
        }



    }
}
