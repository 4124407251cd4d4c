/*
 * Lists the products recorded for a work shift at this POS, each with its current selling price,
 * using one query on the Zaltalio database.
 */
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.Transaction;
using EvvaVio.Repository.Interface;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EvvaVio.Config;
using ADODB;

namespace EvvaVio.Repository
{
    public class ProductRepository : IProductRepository
    {
        private readonly DapperContext _context;

        public ProductRepository(DapperContext context)
        {
            _context = context;
        }
        public async Task<List<Product>> GetOtherProducts(string workShiftId)
        {
            using (var connection = _context.CreateZaltalioConnection())
            {
                // A T2011 row links to a product through either i16 or waterId. The price subquery
                // is the same latest-PC1 lookup that PriceRepository uses for single products, and
                // its inner join drops any product without such a price. Products in group 11, or
                // in groups whose Parent is '11', are excluded. GROUP BY collapses repeated shift
                // rows into one row per POS and product, and the list is sorted by POS code, then
                // product code.
                var products = await connection.QueryAsync<Product>(@"
                SELECT p.I ProductId, 
                       p.c ProductCode,
                       p.n ProductName,
                       p.ConvFactor,
                       price.DONGIA Price
                FROM CHXD.T2011 t1
                LEFT JOIN MD.P p ON p.I = t1.i16 or p.I = t1.waterId
                LEFT JOIN MD.PGrp1 on p.Grp1 = PGrp1.I
                INNER JOIN CHXD.Pos pos ON pos.I = t1.DSTID
                INNER JOIN (
                    SELECT TP.WATERID, 
                           TP.I7 DONGIA
                    FROM TPrice TP 
                    INNER JOIN ( 
                        SELECT Distinct waterID, Max(D) MD
                        FROM TPrice 
                        WHERE srcID = -1 
                          And Fin = 1 
                          And dstId = (SELECT GRP FROM POS WHERE I = @posId) 
                          And T = 'PC1' 
                          And D <= @currentDate
                        Group By waterID ) MaxP 
                        On MaxP.WaterID = TP.WaterID And MaxP.MD=TP.D 
                    WHERE srcID = -1 
                      And Fin = 1 
                      And dstId = (SELECT GRP FROM POS WHERE I= @posId) 
                      And T='PC1' 
                      And D <= @currentDate)price 
                    on price.WATERID = p.I
                WHERE t1.T = 'WS1' and pos.EStatus = 1 and p.c is not null and p.PStatus = 1 and t1.Wshift = @workShift
                AND (Pgrp1.I <> 11 and Pgrp1.Parent <> '11')
                GROUP BY pos.C, p.c, p.n, price.DONGIA, p.ConvFactor, p.I
                ORDER BY pos.C, p.c ASC",
                    new { currentDate = JALBEZA.localsetting.SQLgetDate(), posId = Container.GetConfiguration<string>("POS_ID"), workShift = workShiftId});
                // An empty list is returned when nothing matches.
                return products.AsList();
            }
        }
    }
}
