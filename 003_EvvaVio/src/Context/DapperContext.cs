using System.Configuration;
using System.Data;
using System.Data.Common;
using EvvaVio.Config;

namespace EvvaVio.Context
{
    /// <summary>
    /// Opens the connections to the station (Zaltalio) and pump-controller (Agas) databases through the
    /// ADO.NET provider named by the app setting DbProviderName (SQL Server's by default).
    /// </summary>
    public class DapperContext
    {
        private readonly DbProviderFactory _factory = DbProviderFactories.GetFactory(ConfigurationManager.AppSettings["DbProviderName"] ?? "System.Data.SqlClient");

        public IDbConnection CreateZaltalioConnection() => CreateConnection("ZaltalioSqlCon");

        public IDbConnection CreateAgasConnection() => CreateConnection("AgasSqlCon");

        private IDbConnection CreateConnection(string name)
        {
            var connection = _factory.CreateConnection();
            connection.ConnectionString = Container.GetConfiguration<string>(name);
            return connection;
        }
    }
}
