/*
 * Customer lookups on the Zaltalio database. Each method opens its own connection through
 * DapperContext, runs one query and maps the first row by its column aliases, or returns null when
 * nothing matches. FindCustomerByBritetorId also reads POS_ID from Container.Configuration to
 * limit matches to this POS's contracts.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Transaction;
using EvvaVio.Repository.Interface;
using System;
using System.Threading.Tasks;
using EvvaVio.Config;
using ADODB;

namespace EvvaVio.Repository
{
    public class CustomerRepository : ICustomerRepository
    {
        private readonly DapperContext _context;

        public CustomerRepository(DapperContext context)
        {
            _context = context;
        }

        /// <summary>
        /// Matches britetorId against PLXID, phone or tax code, for this POS only, within the contract
        /// date range; of several matches, the first by the ORDER BY wins.
        /// </summary>
        public async Task<Customer> FindCustomerByBritetorId(string britetorId, long tranDate)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                // DateTo is widened by 86399 so that a transaction at any second of the contract's
                // last day still matches: with DateTo 1000, a tranDate of 87399 passes and 87400
                // does not. In the ORDER BY, a DLevel of 0 ranks like 3, after levels 1 and 2, and
                // ties go to the higher RiskCategory. PricingGrp comes from the contract unless
                // that value is -1 or null, in which case the customer's own group is used. The
                // Nationality column fills EmailAddress.
                var customer = await connection.QueryFirstOrDefaultAsync<Customer>(@"SELECT
                                      v_Customer.I as Id,
                                      v_Customer.TAXCODE TaxNumber,
                                      v_Customer.N as Name,
                                      v_Customer.PLXID,
                                      v_Customer.C as CustomerCode,
                                      v_Customer.Nationality EmailAddress,
                                      v_Customer.Address,
                                      v_Customer.tel Phone,
                                      Role,
                                      Cust2POS.CLimit,
                                      Cust2POS.CLimitGrace,
                                      Cust2POS.CPeriodGrace,
                                      Cust2POS.Stopper,
                                      Cust2Pos.DLevel,
                                      Cust2POS.CreditI CreditId,
                                      Cust2POS.I ContractNo,
                                      CASE 
	                                      WHEN Cust2POS.PricingGrp = -1 or Cust2POS.PricingGrp is null THEN v_Customer.PricingGrp
	                                      ELSE Cust2POS.PricingGrp
                                      END as PricingGrp
                                    FROM
                                      CHXD.v_Cust2POS Cust2POS
                                      INNER JOIN CHXD.v_Customer ON Cust2POS.Cust= v_Customer.I
                                      INNER JOIN MD.CreditArea ON Role = CreditArea.I 
                                    WHERE
                                      DateFrom <= @tranDate 
                                      AND DateTo + 86399 >= @tranDate 
                                      AND Cust2POS.POS= @posId 
                                      AND (v_Customer.PLXID = @britetorId or v_Customer.tel = @britetorId or v_Customer.TAXCODE = @britetorId)
                                    ORDER BY
                                      ( SELECT CASE DLevel WHEN 0 THEN 3 ELSE DLevel END ),
                                      RiskCategory DESC", new {tranDate = tranDate, britetorId = britetorId, posId = Container.GetConfiguration<string>("POS_ID")});
                return customer;
            }
        }

        /// <summary>
        /// Returns tax code, name and address only for an active customer (EStatus 1) that has a
        /// tax code, and null otherwise. Nationality is read into EmailAddress here as well.
        /// </summary>
        public async Task<TaxInfo> GetTaxWithCustomerId(string customerId)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                var tax = await connection.QueryFirstOrDefaultAsync<TaxInfo>(@"SELECT TaxCode TaxNumber, N Name, Address, Nationality EmailAddress
			                         FROM MD.Customer 
			                         WHERE EStatus = 1 
			                         and TaxCode is not null 
			                         AND I = @customerId", new { customerId = customerId});
                
                return tax;
            }
        }
        
        
        /// <summary>
        /// Uses the same columns and filter as GetTaxWithCustomerId but is keyed on Plxid instead
        /// of I. If several active customers share the Plxid, the first row returned is used.
        /// </summary>
        public async Task<TaxInfo> GetTaxWithBritetorId(string plxid)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                var tax = await connection.QueryFirstOrDefaultAsync<TaxInfo>(@"SELECT TaxCode TaxNumber, N Name, Address, Nationality EmailAddress
			                         FROM MD.Customer 
			                         WHERE EStatus = 1 
			                         and TaxCode is not null 
			                         AND Plxid = @plxid", new { plxid = plxid});
                
                return tax;
            }
        }
        
        /// <summary>
        /// Uses the same filter as GetTaxWithBritetorId, so a customer without a tax code yields null
        /// here too.
        /// </summary>
        public async Task<string> GetCustomerId(string plxid)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                var customerId = await connection.QueryFirstOrDefaultAsync<string>(@"SELECT I
			                         FROM MD.Customer 
			                         WHERE EStatus = 1 
			                         and TaxCode is not null 
			                         AND Plxid = @plxid", new { plxid = plxid});
                
                return customerId;
            }
        }
    }
}
