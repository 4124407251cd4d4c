/*
 * Reads and writes pump setup data with Dapper queries, mostly against the CHXD schema. Every
 * method opens its own connection through DapperContext.CreateZaltalioConnection and disposes it
 * when it returns, so nothing is shared between calls except the injected dependencies. One query
 * lists active pumps with their product and latest sale price for the configured POS, and another
 * lists water IDs from open shift records. The remaining methods insert, delete, test and list
 * rows of CHXD.Device2Pump, which pair a device id with a pump value. The insert takes one id from
 * CommonRepository per pump before writing.
 */
using JALBEZA;
using Dapper;
using EvvaVio.Config;
using EvvaVio.Context;
using EvvaVio.Model;
using EvvaVio.Model.Configuration;
using EvvaVio.Repository.Interface;
using Serilog;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EvvaVio.Repository
{
    public class PumpConfigRepository : IPumpConfigRepository
    {
        /// <summary>
        /// Used only to get a fresh id for each inserted Device2Pump row.
        /// </summary>
        private readonly CommonRepository _commonRepository;
        private readonly DapperContext _dapperContext;

        public PumpConfigRepository(CommonRepository commonRepository,
                             DapperContext dapperContext)
        {
            _commonRepository = commonRepository;
            _dapperContext = dapperContext;
        }
        /// <summary>
        /// Joins each pump to its tank and product, then left-joins a price subquery. That subquery
        /// keeps TPrice rows of type PC1 or PC3 with SrcID -1, takes each row at the latest D for
        /// its class, destination and water, and keeps only destinations equal to the Grp of the
        /// current POS. Because the join is a left join, a pump with no such price still comes back
        /// without a price. Only pumps with UseTDH = 1 and PStatus = 1 are returned, ordered by
        /// TDHID.
        /// </summary>
        public async Task<List<PumpConfig>> GetPumpConfigAvailable()
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                string sql = @"Select Pump.I as PumpId,
                                          Pump.ShortN as PumpName,
                                          P.I as ProductId,
                                          P.C as ProductCode,
                                          P.N as ProductName,
                                          P.CommonCode as ProductColor,
                                          Pump.TDHID as PumpNo,
                                          price.SalePrice
                                   From CHXD.Pump 
                                   Inner join CHXD.Tank on tank.I = pump.Tank
                                   Inner join MD.P on P.I = Tank.P
                                   Left JOIN (
                                    SELECT DISTINCT 
                                        WaterID, 
                                        D AS NgayHieuLuc, 
                                        i7 AS SalePrice 
                                      FROM CHXD.TPrice
                                      INNER JOIN (
                                        SELECT waterClass AS Class1,
                                               dstID AS Dst1,
                                               waterID AS water1,
                                               MAX ( D ) AS MDate 
                                        FROM CHXD.TPrice 
                                        WHERE T IN ( 'PC1', 'PC3' ) 
                                          AND SrcID =- 1 
                                        GROUP BY waterClass, dstID, waterID) MaxDate 
                                          ON waterClass = Class1 
                                          AND dstID = dst1 
                                          AND waterID = water1 
                                          AND TPrice.D= MaxDate.MDate
                                      INNER JOIN ( SELECT Grp FROM CHXD.POS WHERE POS.I= @posId ) Region ON TPrice.DstID= Region.Grp 
                                      WHERE T IN ( 'PC1', 'PC3' ) 
                                        AND SrcID =- 1 ) price on price.WaterID = p.I 
                                   Where Pump.UseTDH = 1 and Pump.PStatus = 1
                                   Order by Pump.TDHID asc";

                // The POS id comes from configuration as a string and fills @posId in the Region
                // subquery.
                return (await connection.QueryAsync<PumpConfig>(sql, new
                {
                    posId = Container.GetConfiguration<string>("POS_ID"),
                })).ToList();
            }
        }
        public async Task<List<long>> GetPumpConfigsWithShift()
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                // Returns each WaterID once, in ascending order, from WS1 rows with ET = 1 and E =
                // '5600' whose joined shift has WStatus 0.
                string sql = @"Select distinct T.WaterID                                       
                                   from CHXD.T2011 T 
                                   Inner join WShift W ON T.WShift = W.I 
                                                       And T.T = 'WS1' 
                                                       And T.ET = 1 
                                                       And T.E = '5600'
                                   Where WStatus = 0
                                   Order by T.WaterID asc";
                return (await connection.QueryAsync<long>(sql)).ToList();
            }
        }
        public async Task<bool> UpdatePumpConfigsToDeviceId(List<long> pumpConfigId, string deviceId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                List<DynamicParameters> listParam = new List<DynamicParameters>();

                // DeviceId, SysD and Name are set once and shared by every row; the loop below
                // changes only Id, Code and Pumps.
                var param = new DynamicParameters();
                param.Add(@"DeviceId",          deviceId);
                param.Add(@"SysD",              localsetting.SQLgetDate());
                param.Add(@"Name",              string.Empty);

                foreach (var pump in pumpConfigId)
                {
                    // Ids are fetched one at a time with an await per pump, so n pumps cost n
                    // calls before any insert runs.
                    var id = await _commonRepository.GetAutoIncrementId();
                    param.Add(@"Id",              id);
                    param.Add(@"Code",            id);
                    param.Add(@"Pumps",           pump);

                    // A new DynamicParameters is built from the shared object after each pump's
                    // values are added. Adding param itself would put the same object in the list
                    // n times, all holding the last pump's values.
                    listParam.Add(new DynamicParameters(param));
                }

                string sql = @"Insert into CHXD.Device2Pump(I, C, N, DeviceId, Pumps, SysD, SysV)
                                   values(@Id, @Code, @Name, @DeviceId, @Pumps, @SysD, 1)";

                // Given a list, Dapper runs the insert once per element and sums the affected
                // rows. For 3 pumps it reports 3 rows, and for an empty list it runs nothing and
                // returns 0.
                int countRow = await connection.ExecuteAsync(sql, listParam);
                // True when at least one row was inserted. An empty pump list gives false.
                return countRow > 0;
            }
        }
        public async Task<bool> DeletePumpConfigsWithDeviceId(List<long> pumpConfigIds, string deviceId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                // Dapper expands the list parameter into one value per item. Rows are removed only
                // when both the pump and the device match.
                var sql = @"Delete from CHXD.Device2Pump where Pumps in @pumpConfigIds and DeviceId = @DeviceId";
                var countRow = await connection.ExecuteAsync(sql, new
                {
                    pumpConfigIds,
                    deviceId
                });
                // False when no row matched, for example when the pair was never inserted.
                return countRow > 0;
            }
        }
        public async Task<bool> IsDeviceToPumpExist(string deviceId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                // The CASE turns the EXISTS test into 1 or 0, which Dapper maps to true or false.
                string sql = @"Select case when 
                                          exists(Select 1 
		                                          from CHXD.Device2Pump 
		                                          Where deviceId = @deviceId) 
                                          then 1 else 0 end";

                return await connection.QueryFirstOrDefaultAsync<bool>(sql, new
                {
                    deviceId
                });
            }
        }
        public async Task<List<long>> GetPumpConfigWithDeviceId(string deviceId)
        {
            using (IDbConnection connection = _dapperContext.CreateZaltalioConnection())
            {
                // Returns one value per matching row, in no set order and without removing
                // duplicates. An unknown device gives an empty list.
                string sql = @"Select Pumps from CHXD.Device2Pump where deviceId = @deviceId";

                return (await connection.QueryAsync<long>(sql, new
                {
                    deviceId
                })).ToList();
            }
        }
    }
}
