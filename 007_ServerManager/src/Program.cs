/*
 * Boots the service in a fixed order. The log writer comes first, then the JSON config's database
 * and server settings go into SocketManager's static fields and App.config settings into the
 * container. An optional self-update follows, then the station configuration, the WebSocket side
 * with its pump subjects wired to the hub, and finally the command listener, after which the main
 * thread blocks.
 */
using System;
using System.Configuration;
using System.Reflection;
using System.Threading;
using Common.Model;
using Common.Utilities;
using EvvaVio.Config;
using EvvaVio.Mediators;
using EvvaVio.Observer.UnitLogSubject;
using EvvaVio.Utils;
using Newtonsoft.Json;

namespace ServerManager
{
    /// <summary>
    /// Starts the station service: its logger, the station configuration (Config/config.json, App.config and
    /// the station's EUInfo.aspx), the hosted payment service (EvvaVio) with its WebSocket server and its
    /// client to the central hub, then the command listener.
    /// </summary>
    public class Program
    {
        public static void Main(string[] args)
        {
            // This is set before anything else, because code elsewhere here enqueues its error and
            // event logs through this static writer.
            SocketManager.threadWriteToFile = new ThreadWriteToFile();
            var config = ConfigUtil.readConfigFile("/Config/config.json");
            SocketManager.dbConfig = DBUtils.createDbConfig(config, "");
            // This must follow createDbConfig, since it works from the settings just stored.
            DBUtils.createConnectionString(SocketManager.dbConfig);
            SocketManager.ktmConfig = SocketManager.dbConfig.KTMConfig;
            SocketManager.serverConfig = JsonConvert.DeserializeObject<ServerConfig>(ReadJson.getValueDataByKeyName(config, "serverConfig"));
            SocketManager.StationCode = SocketManager.dbConfig.POSC;
            Container.Configuration["SystemEnvironment"] = ConfigurationManager.AppSettings["SystemEnvironment"];
            // int.Parse throws when KTM_SYSTEM is missing or not a number, which stops start-up
            // before any socket opens.
            Container.Configuration["KTM_SYSTEM"] = int.Parse(ConfigurationManager.AppSettings["KTM_SYSTEM"]);
            Container.Configuration["KTM_SERVER_CONFIG_URL"] = ConfigurationManager.AppSettings["KTM_SERVER_CONFIG_URL"];
            new InitContainerZaltalioPaymentService().InitContainerPaymentService();
            var update = ReadJson.getValueDataByKeyName(config, "updatingObj");
            // Auto-update runs only when config.json has a non-empty updatingObj entry.
            if (!string.IsNullOrEmpty(update))
            {
                UpdateUtils.AutoUpdate("ServerManager", UpdateCode.SERVERMANAGER, JsonConvert.DeserializeObject<UpdatingObj>(update), Assembly.GetEntryAssembly().Location);
            }

            var project = new ConfigurationProject();
            project.ConfigSerial();
            project.GetConfigurationFromServer();
            project.UpdateStationIp();
            project.ComponentConfiguration();
            project.InitGlobalData();
            project.InitClearLog();
            // Wait blocks Main until the manager's start has finished, before the server and hub
            // are created.
            WebSocketManager.Start().Wait();
            Console.WriteLine("EvvaVio on port " + new WebSocketServer().Start(int.Parse(Container.GetConfiguration<string>("PORT"))));
            var hub = new WebSocketClient(Container.GetConfiguration<string>("CENTER_URL"));
            var protocol = new ProtocolSubscriber(hub);
            var manager = (WebSocketManager)WebSocketManager.CreateInstant();
            foreach (var pumpId in GlobalData.PumpConfigsGroup.Keys)
            {
                // The ?. skips pumps without a subject; each other pump's subject gets the
                // subscriber built on the hub client.
                manager.GetSubject(pumpId)?.Attach(protocol);
            }

            hub.StartAsync().Wait();
            Console.WriteLine("ServerManager on port " + SocketManager.Listen(int.Parse(SocketManager.ktmConfig.port)));
            // Main never returns past this point, which keeps the process running.
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
