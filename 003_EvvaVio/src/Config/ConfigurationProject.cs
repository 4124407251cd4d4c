/*
 * Identifies the machine, loads station settings from a remote server into the shared
 * `Container.Configuration` dictionary, and builds components by reflection. `ConfigSerial` must
 * run first: it stores the BIOS and disk serials, or the ones from app settings, and captures the
 * local IPv4 address. `GetConfigurationFromServer` sends those serials RSA-encoded and writes the
 * station values, including `Agas_Host`. `UpdateStationIp` compares `Agas_Host` with the captured
 * address. `CreateComponent`, `CreateInstance` and `GetRepositoryCreator` recurse through
 * constructor parameters and register each type they meet as transient. `InitClearLog` schedules
 * log cleanup at each local midnight.
 */
using System.Collections.Concurrent;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using EvvaVio.Context;
using EvvaVio.CustomAttributes;
using EvvaVio.Exceptions;
using EvvaVio.Model.Configuration;
using EvvaVio.Model.Responses;
using EvvaVio.Utils;
using Newtonsoft.Json;
using System;
using System.Configuration;
using System.Linq;
using System.Management;
using System.Net.NetworkInformation;
using System.Threading;
using EvvaVio.LoggerConfig;
using WebUtils;

namespace EvvaVio.Config;

