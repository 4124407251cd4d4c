/*
 * Reads and writes the database through Dapper. Each method opens its own connection from
 * DapperContext and disposes it when done. The lookups cover transaction-type defaults, tax-number
 * search, a batch's transaction and order rows, customer contracts, remaining quota, used credit
 * and overdue documents. Several of them filter by the POS_ID setting, read from the configuration
 * container at call time. InsertTransactionData is the only public method that writes, copying a
 * batch from views into GL2011 and PETW. Each successful copy is recorded through the private
 * InsertSqlLog.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using JALBEZA;
using Dapper;
using EvvaVio.Config;
using EvvaVio.Context;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Transaction;
using EvvaVio.Repository.Interface;
using EvvaVio.Utils;

namespace EvvaVio.Repository
{
    public class TransactionRepository : ITransactionRepository
    {
        private readonly DapperContext _dapperContext;
        /// <summary>
        /// Matches one character in U+00C0–U+01FF or U+1EA0–U+1EFF. GetTaxCode treats a match as a
        /// reason to send its search text as Unicode rather than ANSI.
        /// </summary>
        private const string VietnamesePattern = @"[\u00C0-\u01FF\u1EA0-\u1EFF]";
        /// <summary>
        /// The number of numbered columns that GetTransactionData puts in its select list.
        /// </summary>
        private const int C_MAX_TR_I = 10;
        /// <summary>
        /// The prefix for those column names. Together with the count it yields i1,i2,...,i10.
        /// </summary>
        private const string Property = "i";

        public TransactionRepository(DapperContext dapperContext)
        {
            _dapperContext = dapperContext;
        }

        /// <summary>
        /// Returns the first configuration row for the transaction type code as a dynamic object
        /// whose members carry the SQL aliases (TT, E, ET, SrcClass, AmtSyntax and so on). Returns
        /// null when the type has no row with Integration 1, 2 or 3. Rows are ordered by T2E.C, so
        /// when several match, the one with the smallest T2E.C wins.
        /// </summary>
        public async Task<dynamic> GetDefaultDataTCode(string transactionType)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            // The Coalesce calls give the two syntax columns and the two label columns fixed
            // fallbacks, so callers get a value for them even when the stored column is null.
            return await connection.QueryFirstOrDefaultAsync<dynamic>(@"SELECT TT.I TT, TTE.C E, T2E.Integration ET, 
                                          T2E.Dir, S.C SrcClass, D.C DstClass, W.C WaterClass, 
                                          T2E.TStage Stage, T2E.FinVal Fin, T2E.InvLevel, 
                                          T2E.CoGS, T2E.S1, T2E.S2, T2E.GLWATERFILTER, 
                                          Coalesce(TTE.AmtSyntax, 'N,>1,>,>,>,>') AmtSyntax, 
                                          Coalesce(WaterAmtLabel, 'Tiền hàng') WaterAmtLabel, 
                                          Coalesce(TTE.DisplayAmtSyntax, 'N,>1,>,>,>,>') DisplayAmtSyntax, 
                                          Coalesce(WaterDisplayAmtLabel, 'Tổng tiền') WaterDisplayAmtLabel, 
                                          TTE.waterparamDefs, W.ParamDefs
                                   FROM BOS.TT
                                   INNER JOIN BOS.T2E ON TT.I=T2E.T
                                   INNER JOIN BOS.TTE ON TTE.I=T2E.E
                                   INNER JOIN BOS.AY S ON S.I=TTE.SrcClass
                                   INNER JOIN BOS.AY D ON D.I=TTE.DstClass
                                   INNER JOIN BOS.AY W ON W.I=Coalesce(T2E.WaterClass2, TTE.WaterClass)
                                   WHERE TT.C = @transactionType And T2E.Integration In (1,3,2)
                                   Order By T2E.C", new {transactionType = transactionType});
        }

        /// <summary>
        /// Copies one batch from the POS views into GL2011 and then PETW. A failed insert is not
        /// logged to SQLLog; its error is printed and rethrown, so a failure in the first stops
        /// the second and the caller learns of it.
        /// </summary>
        public async Task InsertTransactionData(string batch)
        {
            // Copies every column of the view rows for the batch. No column list is given, so the
            // view's columns must line up in order with GL2011's.
            var queryToGl = @"Insert into GL2011 
                                   select * from v_GL_POS_2011 where B = @batch";

            // The target list here is explicit: PETW_POS_2011 must return exactly these 46 columns
            // in this order.
            var queryToPetW = @"Insert Into PETW (D,PETI,T,RefTab,B,DocType,ReceiptNumber,PR,billUoM,billQty,
                                                           VoC,StockType,Variant1,WH,WHCoGS,Branch,LTT,KG,L15,Dir,InvLevel,
                                                           FIN,Co1,CoGS,Amt,DispAmt,UNumber,GiaTruocThue,MucVat,GiaSauThue,
                                                           ChietKhau,GiaBanLe,MucBVMT,TienBVMT,NgayHD,MauHD,SeriHD,SoHD,
                                                           IUoM,IQty,LoaiHaoHut,HangDiDuong,PTNX,LoaiGiaoNhan,LoHang,RefI)
                                    select * from PETW_POS_2011 where B = @batch";

            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();

            // The two inserts share one connection and no transaction, so GL2011 rows from the
            // first step remain if the PETW step fails.
            try
            {
                await connection.ExecuteAsync(queryToGl, new {batch});
                // The log entry is written only after the insert succeeds, and it holds the
                // statement with its @batch placeholder, not the batch value. A failure inside
                // InsertSqlLog lands in the same catch, so it too stops the method before PETW is
                // touched.
                await InsertSqlLog(queryToGl, "I");
            }
            catch (Exception)
            {
                Console.WriteLine("Lỗi đồng bộ vào bảng GL");
                throw;
            }

            try
            {
                await connection.ExecuteAsync(queryToPetW, new {batch});
                await InsertSqlLog(queryToPetW, "I");
            }
            catch (Exception)
            {
                Console.WriteLine("Lỗi đồng bộ vào bảng PETW");
                throw;
            }
        }

        /// <summary>
        /// Returns up to 15 rows whose tax number (I14), name (I13) or email (I17) contains
        /// taxCode. For each tax number it keeps only its rows with the latest SysD, and orders
        /// them newest first. A null taxCode makes Regex.IsMatch throw ArgumentNullException. An
        /// empty one becomes %% and matches every row that has a tax number.
        /// </summary>
        public async Task<List<TaxInfo>> GetTaxCode(string taxCode)
        {
            var regexMatched = Regex.IsMatch(taxCode, VietnamesePattern);
            // A match sets IsAnsi to false, so the parameter goes as nvarchar and accented
            // characters are sent as Unicode; other text goes as varchar. The wildcards make this
            // a contains search: 0101 becomes %0101%.
            var likeQueryParam = new DbString { Value = "%" + taxCode + "%", IsAnsi = !regexMatched };

            // The inner query finds each tax number's latest SysD, and the join back on both
            // columns returns the full rows at that time. Two rows that share the same latest SysD
            // both come back.
            var query = @"SELECT TOP
                  15 t1.I14 TaxNumber,
                  t1.I13 OrgName,
                  t1.I15 Address,
                  t1.I17 EmailAddress,
                  t1.SysD 
                FROM
                  CHXD.T2011 T1
                  JOIN (
                  SELECT i14,
                    MAX ( SysD ) maxDate 
                  FROM
                    CHXD.T2011 
                  WHERE
                    ET = 3 
                    AND I14 IS NOT NULL 
                    AND ( i14 LIKE @likeQueryParam OR i13 LIKE @likeQueryParam OR i17 LIKE @likeQueryParam) 
                  GROUP BY
                    I14 
                  ) t2 ON t1.i14 = t2.i14
                  AND t1.SysD = t2.maxDate 
                WHERE
                  t1.ET = 3
                  ORDER BY SysD DESC";
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();

            return (await connection.QueryAsync<TaxInfo>(query, new {likeQueryParam})).ToList();
        }

        /// <summary>
        /// Returns only the first ET=1 row of the batch, mapped to EscData, with the i1..i10
        /// columns, or null when the batch has none.
        /// </summary>
        public async Task<EscData> GetTransactionData(string batch, bool isGlStyle)
        {
            var paddingI = new StringBuilder();
            // The loop builds i1,i2,...,i10, and the following Amt column completes the trailing
            // comma into a valid select list.
            for (int i = 1; i <= C_MAX_TR_I; i++)
            {
                paddingI.Append($"{Property}{i},");
            }

            string query;

            // In GL style, a source-side row (Dir -1, area matched on SrcClass, customer from
            // srcID) is unioned with a water-side row (Dir 1, area matched on WaterClass, customer
            // from waterID). Otherwise a single select takes the source side for any Dir and also
            // returns waterID. Only the first row is mapped, even when the union yields one row
            // for each side.
            if (isGlStyle)
            {
                query = string.Format(@"Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,srcID As Cust, {0} Amt,DispAmt,dstId 
                    From CHXD.T2011 TR Inner Join MD.CreditArea On SrcClass=CreditArea.CAcct Where B= @batch And ET=1 And Dir=-1 
                    UNION 
                    Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,waterID As Cust, {1} Amt,DispAmt,dstId
                    From CHXD.T2011 TR Inner Join MD.CreditArea On WaterClass=CreditArea.CAcct Where B= @batch And ET=1 And Dir=1",
                    paddingI, paddingI);
            }
            else
            {
                query = string.Format(@"Select TR.I,TT,T,D,TR.N,SysD,SysV,RefI,CreditArea.I As CArea,waterID,srcID As Cust, {0} Amt,DispAmt,dstId 
                    From CHXD.T2011 TR Inner Join MD.CreditArea On SrcClass=CreditArea.CAcct Where B= @batch And ET=1",
                    paddingI);
            }

            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();

            return await connection.QueryFirstOrDefaultAsync<EscData>(query, new {batch});
        }

        /// <summary>
        /// Reads CreditI and AR_ClearMode for a customer contract. For types other than E423 and
        /// 411 outside GL style, the contract is matched by POS, customer, role (cAreas) and date.
        /// For type 411 with a contractI, it is read by id and OrderI is taken from contractI
        /// itself.
        /// </summary>
        public async Task<CustToPos> GetContractId(string tCode,
            bool glStyle,
            string contractI,
            string pos,
            string cust,
            long trDate,
            string cAreas)
        {
            string query = null;
            var cusToPos = new CustToPos();
            if (tCode != "E423" && tCode != "411" && !glStyle)
            {
                // DateTo is widened by 86399, so a trDate up to 86399 past DateTo still matches.
                query = @"Select I As OrderI, CreditI, AR_ClearMode From v_Cust2POS Cust2POS
                        Where DateFrom <= @trDate And DateTo+86399 >= @trDate And Cust2POS.Role = @cAreas
                        And Cust2POS.POS = @pos and cust = @cust";
            }
            else if (tCode == "411" && !string.IsNullOrEmpty(contractI))
            {
                query = @"Select CreditI, AR_ClearMode From v_Cust2POS Cust2POS Where I = @contractI";
                // Parsing through double and casting drops any fraction, so 1234.0 gives an OrderI
                // of 1234.
                cusToPos.OrderI = (long)double.Parse(contractI);
            }

            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            // contractI is bound in every branch. Empty becomes 0, and non-empty text that
            // decimal.Parse rejects throws FormatException before the query runs.
            var res = await connection.QueryFirstOrDefaultAsync<CustToPos>(query,
                new {pos, cust, contractI = string.IsNullOrEmpty(contractI) ? 0L : (long)decimal.Parse(contractI), trDate, cAreas});

            // Only CreditI and AR_ClearMode are copied from the returned row.
            cusToPos.CreditI = res.CreditI;
            cusToPos.AR_ClearMode = res.AR_ClearMode;
            return cusToPos;
        }

        /// <summary>
        /// Returns the quantity left on a V422 row for this product at the configured POS: its i6
        /// minus the summed i6 of E422/1400 rows that point to it through RefI. For example, i6 of
        /// 100 with child rows of 30 and 20 leaves 50. A srcID of -1 matches any customer. Rows
        /// with nothing left, with an i10 before tranDate, or with D not before tranDate are
        /// excluded. When no row is left, the result is 0, the default double.
        /// </summary>
        public async Task<double> GetRemainingQuantity(long custId, long tranDate, long productId)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            return await connection.QueryFirstOrDefaultAsync<double>(@"SELECT
                                       coalesce(i6-Coalesce(QtyChild, 0), -1) As RemainedQty
                                    FROM
                                      CHXD.T2011 TPL
                                      LEFT JOIN ( SELECT RefI, SUM ( i6 ) AS QtyChild FROM CHXD.T2011 WHERE T = 'E422' AND E = '1400' GROUP BY RefI ) ChildTR ON TPL.I = ChildTR.RefI 
                                    WHERE
                                      T IN ( 'V422' ) 
                                      AND ET = 1 
                                      AND ( i10 IS NULL OR @tranDate <= i10 ) 
                                      AND srcClass = '15182' 
                                      AND waterClass = '15610' 
                                      AND ( srcID = - 1 OR srcID = @custId ) 
                                      AND dstID = @posId
                                      AND waterID = @productId 
                                      AND i6 - COALESCE ( QtyChild, 0 ) > 0 
                                      AND TPL.D < @tranDate",
                new
                {
                    custId = custId, tranDate = tranDate, productId = productId,
                    posId = Config.Container.GetConfiguration<string>("POS_ID")
                });
        }

        /// <summary>
        /// Sums CnoDr minus CnoCr over GL rows with Fin 1 up to tranDate, for this customer at the
        /// configured POS, where the account starts with the first five characters of srcClass. The
        /// sum is read as a long and returned as a decimal. A srcClass shorter than five characters
        /// makes Substring throw.
        /// </summary>
        public async Task<decimal> GetUsedCredit(long tranDate, string srcClass, long custId)
        {
            var query = @"Select Sum(CnoDr-CnoCr) 
                          From CHXD.GL2011 GL 
                          Inner Join CHXD.v_Customer Cust On Sub=Cust.I
                          Where Fin = 1 And Left(Acct,5) = @acc 
                          And Cust.I = @custId  
                          And DstID = @posId  
                          And GL.D <= @tranDate";
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            return await connection.QueryFirstOrDefaultAsync<long>(query, new
            {
                acc = srcClass.Substring(0, 5),
                custId = custId,
                posId = Config.Container.GetConfiguration<string>("POS_ID"),
                tranDate = tranDate
            });
        }

        /// <summary>
        /// Returns the D column of the first open document for this customer and source class at
        /// the configured POS. A document counts when it has InvLevel 3 or 5 or type Z002, SysS is
        /// null, D is not after tranDate, i9 is the credit area of account 131202, i10 is before
        /// the cutoff, and DispAmt minus its CM1/4 child amounts is still positive.
        /// </summary>
        public async Task<long?> GetDueDate(long custId, long tranDate, string srcClass, long CGraceperiod)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            // The cutoff is tranDate's calendar date moved back CGraceperiod days, so a grace
            // period of 7 moves it one week earlier. DateStrVN must yield d/M/yyyy text, or
            // ParseExact throws.
            var formatDateTime = DateTime
                .ParseExact(localsetting.DateStrVN(tranDate), "d/M/yyyy", DateTimeFormatInfo.InvariantInfo).AddDays(-CGraceperiod);
            // The shifted date goes back to text so that localsetting.DateParse, which takes it by
            // ref, can produce the value bound as @currentDate.
            var currentDate = formatDateTime.ToString("d/M/yyyy");
            var dueDate = await connection.QueryFirstOrDefaultAsync<long>(@"Select TR.D, TR.N From CHXD.T2011 TR
                                            Inner Join v_Customer Cust On TR.srcID=Cust.I
                                            Left Join
                                            (Select RefI, Sum(DispAmt) As DispamtChild From CHXD.T2011 Where T='CM1' And E=4 Group By RefI) ChildTR
                                            On TR.I=ChildTR.RefI
                                            Where (InvLevel In (3,5) Or T='Z002')
                                             And SysS Is Null
                                             And DstId = @posId
                                             And Cust.I = @custId
                                             And SrcClass = @srcClass
                                             And D <= @tranDate
                                             And i9 = (select top 1 I from MD.CreditArea where CAcct = '131202')
                                             And i10 < @currentDate
                                             And DispAmt-Coalesce(DispamtChild, 0)>0",
                new
                {
                    custId = custId, posId = Config.Container.GetConfiguration<string>("POS_ID"),
                    srcClass = srcClass, tranDate = tranDate, currentDate = localsetting.DateParse(ref currentDate)
                });

            // QueryFirstOrDefaultAsync<long> yields 0 when nothing matches, so callers get 0
            // rather than null.
            return dueDate;
        }

        /// <summary>
        /// Returns one PumpLogDetail for each ET=1 row of the batch. The left join leaves the
        /// product fields null when WaterId has no product. i6 fills both soluong and RetQty, and
        /// i7 fills both donGia and SalePrice, so each pair starts out equal.
        /// </summary>
        public async Task<List<PumpLogDetail>> GetOrderData(string batch)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            return (await connection.QueryAsync<PumpLogDetail>(
                    @"Select T2011.I LogID, 
                                          p.I productId, 
                                          p.N productN, 
                                          p.C productC,
                                          T2011.DispAmt dispamt,
                                          T2011.i6 soluong,
                                          T2011.i6 RetQty,
                                          T2011.i7 donGia,
                                          T2011.i7 SalePrice
                                   From CHXD.T2011 
                                   left join MD.P on p.I = T2011.WaterId
                                   Where B = @batch And ET = 1",
                    new {batch}))
                .ToList();
        }

        /// <summary>
        /// Appends one SQLLog row on a connection of its own, with RecId -1, table T2011, LogStatus
        /// 0, the given op code and SQL text, and a time from localsetting.SQLgetDate().
        /// </summary>
        private async Task InsertSqlLog(string query, string opCode)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            await connection.ExecuteAsync(@"Insert into CHXD.SQLLog(RecId, dbTab, Op, LogText, LogTime, LogStatus) 
                                       Values(-1, 'T2011', @opCode, @query, @logTime, 0)",
                new
                {
                    query = query,
                    opCode = opCode,
                    logTime = localsetting.SQLgetDate()
                });
        }
    }
}
