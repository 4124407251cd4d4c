/*
 * Loads the database configuration from a remote HTTP endpoint and turns it into process-wide
 * connection strings. Each createDbConfig overload starts from a DbConfig read out of JSON text,
 * then retries an HTTP request until the response passes its check, and deserializes the
 * AyDeCompress result of that response. createConnectionString must run next, because it fills the
 * static connectionString, connectionStringAgas and connectionStringAgasCmd fields. OpenDB,
 * OpenDBAgas and executeSQL read those statics, so calling them before createConnectionString
 * opens with empty strings.
 */
using ADODB;
using JALBEZA;
using Common.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading;

namespace Common.Utilities
{
    public class DBUtils
    {
        /// <summary>
        /// Passed by reference to SQLExec in executeSQL, so any value written back stays in this
        /// shared field for later calls.
        /// </summary>
        public static string SEQUENCE_NAME = "TXN_SEQ";
        public static string SCHEMA_NAME = "";

        /// <summary>
        /// Built by createConnectionString from the E_ fields and read by OpenDB.
        /// </summary>
        public static string connectionString = "";
        /// <summary>
        /// Built from the A_ fields and read by OpenDBAgas, and so by executeSQL.
        /// </summary>
        public static string connectionStringAgas = "";
        public static string connectionStringAgasCmd = "";
        /// <summary>
        /// Written both by the first createDbConfig overload and by createConnectionString, so the
        /// last writer wins.
        /// </summary>
        public static string ipZaltalio = "";

        //Tao nhanh de lay du lieu DB config tu `E Gas server
        public static DbConfig createDbConfig(string jObjectConfig, ThreadWriteToFile threadWriteFile)
        {
            string errCode = "";
            DbConfig dbConfig = new DbConfig();
            JObject jData = new JObject();
            try
            {
                // The dbConfig value is a nested object, which comes back as JSON text. If the key
                // is missing, the text is empty and deserialization gives null, so the property
                // check below throws into the outer catch and null is returned.
                string jsonValuesC = ReadJson.getValueDataByKeyName(jObjectConfig, "dbConfig");
                dbConfig = JsonConvert.DeserializeObject<DbConfig>(jsonValuesC);
                // With no endpoint configured, the locally read DbConfig is returned unchanged.
                if (dbConfig.zaltalioServerIP != null && dbConfig.zaltalioServerIP != "")
                {
                    if (dbConfig.zaltalioServerIP.Contains("10.59.254.102:5008"))
                    {
                        AjaxCall.checkLAN("10.59.254.102", threadWriteFile);
                    }
                    else if (dbConfig.zaltalioServerIP.Contains("10.59.254.102"))
                    {
                        AjaxCall.checkLAN("10.59.254.102", threadWriteFile);
                    }
                    else if (dbConfig.zaltalioServerIP.Contains("192.168.1.101"))
                    {
                        AjaxCall.checkLAN("192.168.1.101", threadWriteFile);
                    }
                    else
                    {
                        int lastNumberIdx = dbConfig.zaltalioServerIP.LastIndexOf(':');
                        ipZaltalio = dbConfig.zaltalioServerIP.Substring(7, lastNumberIdx - 7);
                        AjaxCall.checkLAN(ipZaltalio, threadWriteFile);
                    }

                    string checkFlag = "-1";
                    int idx = 0;
                    do
                    {
                        // The loop ends only when the response differs from "-1". errCode is
                        // cleared each pass so that one failure does not carry into the next
                        // attempt.
                        checkFlag = AjaxCall.webRequest(dbConfig.zaltalioServerIP, "", "", "GET", "application/json", 3000, ref errCode);
                        if (errCode != "")
                        {
                            idx++;
                            threadWriteFile.Enqueue(new ErrorLog("Lỗi trong quá trình load DB Config từ ZALTALIO " + errCode + ", Load lần: " + idx));
                            Thread.Sleep(3000);
                            // After each failure the config file is read again, so edits to
                            // /Config/config.json change the URL tried on the next pass. The
                            // jObjectConfig passed in is not consulted again.
                            jsonValuesC = ReadJson.getValueDataByKeyName(ConfigUtil.readConfigFile("/Config/config.json"), "dbConfig");
                            dbConfig = JsonConvert.DeserializeObject<DbConfig>(jsonValuesC);
                        }
                        errCode = "";
                    } while (checkFlag == "-1");
                    try
                    {
                        // If AyDeCompress or this first deserialization fails, the error is logged
                        // and the DbConfig read locally is returned.
                        dbConfig = JsonConvert.DeserializeObject<DbConfig>(BosBase.BUtils.AyDeCompress(ref checkFlag));
                        jData = JsonConvert.DeserializeObject<JObject>(BosBase.BUtils.AyDeCompress(ref checkFlag));
                    }
                    catch (Exception ex)
                    {
                        threadWriteFile.Enqueue(new ErrorLog("Lỗi không thể đọc DB Config từ ZALTALIO " + ex.Message));
                    }
                }
            }
            catch (Exception ex)
            {
                threadWriteFile.Enqueue(new ErrorLog("Lỗi trong quá trình load DB Config từ ZALTALIO " + ex.Message));
            }
            return dbConfig;
        }