[Configuration(false)]
public class ConfigurationProject
{
    /// <summary>
    /// Set once by `ConfigSerial`; it is empty when no matching interface is up with an IPv4
    /// address, and `UpdateStationIp` then does nothing.
    /// </summary>
    private string _currentIp;
    /// <summary>
    /// Kept in a static field so the timer stays referenced after `InitClearLog` returns; calling
    /// `InitClearLog` again replaces it with a new timer.
    /// </summary>
    private static Timer _cleanupTimer;
    public void ConfigSerial()
    {
        _currentIp = GetIpconfig();
        // Serials from app settings take priority: if either one is non-empty, both are copied as
        // they are, so the other may be null or empty. Hardware is queried only when no
        // `Agas_Host` is known yet or the current IP equals it.
        if (!string.IsNullOrEmpty(ConfigurationManager.AppSettings["Agas_ESerial"])
            || !string.IsNullOrEmpty(ConfigurationManager.AppSettings["Agas_PSerial"]))
        {
            Container.Configuration["Agas_ESerial"] = ConfigurationManager.AppSettings["Agas_ESerial"];
            Container.Configuration["Agas_PSerial"] = ConfigurationManager.AppSettings["Agas_PSerial"];
        }
        else if (!Container.Configuration.ContainsKey("Agas_Host") ||
            _currentIp == Container.GetConfiguration<string>("Agas_Host"))
        {
            // The loop keeps only the last object WMI returns, so with several results the last
            // serial wins. An empty result leaves "", and a null `SerialNumber` becomes "" through
            // the `??` when it is stored.
            using (var searcher = new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BIOS"))
            {
                var collection = searcher.Get();

                string processorId = "";
                foreach (ManagementObject obj in collection)
                {
                    processorId = obj["SerialNumber"]?.ToString();
                }
                
                Console.WriteLine(processorId);
                
                Container.Configuration["Agas_ESerial"] = processorId?.Trim() ?? string.Empty;
            }

            // Same pattern for disk drives: on a machine with two disks, the serial of whichever
            // disk WMI lists last is stored.
            using (var searcher = new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_DiskDrive"))
            {
                var collection = searcher.Get();

                string processorId = "";
                foreach (ManagementObject obj in collection)
                {
                    processorId = obj["SerialNumber"]?.ToString();
                }
                
                Console.WriteLine(processorId);

                Container.Configuration["Agas_PSerial"] = processorId?.Trim() ?? string.Empty;
            }
        }
        
        // `?.ToString()` guards a null value, but the indexer still needs both keys to exist.
        Console.WriteLine("Serial" + Container.Configuration["Agas_PSerial"]?.ToString() + " " + Container.Configuration["Agas_ESerial"]?.ToString());
    }
    
    /// <summary>
    /// Returns at once unless `KTM_SYSTEM` is `RetailOil`; otherwise it blocks until the server
    /// returns a usable station config.
    /// </summary>
    public void GetConfigurationFromServer()
    {
        if (Container.GetConfiguration<int>("KTM_SYSTEM") != (int)KtmsType.RetailOil)
            return;
        // Both serials are encoded once, outside the loop, so every retry resends the same values.
        var rsa = new RSA(ConfigurationManager.AppSettings["PublicKey"]);
        var esceret = rsa.Encode(Container.GetConfiguration<string>("Agas_ESerial"));
        var psecret = rsa.Encode(Container.GetConfiguration<string>("Agas_PSerial"));
        // Retries every 5 seconds with no attempt limit. The request, `Wait` and `Result` sit
        // outside the try, so an exception from the call itself propagates instead of retrying.
        while (true)
        {
            var httpCallToServer = HttpCall.CreateNewHttpCallWithSsl().AddUrl(Container.GetConfiguration<string>("KTM_SERVER_CONFIG_URL")).AddContent(new
            {
                eserial = esceret,
                pserial = psecret,
            }, "application/json").CallAsync(HttpMethod.Post);
            httpCallToServer.Wait();
            var response = httpCallToServer.Result;
            httpCallToServer.Dispose();
            Console.WriteLine(response.Message);
            try
            {
                // A null `Data` is treated as failure: the exception thrown here is caught below
                // and triggers a retry.
                var data = response.GetContent<AlsavoResponse>();
                if (data.Data == null)
                {
                    Logger.Error("[GetConfigurationFromServer]: {0}", data.Message);
                    throw new HttpCallException(data.Message);
                }

                // Serializing `Data` and deserializing it again turns the untyped payload into a
                // `StationConfig`.
                var stationConfig = JsonConvert.DeserializeObject<StationConfig>(
                    JsonConvert.SerializeObject(data.Data));
                // `IpKtms` is required because it becomes `Agas_Host`, which `ConfigSerial` and
                // `UpdateStationIp` compare with the local IP.
                if (string.IsNullOrEmpty(stationConfig.IpKtms))
                {
                    throw new ArgumentNullException(nameof(stationConfig));
                }

                // All keys are written only after both checks pass, so a rejected response leaves
                // the configuration untouched before the retry. The values mix server data, app
                // settings and fixed values.
                Container.Configuration["PORT"] = ConfigurationManager.AppSettings["SignalR_Port"];
                Container.Configuration["ZaltalioSqlCon"] = string.Empty;
                Container.Configuration["AgasSqlCon"] = stationConfig.AgasDbConnection;
                Container.Configuration["POS_ID"] = stationConfig.StationId;
                Container.Configuration["POS_CODE"] = stationConfig.StationCode;
                Container.Configuration["POS_NAME"] = stationConfig.StationName;
                Container.Configuration["COMPANY_CODE"] = stationConfig.CompanyCode;
                Container.Configuration["Agas_Host"] = stationConfig.IpKtms;
                Container.Configuration["IS_ACTIVE_LOYALTY"] = 0;
                Container.Configuration["BANK_ID"] = "458196";
                Container.Configuration["BANK_NAME"] = "Ngân hàng Quân Đội MB";
                Container.Configuration["BANK_SHORT_NAME"] = "MB Bank";
                Container.Configuration["BANK_LOGO"] = "https://api.vietqr.io/img/TCB.png";
                Container.Configuration["QRCODE_DURATION"] = 0;
                Container.Configuration["IsPushToSignalrData"] = true;
                Container.Configuration["SystemEnvironment"] =
                    ConfigurationManager.AppSettings["SystemEnvironment"];
                Container.Configuration["LogScannerInterval"] =
                    ConfigurationManager.AppSettings["LogScannerInterval"];
                Container.Configuration["POS_USERNAME"] = stationConfig.Username;
                Container.Configuration["POS_PASSWORD"] = stationConfig.Password;
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                Task.Delay(5000).Wait();
                Console.WriteLine("Retry get configuration from server");
                continue;
            }

            // Reached only when the whole try block succeeds.
            break;
        }
    }

    /// <summary>
    /// The `||` chain stops early: with an empty IP no configuration key is read. Otherwise
    /// `Agas_Host`, `SystemEnvironment` and `KTM_SYSTEM` must exist, or `GetConfiguration` throws.
    /// </summary>
    public void UpdateStationIp()
    {
        if(string.IsNullOrEmpty(_currentIp)
           || _currentIp == Container.GetConfiguration<string>("Agas_Host")
           || Container.GetConfiguration<string>("SystemEnvironment") == "DEV" || Container.GetConfiguration<int>("KTM_SYSTEM") == (int)KtmsType.TrueUp)
            return;
        var httpCall =  HttpCall.CreateNewHttpCallWithSsl().AddUrl( ConfigurationManager.AppSettings["UpdateIpZaltalioStationUrl"]).AddContent(
            new

            {
                ip =_currentIp,
                ContractCode = Container.GetConfiguration<string>("COMPANY_CODE"),
                StationCode = Container.GetConfiguration<string>("POS_CODE")
            }, "application/json").CallAsync(HttpMethod.Post);
        // `Result` blocks until the POST completes and rethrows its failure.
        Logger.Info("[Configuration]: {0}", httpCall.Result.Message);
    }
    
    /// <summary>
    /// `DapperContext` is registered as a singleton first, so any component whose constructor takes
    /// it gets the shared instance. Then each loaded type marked with `ComponentAttribute` is
    /// registered as transient and built once.
    /// </summary>
    public void ComponentConfiguration()
    {
        Container.RegisterSingleton(() => new DapperContext());
        // Find all types (classes) that have the ComponentAttribute
        var assemblies = AppDomain.CurrentDomain.GetAssemblies();
        foreach (var assembly in assemblies)
        {
            // Only assemblies already loaded into the AppDomain are scanned.
            foreach (var type in assembly.GetTypes())
            {
                if (type.GetCustomAttributes(typeof(ComponentAttribute), inherit: true).Length > 0)
                {
                    // The returned instance is discarded; the call matters for the registration it
                    // leaves in `Container`.
                    CreateComponent(type);
                }
            }
        }
    }

    /// <summary>
    ///  Before this method, make sure the register singleton and transient must finish
    /// </summary>
    public void InitGlobalData()
    {
        // For each type marked with `GlobalDataAttribute`, every public static property gets a
        // fresh object from its type's public parameterless constructor. These objects come from
        // `Activator.CreateInstance`, not from `Container`.
        var assemblies = AppDomain.CurrentDomain.GetAssemblies();
        foreach (var assembly in assemblies)
        {
            foreach (var type in assembly.GetTypes())
            {
                if (type.GetCustomAttributes(typeof(GlobalDataAttribute), inherit: true).Length > 0)
                {
                    var properties = type.GetProperties(BindingFlags.Public | BindingFlags.Static);
                    foreach (var property in properties)
                    {
                        // Create instance of the class and set the property
                        property.SetValue(null, Activator.CreateInstance(property.PropertyType));
                    }
                }
            }
        }
    }

    /// <summary>
    /// The first run is at the next local midnight, then every 24 hours; for example, at 22:30 the
    /// first delay is 1h30m. `MAX_FILE_LOG` is read on each run, and the trace limit is 1.5 times
    /// it, rounded down: 10 gives 15, and 7 gives 10.
    /// </summary>
    public void InitClearLog()
    {
        var now = DateTime.Now;
        var tomorrow = new DateTime(now.Year, now.Month, now.Day, 0, 0, 0, DateTimeKind.Local);
        tomorrow = tomorrow.AddDays(1);
        _cleanupTimer = new Timer(_ =>
        {
            Logger.Info("-------ClearLog-----------");
            try
            {
                LoggerFactory.CleanupLogFilesFromConfig(Container.GetConfiguration<int>("MAX_FILE_LOG"));
                LoggerFactory.CleanupTraceLogFilesFromConfig((int)Math.Floor(Container.GetConfiguration<int>("MAX_FILE_LOG")*1.5));
            }
            catch (Exception e)
            {
                // Errors are logged here, so a failed cleanup does not stop later runs.
                Logger.Error(e.Message);
            }
        }, null, tomorrow - now, TimeSpan.FromDays(1));
    }

    /// <summary>
    /// Thread-safe caches shared by all calls, so the attribute check and the constructor choice
    /// run once per type.
    /// </summary>
    private static readonly ConcurrentDictionary<Type, ConstructorInfo> ConstructorCache = new();
    private static readonly ConcurrentDictionary<Type, bool> IsRepositoryCache = new();
    private static readonly CustomLogger Logger = LoggerFactory.CreateLogger(typeof(ConfigurationProject));
    
    /// <summary>
    /// A type already registered is only resolved: a singleton returns its shared instance, a
    /// transient gets a new one. Otherwise a transient factory is registered and resolved at once,
    /// so the first call both registers and builds. Plain types prefer a parameterless constructor
    /// and otherwise take the first public one. Types marked with `RepositoryAttribute` are built
    /// from their single concrete implementation.
    /// </summary>
    public static object CreateComponent(Type type)
    {
        // Kiểm tra Container
        if (Container.IsExistComponent(type))
        {
            return Container.Resolve(type);
        }

        // Kiểm tra RepositoryAttribute
        var isRepository = IsRepositoryCache.GetOrAdd(type, t => t.GetCustomAttributes(typeof(RepositoryAttribute), true).Length > 0);
        if (!isRepository)
        {
            // If the factory throws for a type with no public constructor, nothing is cached, so
            // the next call tries again.
            var constructor = ConstructorCache.GetOrAdd(type, t =>
            {
                var constructors = t.GetConstructors();
                if (constructors.Length == 0)
                {
                    throw new InvalidOperationException($"Type {t.FullName} does not have a public constructor.");
                }
                // Ưu tiên constructor không tham số
                return constructors.FirstOrDefault(c => c.GetParameters().Length == 0) ?? constructors[0];
            });

            // Đăng ký phụ thuộc
            Container.RegisterTransient(type, () => CreateInstance(type, constructor));
            // The factory registered just above builds a fresh instance through `CreateInstance`
            // on every resolve.
            return Container.Resolve(type);
        }

        // The implementation is searched for again on each resolve, not once at registration.
        Container.RegisterTransient(type, () => GetRepositoryCreator(type));
        return Container.Resolve(type);
    }

    /// <summary>
    /// Each parameter goes through `CreateComponent`, so its type is registered on first use, and
    /// registered singletons are shared.
    /// </summary>
    private static object CreateInstance(Type type, ConstructorInfo constructor)
    {
        var parameters = constructor.GetParameters();
        var parameterInstances = new object[parameters.Length];

        for (var i = 0; i < parameters.Length; i++)
        {
            parameterInstances[i] = CreateComponent(parameters[i].ParameterType);
        }

        return constructor.Invoke(parameterInstances);
    }

    /// <summary>
    /// Searches only the assembly that declares `type`, counting `type` itself if it is a concrete
    /// class. Exactly one match is required. Unlike the plain path, it takes the first public
    /// constructor, with no preference for a parameterless one.
    /// </summary>
    private static object GetRepositoryCreator(Type type)
    {
        var concreteTypes = Assembly.GetAssembly(type)?
            .GetTypes()
            .Where(t => type.IsAssignableFrom(t) && t.IsClass && !t.IsAbstract)
            .ToArray();

        if (concreteTypes is { Length: 0 })
        {
            throw new InvalidOperationException($"No concrete implementation found for {type.FullName}.");
        }

        if (concreteTypes is { Length: > 1 })
        {
            throw new InvalidOperationException($"Multiple implementations found for {type.FullName}.");
        }

        var concreteType = concreteTypes[0];
        var constructor = concreteType.GetConstructors().FirstOrDefault()
                          ?? throw new InvalidOperationException($"Type {concreteType.FullName} has no public constructor.");

        var parameters = constructor.GetParameters();
        var parameterInstances = new object[parameters.Length];

        for (var i = 0; i < parameters.Length; i++)
        {
            parameterInstances[i] = CreateComponent(parameters[i].ParameterType);
        }

        return constructor.Invoke(parameterInstances);
    }

    /// <summary>
    /// Returns the first IPv4 unicast address of the first interface that is up and named "Wi-Fi"
    /// or starting with "Ethernet", in the order `GetAllNetworkInterfaces` lists them. Returns ""
    /// when none match.
    /// </summary>
    private string GetIpconfig()
    {
        foreach (var ni in NetworkInterface.GetAllNetworkInterfaces())
        {
            if (ni.OperationalStatus != OperationalStatus.Up) continue;
            if (ni.Name != "Wi-Fi" && !ni.Name.StartsWith("Ethernet")) continue;

            Console.WriteLine($"Interface: {ni.Name}");
            Console.WriteLine($"  Type: {ni.NetworkInterfaceType}");
            Console.WriteLine($"  Status: {ni.OperationalStatus}");

            // Duyệt qua danh sách địa chỉ IP của giao diện mạng
            foreach (var addrInfo in ni.GetIPProperties().UnicastAddresses)
            {
                if (addrInfo.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork) // IPv4
                {
                    
                    return addrInfo.Address.ToString();
                    
                }
            }
            Console.WriteLine();
        }

        return string.Empty;
    }
}
