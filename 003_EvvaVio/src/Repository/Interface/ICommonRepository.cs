using EvvaVio.CustomAttributes;
using EvvaVio.Model.Configuration;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using VALLENEX.Model;

namespace EvvaVio.Repository.Interface
{
    [Repository]
    public interface ICommonRepository
    {
        Task<long> GetAutoIncrementId();
        Task<string> GetSysParamConfig(string paramKey);
        Task GetAgasSchema();
        Task<string> GetK1WithPosId();
        Task<TranTypeConfig> GetTranTypeConfig(string tranType);
        Task InsertSqlLog(int recId, string dbTab, string opType, string logText, long logTime);
        Task<JObject> GetReportConfig(string reportName);
        Task<bool> InsertSaleLogPrepare(List<PrZaltalio> listPrZaltalio, string txnId, string tranType, string CC, string POS, string WsId, string BritetorId, string TrType, string custName = "", string taxNumber = "", string address = "", string phone = "");
    }
}
