/*
 * Reads e-invoice settings for a POS from the Zaltalio database, with one connection per call.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.Configuration;
using EvvaVio.Repository.Interface;
using System;
using System.Threading.Tasks;
using EvvaVio.Config;

namespace EvvaVio.Repository
{
    public class EInvoiceRepository : IEInvoiceRepository
    {
        private readonly DapperContext _context;

        public EInvoiceRepository(DapperContext context)
        {
            _context = context;
        }

        public async Task<bool> IsPermissionExportInvoice(long posId)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                try
                {
                    // A null pclass becomes 0, and a missing row yields the int default 0, so only
                    // a stored 1 gives true. Errors are written to the console and rethrown.
                    var result = await connection.QueryFirstOrDefaultAsync<int>(@"Select coalesce(pclass, 0) from CHXD.EINVCFG where POS = @posId", new { posId = posId});
                    return result == 1;
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                    throw;
                }
            }
        }

        public async Task<SeriConfig> GetSeriInvoiceConfigByPosId(long posId)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                // Only series with einvType 1 are read; C and N map to Code and Name, and the
                // result is null when the POS has none.
                var config = await connection.QueryFirstOrDefaultAsync<SeriConfig>(@"Select C Code,N Name From EInvSeri Where POS = @posId and einvType = 1", new { posId = posId});
                return config;
            }
        }
    }
}