        public static DbConfig createDbConfig(string jObjectConfig, string ipAgas)
        {
            string errCode = "";
            DbConfig dbConfig = new DbConfig();
            JObject jData = new JObject();

            string zaltalioUrl = "", zaltalioIP = "", zaltalioPort = "80";
            string jsonValuesDbCfg = "";
            try
            {
                // For null input the inner catch swallows the parse failure, and dbConfig stays a
                // fresh, empty instance.
                if (jObjectConfig != "")
                {
                    try
                    {
                        jsonValuesDbCfg = ReadJson.getValueDataByKeyName(jObjectConfig, "ZaltalioConfig");
                        if (!string.IsNullOrEmpty(jsonValuesDbCfg))
                            dbConfig = JsonConvert.DeserializeObject<DbConfig>(jsonValuesDbCfg);
                    }
                    catch { }
                }

                // IP and port are used only when both are present; otherwise the host is derived
                // from ipAgas.
                if (dbConfig.zaltalioServerIP != null && dbConfig.zaltalioServerIP != "" && dbConfig.zaltalioServerPort != null && dbConfig.zaltalioServerPort != "")
                {
                    zaltalioIP = dbConfig.zaltalioServerIP;
                    zaltalioPort = dbConfig.zaltalioServerPort;
                }
                else
                {
                    // Replaces the last dotted group of ipAgas with 101, so "w.x.y.z" becomes
                    // "w.x.y.101". An ipAgas with no dot makes LastIndexOf return -1, and
                    // Substring throws into the outer catch.
                    zaltalioIP = ipAgas.Substring(0, ipAgas.LastIndexOf('.')) + ".101";
                    zaltalioPort = "80";
                }
                zaltalioUrl = "http://" + zaltalioIP + ":" + zaltalioPort + "/EUInfo.aspx";

                if (zaltalioUrl != "")
                {
                    string checkFlag = "";
                    int idx = 0;
                    do
                    {
                        // This loop stops on any non-empty response and never rereads the config,
                        // so the same URL is retried until something comes back.
                        checkFlag = AjaxCall.webRequest(zaltalioUrl, "", "", "GET", "application/json", 3000, ref errCode);
                        if (errCode != "")
                        {
                            idx++;
                            WriteLog.WriteErrorLog(zaltalioUrl + ": Lỗi trong quá trình load DB Config từ ZALTALIO " + errCode + ", Load lần: " + idx);
                            Console.WriteLine(zaltalioUrl + ": Lỗi trong quá trình load DB Config từ ZALTALIO " + errCode + ", Load lần: " + idx);
                            Thread.Sleep(3000);
                        }
                        errCode = "";
                    } while (checkFlag == null || checkFlag == "");

                    try
                    {
                        dbConfig = JsonConvert.DeserializeObject<DbConfig>(BosBase.BUtils.AyDeCompress(ref checkFlag));
                        // The IP and port actually used overwrite the values the server returned,
                        // so createConnectionString later sees the address that answered.
                        dbConfig.zaltalioServerIP = zaltalioIP;
                        dbConfig.zaltalioServerPort = zaltalioPort;
                        jData = JsonConvert.DeserializeObject<JObject>(BosBase.BUtils.AyDeCompress(ref checkFlag));
                    }
                    catch (Exception ex)
                    {
                        WriteLog.WriteErrorLog("Lỗi không thể đọc DBConfig từ ZALTALIO " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog.WriteErrorLog("Lỗi trong quá trình load DBConfig từ ZALTALIO " + ex.Message);
            }
            return dbConfig;
        }

        public static void createConnectionString(DbConfig dbConfig)
        {
            // E_ values are used as complete key=value pairs, unlike the A_ values below, which
            // get their keys prepended.
            string svp = dbConfig.E_PROVIDER;
            string svr = dbConfig.E_SERVER;
            string dbn = dbConfig.E_DBNAME;
            string usd = dbConfig.E_USERID;
            string pwd = dbConfig.E_PWD;
            try
            {
                ipZaltalio = dbConfig.zaltalioServerIP;
                // A null zaltalioServerIP also passes this test, and the concatenations below then
                // use an empty host.
                if (ipZaltalio != "")
                {
                    if (svr.ToLower() == "server=." || svr.ToLower() == "server=.\\" || svr.ToLower() == "server=(local)")
                        svr = "Server=" + ipZaltalio;
                    else
                    {
                        // For a named local instance such as "Server=.\SQLEXPRESS", the parts
                        // before and after ".\" are rejoined around the IP to give "Server=" + ip
                        // + "\SQLEXPRESS". A server value without ".\" makes index [1] throw, and
                        // the catch leaves svr as configured.
                        svr = svr.Split(new string[] { ".\\" }, StringSplitOptions.None)[0] + ipZaltalio + "\\" + svr.Split(new string[] { ".\\" }, StringSplitOptions.None)[1];
                    }
                }
            }
            catch { }
            // Built even when the rewrite above fails, because the catch only skips the host
            // substitution.
            connectionString = svp + ";" + svr + ";" + dbn + ";" + usd + ";" + pwd;

            //connectionStringAgas
            svp = "Provider=" + dbConfig.A_PROVIDER;
            svr = "Server=" + dbConfig.A_SERVER;
            dbn = "Database=" + dbConfig.A_DBNAME;
            usd = "User ID=" + dbConfig.A_USERID;
            pwd = "Password=" + dbConfig.A_PWD;
            connectionStringAgas = svp + ";" + svr + ";" + dbn + ";" + usd + ";" + pwd;

            // The same A_ values in Data Source/Initial Catalog form, with no Provider entry.
            connectionStringAgasCmd = string.Format("Data Source={0};Initial Catalog={1};User id={2};Password={3};"
                , dbConfig.A_SERVER, dbConfig.A_DBNAME, dbConfig.A_USERID, dbConfig.A_PWD);
        }

        /// <summary>
        /// conn.CursorLocation = AdUseServer
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        public static void OpenDB(ref ADODB.Connection conn)
        {
            conn = new ADODB.Connection();
            conn.Open(connectionString, "", "", -1);
        }

        public static void CloseDB(ref ADODB.Connection conn)
        {
            // Only an open connection is closed and set to null; a closed one keeps its reference,
            // and a null conn throws here.
            if (conn.State != (int)ADODB.ObjectStateEnum.adStateClosed)
            {
                conn.Close();
                conn = null;
            }
        }

        public static void OpenDBAgas(ref ADODB.Connection conn)
        {
            conn = new ADODB.Connection();
            conn.Open(connectionStringAgas, "", "", -1);
        }

        /// <summary>
        /// Opens its own Agas connection on every call, so each statement runs on a fresh
        /// connection. No exception escapes: it returns "SUCCESSFUL", or "ERROR" followed by the
        /// exception text, so callers must test the prefix.
        /// </summary>
        public static string executeSQL(string commandCode, string sqlCommand, string tableName, ref long Id, string option)
        {
            Connection dbConnection = null;
            Recordset sqlRec;
            sqlRec = new Recordset();
            bool History = false;
            string errCode = "";

            try
            {
                OpenDBAgas(ref dbConnection);
                sqlRec.ActiveConnection = dbConnection;
                // History is always false here. Id is passed by reference, so whatever SQLExec
                // writes into it reaches the caller's variable.
                databasesys.SQLExec(ref sqlRec, ref sqlCommand, ref History, ref SEQUENCE_NAME,
                                        ref SCHEMA_NAME, ref tableName, ref Id, ref option);
                errCode = "SUCCESSFUL";
                sqlRec = null;
                DBUtils.CloseDB(ref dbConnection);
            }
            catch (Exception ex)
            {
                errCode = "ERROR" + ex.ToString();
                // The null check stops CloseDB from throwing if OpenDBAgas failed before assigning
                // the connection.
                if (dbConnection != null) DBUtils.CloseDB(ref dbConnection);
            }

            return errCode;
        }
    }
}
