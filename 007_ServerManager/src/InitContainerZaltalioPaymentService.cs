/*
 * Fills the shared Container.Configuration dictionary with the payment service's settings. Values
 * come from app settings, the static database and terminal config on SocketManager, connection
 * strings from DBUtils, and fixed literals. Entries are written in order, and some later ones read
 * earlier ones: CENTER_URL uses TERMINAL_ID. The last branch reads SystemEnvironment and
 * KTM_SYSTEM, which this method never sets, so they must already be in the container.
 */
using EvvaVio.Config;
using EvvaVio.CustomAttributes;
using Common.Utilities;
using System;
using System.Configuration;

namespace ServerManager
{
    [Configuration(true)]
    public class InitContainerZaltalioPaymentService
    {
        public void InitContainerPaymentService()
        {
            Container.Configuration["PORT"] = ConfigurationManager.AppSettings["SignalR_Port"];
            // Substring starts at the first ';' and keeps it, dropping only the first segment, so
            // "A=x;B=y" becomes ";B=y". Trim strips whitespace, not the semicolon. A string with
            // no ';' makes IndexOf return -1, and Substring(-1) throws. The same applies to the
            // next line.
            Container.Configuration["AgasSqlCon"] = DBUtils.connectionStringAgas.Substring(DBUtils.connectionStringAgas.IndexOf(';')).Trim();
            Container.Configuration["ZaltalioSqlCon"] = DBUtils.connectionString.Substring(DBUtils.connectionString.IndexOf(';')).Trim();
            Container.Configuration["POS_ID"] = SocketManager.dbConfig.POSID;
            Container.Configuration["POS_CODE"] = SocketManager.dbConfig.POSC;
            Container.Configuration["POS_NAME"] = SocketManager.dbConfig.POSNAME;
            Container.Configuration["POS_ADDRESS"] = SocketManager.dbConfig.POSADD;
            Container.Configuration["COMPANY_CODE"] = SocketManager.dbConfig.COMCODE;
            Container.Configuration["COMPANY_NAME"] = SocketManager.dbConfig.COMNAME;
            Container.Configuration["COMPANY_ADDRESS"] = SocketManager.dbConfig.COMADD;
            Container.Configuration["Agas_ESerial"] = SocketManager.dbConfig.A_ESERIAL;
            Container.Configuration["Agas_PSerial"] = SocketManager.dbConfig.A_PSERIAL;
            Container.Configuration["Agas_Host"] = SocketManager.dbConfig.A_HOSTIP;
            Container.Configuration["URL_HD_AUTHEN"] = SocketManager.ktmConfig.KTM_SOLRITO_URL_GET_TOKEN;
            Container.Configuration["HD_ERECEIPT_SECRET_KEY"] = SocketManager.ktmConfig.KTM_SOLRITO_E_RECEIPT_SECRET_KEY;
            Container.Configuration["URL_HD_ERECEIPT"] = SocketManager.ktmConfig.KTM_SOLRITO_E_RECEIPT_URL;
            // The entries from here to REQUIRED_AUTHENTICATE are mostly fixed literals and ignore
            // app settings. LogScannerInterval and the two BRITETOR entries are the exceptions.
            Container.Configuration["IS_ACTIVE_LOYALTY"] =0;
            Container.Configuration["BANK_ID"] = "458196";
            Container.Configuration["BANK_NAME"] = "Ngân hàng Quân Đội MB";
            Container.Configuration["BANK_SHORT_NAME"] = "MB Bank";
            Container.Configuration["BANK_LOGO"] = "https://api.vietqr.io/img/TCB.png";
            Container.Configuration["QRCODE_DURATION"] = 2;
            Container.Configuration["IsPushToSignalrData"] = true;
            Container.Configuration["LogScannerInterval"] = ConfigurationManager.AppSettings["LogScannerInterval"];
            Container.Configuration["URL_LOYALTY"] = "http://mobile-app-dev.example/api/TBCT/Payment/Receipt/SendLogToBritetor";
            Container.Configuration["URL_BRITETOR_AUTHENTICATE"] = SocketManager.ktmConfig.KTM_BRITETOR_URL_GET_TOKEN;
            Container.Configuration["KTM_BRITETOR_ACCOUNT"] = SocketManager.ktmConfig.KTM_BRITETOR_ACCOUNT;
            Container.Configuration["REQUIRED_AUTHENTICATE"] = false;
            Container.Configuration["AGAS_VERSION"] = 2;
            // Uses the POS code as the terminal id when the Terminal_id setting is missing or
            // empty.
            Container.Configuration["TERMINAL_ID"] = string.IsNullOrEmpty(ConfigurationManager.AppSettings["Terminal_id"]) ? SocketManager.dbConfig.POSC : ConfigurationManager.AppSettings["Terminal_id"];
            // bool.Parse throws if the setting is missing or not "true"/"false". The match is
            // case-insensitive, so "True" parses. RequireQrPurpose on the next line works the same
            // way.
            Container.Configuration["QR_OFF"] = bool.Parse(ConfigurationManager.AppSettings["Qr_Offline"]);
            Container.Configuration["RequireQrPurpose"] = bool.Parse(ConfigurationManager.AppSettings["RequireQrPurpose"]);
            // This must stay after TERMINAL_ID. With Socket_host "H" and terminal "T1", the result
            // is "H/ws?terminalId=T1".
            Container.Configuration["CENTER_URL"] = string.Format("{0}/ws?terminalId={1}", ConfigurationManager.AppSettings["Socket_host"], Container.Configuration["TERMINAL_ID"]);
            Container.Configuration["PAYMENT_HUB_NAME"] = ConfigurationManager.AppSettings["Payment_Hub_Name"];
            Container.Configuration["GET_ORDER_URL"] = ConfigurationManager.AppSettings["GET_ORDER_URL"];
            Container.Configuration["NOTIFY_ORDER_URL"] = ConfigurationManager.AppSettings["NOTIFY_ORDER_URL"];
            // int.Parse throws if Max_File_Log is missing or not an integer.
            Container.Configuration["MAX_FILE_LOG"] = int.Parse(ConfigurationManager.AppSettings["Max_File_Log"]);
            // Only the exact string "1" picks the dbo schema. A missing setting or any other value
            // falls to CHXD. AGAS_VERSION above is set to 2 regardless of this setting.
            if (ConfigurationManager.AppSettings["AgasVersion"] == "1")
            {
                Container.Configuration["AGAS_SCHEMA"] = "dbo";
                Container.Configuration["PUMP_ID_UNITLOG"] = "PumpIdZaltalio2";
            }
            else
            {
                Container.Configuration["AGAS_SCHEMA"] = "CHXD";
                Container.Configuration["PUMP_ID_UNITLOG"] = "PumpId";
            }

            // Because || short-circuits, KTM_SYSTEM is not read in DEV. Only a non-DEV environment
            // with KTM_SYSTEM equal to 1 gets the POS2 names.
            if (Container.GetConfiguration<string>("SystemEnvironment") == "DEV" || Container.GetConfiguration<int>("KTM_SYSTEM") != 1)
            {
                Container.Configuration["URL_CREATE_QR_NAME"] = "bank_create_qr";
                Container.Configuration["URL_CHECK_ORDER_NAME"] = "Bank_check_order";
            }
            else
            {
                Container.Configuration["URL_CREATE_QR_NAME"] = "POS2_BANK_API_CREATE_QR";
                Container.Configuration["URL_CHECK_ORDER_NAME"] = "POS2_BANK_CHECK_ORDER";
            }
        }
    }
}
