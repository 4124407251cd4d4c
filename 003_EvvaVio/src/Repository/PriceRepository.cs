/*
 * Looks up prices in the Zaltalio TPrice tables for the POS stored as POS_ID in
 * Container.Configuration, as of JALBEZA.localsetting.SQLgetDate(). The queries share one pattern:
 * a subquery finds the latest date D per product for a price type, and joining back on that date
 * keeps only the current rows.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.MasterData;
using EvvaVio.Repository.Interface;
using System;
using System.Threading.Tasks;
using EvvaVio.Config;
using ADODB;

namespace EvvaVio.Repository
{
    public class PriceRepository : IPriceRepository
    {
        private readonly DapperContext dapperContext;

        public PriceRepository(DapperContext dapperContext)
        {
            this.dapperContext = dapperContext;
        }

        public async Task<dynamic> GetPriceByProduct(long productId)
        {
            using (var connection = dapperContext.CreateZaltalioConnection())
            {
                // Takes PC1 rows with srcID -1 and Fin 1 for the POS's group. The result is a
                // dynamic row with I, WATERID, DONGIATT, PERVAT, TBVMT and DONGIA, or null for a
                // product without such a price.
                return await connection.QueryFirstOrDefaultAsync<dynamic>(@"SELECT TP.I, TP.WATERID, TP.I1 DONGIATT, TP.I3 PERVAT, TP.I4 TBVMT, TP.I7 DONGIA
            FROM TPrice TP 
               INNER JOIN
               ( 
               SELECT Distinct waterID, Max(D) MD
               FROM TPrice 
               WHERE srcID = -1 And Fin = 1 And dstId = (SELECT GRP FROM POS WHERE I = @posId) And T = 'PC1' And D<=@currentDate
               Group By waterID 
               ) MaxP On MaxP.WaterID=TP.WaterID And MaxP.MD=TP.D 
               WHERE srcID=-1 And Fin = 1 And dstId=(SELECT GRP FROM POS WHERE I= @posId) And T='PC1' And D<=@currentDate
               And TP.WaterID = @productId",
                    new { productId = productId, posId = Container.GetConfiguration<string>("POS_ID"), currentDate = JALBEZA.localsetting.SQLgetDate() });
            }
        }

        public async Task<PriceInfo> GetPriceByProductAndCustomer(long productId, Customer customer)
        {
            // The discount source depends on the customer's DLevel. For "0" it is the latest
            // unexpired PC8 row for the customer's pricing group at the POS's MAR; otherwise it is
            // the contract discounts in v_CustContractDiscount for customer.CreditId. Both
            // branches produce DisWater and Dis columns, so the main query can join either one.
            var disSql = customer.DLevel == "0" ? @"SELECT waterId AS DisWater,
						   i2 AS Dis 
					FROM CHXD.TPrice
					INNER JOIN (
						SELECT waterId AS water2,
							   MAX ( D ) AS D2 
						FROM CHXD.TPrice 
						WHERE T = 'PC8' 
						AND D <= @tranDate 
						AND srcID = ( SELECT PricingGrp 
						              FROM CHXD.v_Customer WHERE I = @customerId)  
						AND ( i10 IS NULL OR i10 >= @tranDate) 
						AND ( dstID = ( SELECT MAR FROM CHXD.POS WHERE I = @posId) AND waterID = @productId ) 
						GROUP BY waterID 
						) M2 ON waterId = water2 AND D = D2 
					WHERE T = 'PC8' 
					AND D <= @tranDate AND srcID = @pricingGrp 
					AND dstID = ( SELECT MAR FROM CHXD.POS WHERE I = @posId ) 
					AND ( i10 IS NULL OR i10 >= @tranDate )" : @"Select P As DisWater, Discount As Dis From CHXD.v_CustContractDiscount Where FK= @creditId";

            // Keeps the latest unexpired PC1 or PC3 row per class, source, destination and
            // product, where a null i10 means no expiry. The price is i7 less the discount, and a
            // missing discount counts as 0: i7 25000 with Dis 500 gives 24500. Rows for the
            // customer's pricing group qualify, and so do general rows with srcId -1 unless
            // pricingGrp is -1. The destination must be -1 or the POS's Grp.
            var query = $@"SELECT TPL.I PriceId, i7 - COALESCE ( Dis, 0 ) price
							FROM (
								SELECT TPrice.* 
								FROM CHXD.TPrice
								INNER JOIN (
									SELECT waterClass, srcID, dstID, waterID, MAX ( D ) AS MD 
									FROM CHXD.TPrice 
									WHERE T IN ( 'PC1', 'PC3' ) 
									AND D <= @tranDate  
									AND ( i10 IS NULL OR i10 >= @tranDate) 
									GROUP BY waterClass, srcID, dstID, waterID 
								 ) MaxDate ON TPrice.D= MaxDate.MD AND TPrice.waterClass= MaxDate.waterClass 
									AND TPrice.srcID= MaxDate.SrcID AND TPrice.dstID= maxDate.dstId 
									AND TPrice.waterID= maxDate.waterID AND TPrice.T IN ( 'PC1', 'PC3' )) TPL
							LEFT JOIN ({disSql}) Dis ON waterID = DisWater
							INNER JOIN CHXD.v_Pa ON waterID = v_Pa.I
							INNER JOIN MD.PGrp1 ON v_Pa.Grp1= PGrp1.I 
							WHERE srcClass = '13110' 
							AND dstClass = '101015' 
							AND waterClass = '51111' 
							AND ((@pricingGrp <> -1 and srcId = -1) or srcID = @pricingGrp)
							AND (dstID = -1 OR dstID = (SELECT Grp FROM CHXD.POS WHERE I = @posId))  
							AND waterID = @productId";

            using (var connection = dapperContext.CreateZaltalioConnection())
            {
                var price = await connection.QueryFirstOrDefaultAsync<PriceInfo>(query,
                    new { productId = productId, customerId = customer.Id, pricingGrp = customer.PricingGrp, posId = Container.GetConfiguration<string>("POS_ID"), tranDate = JALBEZA.localsetting.SQLgetDate(), creditId = customer.CreditId});
                return price;
            }
        }

        public async Task<bool> CheckDiscountEvent(string productCode)
        {
            using (var connection = dapperContext.CreateZaltalioConnection())
            {
                // True when the product code has an active ProductDiscount link to an active event
                // whose EffDate to ExpDate range, both ends included, covers the current date.
                var result = await connection.QueryFirstOrDefaultAsync<int>(@"
	                  Select case when Exists (Select 1 From md.DiscountEvent event
	                           INNER JOIN MD.ProductDiscount pdiscount ON event.I = pdiscount.DiscountEvent
	                           Inner Join MD.P ON p.I = pdiscount.P
	                  Where p.C = @productCode and pdiscount.Status = 1 and event.Status = 1
	                  and event.EffDate <= @tranDate and event.ExpDate >= @tranDate) then 1 else 0 end
	                  ",new {productCode = productCode, tranDate = JALBEZA.localsetting.SQLgetDate()});
                return result == 1;
            }
        }
    }
}
