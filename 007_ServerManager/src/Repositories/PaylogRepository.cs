using System;
using ADODB;
using Common.Utilities;

namespace ServerManager.Repositories
{
    /// <summary>
    /// Updates of the AGAS PayLog rows of a transaction, through 014 PayLogRepository on a connection of their own.
    /// </summary>
    public static class PaylogRepository
    {
        public static void UpdateSendAppNotifyState(string state, string txnId)
        {
            Run(conn => PayLogRepository.UpdateSendAppNotifyState(ref conn, state, txnId));
        }

        /// <summary>
        /// EINV = refCode and ZaltalioRef = batch on the rows of document type trType.
        /// </summary>
        public static void UpdateZaltalioRefToPaylog(string refCode, string batch, string txnId, string trType)
        {
            Run(conn => PayLogRepository.UpdateZaltalioRefToPaylog(ref conn, refCode, batch, txnId, trType));
        }

        private static void Run(Action<Connection> update)
        {
            Connection conn = null;
            try
            {
                DBUtils.OpenDBAgas(ref conn);
                update(conn);
            }
            catch (Exception e)
            {
                SocketManager.threadWriteToFile.Enqueue(new ErrorLog("PaylogRepository", e.ToString()));
            }
            finally
            {
                if (conn != null) DBUtils.CloseDB(ref conn);
            }
        }
    }
}
