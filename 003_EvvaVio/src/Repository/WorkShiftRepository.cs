/*
 * Looks up a work shift together with the user linked to its staff member, either by shift code or
 * as the currently open shift of the configured POS. Each query opens and disposes its own Dapper
 * connection and returns the first row, or null when none matches.
 */
using System.Data;
using Dapper;
using EvvaVio.Context;
using EvvaVio.Model.MasterData;
using EvvaVio.Repository.Interface;
using JALBEZA;
using System.Threading.Tasks;
using EvvaVio.Config;

namespace EvvaVio.Repository
{
    public class WorkShiftRepository : IWorkShiftRepository
    {
        private readonly DapperContext _dapperContext;

        public WorkShiftRepository(DapperContext dapperContext)
        {
            _dapperContext = dapperContext;
        }

        /// <summary>
        /// Matches only the part of workShiftId before the first hyphen, so CA01-2 and CA01 find
        /// the same shift. WorkMan is the shift's WMan column, not a staff name. This method runs
        /// synchronously, and a null workShiftId throws at Split.
        /// </summary>
        public WorkShiftInfo GetWorkShiftInfoByWorkShiftId(string workShiftId)
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            return connection.QueryFirstOrDefault<WorkShiftInfo>(@"SELECT top 1 WShift.I WorkShiftId,
                                          U2Staff.U UserId, 
                                          WShift.Wman WorkMan 
                                   FROM U2Staff 
                                   Inner Join WShift On U2Staff.S = WShift.WMan 
                                   WHERE WShift.C = @workShiftId", new { workShiftId = workShiftId.Split('-')[0] });
        }

        public async Task<WorkShiftInfo> GetCurrentWorkShiftInfo()
        {
            using IDbConnection connection = _dapperContext.CreateZaltalioConnection();
            // Picks an open shift (WStatus 0) whose WDate has started and whose CloseDate is null
            // or not yet past, using the database time from localsetting.SQLgetDate(). When
            // several qualify, the latest WDate wins. Here WorkMan is the staff name S.N, and the
            // shift code and number are filled as well.
            return await connection.QueryFirstOrDefaultAsync<WorkShiftInfo>(@"SELECT top 1 w.I WorkShiftId,
                                          U2Staff.U UserId, 
                                          S.N WorkMan,
                                          w.C WorkShiftCode,
                                          w.Ca WorkShiftNo
                                   FROM CHXD.U2Staff 
                                   Inner Join CHXD.WShift w On U2Staff.S = w.WMan 
                                   INNER JOIN CHXD.Staff s on U2Staff.S = s.I
                                   WHERE w.Pos = @posId And W.WDate <= @currentDate 
                                     And @currentDate <= COALESCE(W.CloseDate, @currentDate)
                                     and w.WStatus = 0
                                   ORDER BY W.WDate DESC", new
            {
                posId = Config.Container.GetConfiguration<string>("POS_ID"),
                currentDate = localsetting.SQLgetDate()
            });
        }
    }
}
