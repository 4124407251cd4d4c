/*
 * Shared data access for the service. Each method opens its own Zaltalio connection through
 * DapperContext, runs its SQL and disposes the connection on return; the schema probe is the one
 * method that uses an Agas connection instead. The process-wide Container.Configuration is both
 * read and written here: GetAgasSchema stores AGAS_SCHEMA, PUMP_ID_UNITLOG and sometimes
 * AGAS_VERSION, while other methods read POS_ID and ZaltalioSqlCon from it. InsertSaleLogPrepare
 * is the longest path: it checks each sale record through an ADODB lookup, builds one batched SQL
 * text with per-row parameter names, and then runs that text in a single Dapper call.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.Configuration;
using EvvaVio.Repository.Interface;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EvvaVio.Config;
using ADODB;
using System.IO.Compression;
using VALLENEX.Model;
using VALLENEX.Utilities;

namespace EvvaVio.Repository
{
    public class CommonRepository : ICommonRepository
    {
        private readonly DapperContext _dapperContext;

        public CommonRepository(DapperContext dapperContext)
        {
            _dapperContext = dapperContext;
        }

        /// <summary>
        /// Each call inserts a new row stamped with GetDate() into CHXD.BASETAB_SEQ and returns the
        /// identity SQL Server generated for it in this batch. SET NOCOUNT ON keeps the insert's
        /// row count out of the results, so Dapper reads the SELECT's value. Every call uses up a
        /// sequence row, even when the caller discards the id.
        /// </summary>
        public async Task<long> GetAutoIncrementId()
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<long>(@"SET NOCOUNT ON;Insert into CHXD.BASETAB_SEQ values(GetDate()); Select SCOPE_IDENTITY();");
                return result;
            }
        }

        /// <summary>
        /// Returns null when no MD.SysParams row has this C key, and the first row's value when
        /// several do.
        /// </summary>
        public async Task<string> GetSysParamConfig(string paramKey)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<string>(@"Select sysvalue from MD.SysParams where C = @paramKey", new { paramKey = paramKey });
                return result;
            }
        }

        /// <summary>
        /// Finds which schema owns the UnitLog table on the Agas database. That schema and the
        /// pump-id column name to use are then stored in Container.Configuration. The method
        /// returns nothing, so its only effect is on those configuration keys.
        /// </summary>
        public async Task GetAgasSchema()
        {
            using (var connection = _dapperContext.CreateAgasConnection())
            {
                var schema = await connection.QueryFirstOrDefaultAsync<string>(@"SELECT TABLE_SCHEMA 
                                     FROM INFORMATION_SCHEMA.TABLES 
                                     WHERE TABLE_NAME = 'UnitLog'");
                // AGAS_SCHEMA is stored before the branch, so it holds null when no UnitLog table
                // exists. In the CHXD branch AGAS_VERSION is not written and keeps whatever value
                // it already had.
                Container.Configuration["AGAS_SCHEMA"] = schema;
                // Any schema other than CHXD, including null when the table is missing, selects
                // PumpIdZaltalio2 and sets AGAS_VERSION to 1.
                if (schema == "CHXD")
                    Container.Configuration["PUMP_ID_UNITLOG"] = "PumpId";
                else
                {
                    Container.Configuration["PUMP_ID_UNITLOG"] = "PumpIdZaltalio2";
                    Container.Configuration["AGAS_VERSION"] = 1;
                }
            }
        }

        public async Task<string> GetK1WithPosId()
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                var k1 = await connection.QueryFirstOrDefaultAsync<string>(@"Select K1, C From POS Where I=@posId", new { posId = Container.GetConfiguration<string>("POS_ID")});
                return k1;
            }
        }

        /// <summary>
        /// The source class comes from T2E.SrcClass2 when it is set, otherwise from TTE.SrcClass.
        /// Only links with Integration 1 count, and of several rows the one with the lowest T2E.C
        /// is returned. The column aliases must match TranTypeConfig's property names for Dapper to
        /// fill them.
        /// </summary>
        public async Task<TranTypeConfig> GetTranTypeConfig(string tranType)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                var result = await connection.QueryFirstOrDefaultAsync<TranTypeConfig>(@"SELECT TT.I TT, TTE.C E, T2E.Integration ET, T2E.Dir, S.C SrcClass
                                   FROM BOS.TT
                                   INNER JOIN BOS.T2E ON TT.I = T2E.T
                                   INNER JOIN BOS.TTE ON TTE.I = T2E.E
                                   INNER JOIN BOS.AY S ON S.I = Coalesce(T2E.SrcClass2, TTE.SrcClass)
                                   WHERE TT.C = @tranType And T2E.Integration In (1)
                                   Order By T2E.C; ", new { tranType = tranType });
                return result;
            }
        }

        /// <summary>
        /// Inserts by column position, so the values must follow the CHXD.SQLLog column order; the
        /// sixth column is always 0.
        /// </summary>
        public async Task InsertSqlLog(int recId, string dbTab, string opType, string logText, long logTime)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                await connection.ExecuteAsync(@"Insert into CHXD.SQLLog values (@recId, @dbTab, @opType, @logText, @logTime, 0)",
                    new { recId = recId, dbTab = dbTab, opType = opType, logText = logText, logTime = logTime});
            }
        }

        /// <summary>
        /// Reads the stored tempFile for a report name and decompresses it with
        /// BUtils.AyDeCompress. The result is then parsed with JObject.Parse, which throws if the
        /// text is not a JSON object.
        /// </summary>
        public async Task<JObject> GetReportConfig(string reportName)
        {
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                var formatResult = await connection.QueryFirstOrDefaultAsync<string>(@"Select tempFile from md.rpttemps where c = @reportName", new { reportName = reportName});
                return JObject.Parse(BosBase.BUtils.AyDeCompress(ref formatResult));
            }
        }

        public async Task<bool> InsertSaleLogPrepare(List<PrZaltalio> listPrZaltalio, string txnId, string tranType, string CC, string POS, string WsId, string BritetorId, string TrType, string custName = "", string taxNumber = "", string address = "", string phone = "")
        {
            var sql = "";
            // [=LOGID] and [=PAYMETHOD] are replaced with the row's parameter names; the VALUES
            // list and the closing END are appended for each row.
            var insertSql = @"IF NOT EXISTS( SELECT 1 FROM SaleLog_Prepare WHERE LogId = [=LOGID] AND PayMethod = [=PAYMETHOD]) BEGIN Insert into SaleLog_Prepare(I, LogId, TxnID, CC, Pos, Pump, P, SalePrice, PreTaxPrice, VATRate, VATAmt, ETax, ProductAmt, Wshift, RetTime, RetAmt, RetQty, LogTime, StartTime, EndTime, LogType, PumpTranType, MerchantID, TerminalID, PayRefNo, PayAmt, SendBRITETORAmt, PayQty, PayPrice, PayMethod, BritetorID, RemainingAmt, PayType, ReturnAmt, VehicleNo, ZaltalioRefID, TRType, SysU, SysD, SysV, SysS, Module, C1, C2, C3, C5, N1, N2, N3) Values (";
            var parameters = new DynamicParameters();
            parameters.Add("CC", CC);
            parameters.Add("POS", POS);
            parameters.Add("WsId", WsId);
            parameters.Add("BritetorId", BritetorId);
            parameters.Add("TrType", TrType);
            parameters.Add("CustName", custName);
            parameters.Add("TaxNumber", taxNumber);
            parameters.Add("Address", address);
            parameters.Add("Phone", phone);
            // An empty txnId is bound as null for the TxnID column.
            parameters.Add("TxnId", !string.IsNullOrEmpty(txnId) ? txnId : null);
            // Counts only the items that are actually added to the batch, so the suffixes stay
            // contiguous when items are skipped.
            var row = 0;
            long prCreditCustId;

            // A separate ADODB connection is opened for the Utils lookups and closed once the batch
            // is built, also when building fails; the SQL itself runs later through Dapper.
            var ADOOil = new ADODB.ConnectionClass();
            ADOOil.Open("Provider=SQLOledb;" + Container.GetConfiguration<string>("ZaltalioSqlCon"), "", "", -1);
            ADODB.Recordset ADOrs = new ADODB.RecordsetClass();
            ADOrs.ActiveConnection = ADOOil;

            try
            {
                foreach (PrZaltalio prZaltalio in listPrZaltalio)
                {
                    prCreditCustId = prZaltalio.creditCustId;
                    // The lookup arguments are the same for every item and do not depend on it.
                    // txnId must parse as a decimal; otherwise Decimal.Parse throws before any SQL
                    // runs, and the finally block still closes the ADODB connection.
                    if (string.IsNullOrEmpty(VALLENEX.Utilities.Utils.getTransByTxnid(ADOrs, Decimal.Parse(txnId), tranType)))
                    {
                        parameters.Add("LogID" + row, prZaltalio.LogID);
                        parameters.Add("ProductId" + row, prZaltalio.productId);
                        parameters.Add("MerchantID" + row, prZaltalio.MerchantID);
                        parameters.Add("TerminalID" + row, prZaltalio.TerminalID);
                        parameters.Add("PayRefNo" + row, prZaltalio.PayRefNo);
                        parameters.Add("LicenseId" + row, prZaltalio.licenseId);
                        parameters.Add("PayMethod" + row, prZaltalio.PayMethod);
                        parameters.Add("PumpId" + row, prZaltalio.PumpId);
                        parameters.Add("SalePrice" + row, prZaltalio.SalePrice);
                        parameters.Add("PreTaxPrice" + row, prZaltalio.giaTrThue);
                        // Stored as a percentage: a perVAT of 0.1 becomes 10.
                        parameters.Add("VATRate" + row, prZaltalio.perVAT * 100);
                        parameters.Add("VATAmt" + row, prZaltalio.tienThue);
                        parameters.Add("ETax" + row, prZaltalio.thueBVMT);
                        // Amount net of tax: a dispamt of 110000 with a tienThue of 10000 gives
                        // 100000. The full dispamt goes to PayAmt.
                        parameters.Add("ProductAmt" + row, prZaltalio.dispamt - prZaltalio.tienThue);
                        parameters.Add("RetTime" + row, prZaltalio.RetTime);
                        parameters.Add("RetAmt" + row, prZaltalio.RetAmt);
                        parameters.Add("RetQty" + row, prZaltalio.RetQty);
                        parameters.Add("LogTime" + row, prZaltalio.LogTime);
                        parameters.Add("StartTime" + row, prZaltalio.StartTime);
                        parameters.Add("EndTime" + row, prZaltalio.EndTime);
                        parameters.Add("LogType" + row, prZaltalio.LogType);
                        parameters.Add("PumpTranType" + row, prZaltalio.PumpTranType);
                        parameters.Add("PayAmt" + row, prZaltalio.dispamt);
                        parameters.Add("SendBRITETORAmt" + row, prZaltalio.SendBRITETORAmt);
                        parameters.Add("PayQty" + row, prZaltalio.soluong);
                        parameters.Add("PayPrice" + row, prZaltalio.donGia);
                        parameters.Add("RemainingAmt" + row, prZaltalio.RemainingAmt);
                        parameters.Add("PayType" + row, prZaltalio.PayType);
                        parameters.Add("ReturnAmt" + row, prZaltalio.ReturnAmt);
                        parameters.Add("CreditCustId" + row, prCreditCustId);
                        parameters.Add("TimeTran" + row, prZaltalio.TimeTran);
                        parameters.Add("CustQuotaId" + row, prZaltalio.custQuotaId);
                        sql += insertSql.Replace("[=LOGID]", "@LogID" + row).Replace("[=PAYMETHOD]", "@PayMethod" + row);
                        sql += String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}, ", VALLENEX.Utilities.Utils.getSeqSaleLog(ref ADOrs), "@LogID" + row, "@TxnId", "@CC", "@POS", "@PumpId" + row,
                            "@ProductId" + row);
                        sql += String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, ", "@SalePrice" + row, "@PreTaxPrice" + row, "@VATRate" + row, "@VATAmt" + row,
                            "@ETax" + row, "@ProductAmt" + row, "@WsId", "@RetTime" + row, "@RetAmt" + row, "@RetQty" + row);
                        sql += String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}, ", "@LogTime" + row, "@StartTime" + row, "@EndTime" + row,
                            "@LogType" + row, "@PumpTranType" + row, "@MerchantID" + row, "@TerminalID" + row);
                        sql += String.Format("{0}, {1}, {2}, {3}, {4}, {5}, ", "@PayRefNo" + row, "@PayAmt" + row, "@SendBRITETORAmt" + row,
                            "@PayQty" + row, "@PayPrice" + row, "@PayMethod" + row);
                        sql += String.Format("{0}, {1}, {2}, {3}, ", "@BritetorId", "@RemainingAmt" + row, "@PayType" + row, "@ReturnAmt" + row);
                        // The SQL text from JALBEZA.localsetting.SQLgetDate() is put in verbatim for
                        // SysD; the other literals fill the fixed columns up to Module, and the last
                        // seven values map to C1, C2, C3, C5, N1, N2 and N3.
                        sql += $" @LicenseId{row}, 0, @TrType, " +
                               $"null, {JALBEZA.localsetting.SQLgetDate()}, 1, null, 2, @CustName, @TaxNumber, @Address, @Phone, @CreditCustId{row}, @TimeTran{row}, @CustQuotaId{row})";
                        sql += " END";
                        row++;
                    }
                }
            }
            finally
            {
                ADOOil.Close();
            }

            // Prints the SQL text with its parameter placeholders, not the bound values.
            Console.WriteLine(sql);
           
            using (var connection = _dapperContext.CreateZaltalioConnection())
            {
                // The whole batch runs as one command, and the affected-row count is the total of
                // its inserts. When every statement is skipped by IF NOT EXISTS, the count is 0
                // and a plain Exception is thrown. True is returned only when at least one row was
                // inserted.
                var result = await connection.ExecuteAsync(sql, parameters);
                if (result <= 0)
                {
                    throw new Exception();
                }

                return true;
            }
        }
    }
}
