/*
 * Decides whether a transaction dated date1 may be posted, and returns an empty string if so or
 * one or more "code^text;" messages if not. OpenFinPeriodCheck looks up a posting window for the
 * transaction type and POS ids through three fallback queries on the caller's recordset. It then
 * checks a fixed closing date and a monthly closing day, both keyed on the first three characters
 * of POSC. SqlText and SqlIdList escape every value spliced into that SQL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using JALBEZA;
using ADODB;


namespace VALLENEX
{
    public partial class EGASTT
    {
       

        private string OpenFinPeriodCheck(Recordset RS1, long date1, string dstids, string TrType)
        {
            string result = "";
            string DateClosedSQL = "";
            string DateFromSQL = "";
            string DateToSQL = "";
            string splDate = "";

            long DateTimeFrom = 0;
            long DateTimeTo = 0;
            long DateTimeClosed = 0;
            long DateTimeFromClosed = 0;
            long CheckClosedDatetime;
            long DateThisMonth;
            long DateLastMonth;

            string safeTrType = SqlText(TrType);
            string safeIds = SqlIdList(dstids);

            // The first source is a per-POS period row; only the first returned row is read.
            string dsSQL1 = "Select FINPERIOD2POS.FromDate, FINPERIOD2POS.ToDate from FINPERIOD2POS " +
                " Inner Join FINPERIOD on FINPERIOD.I = FINPERIOD2POS.FINPERIOD " +
                " Inner join BOS.TT on TT.I = FINPERIOD.TT " +
                " Where TT.C='" + safeTrType + "' And FINPERIOD2POS.POS In (" + safeIds + ")";

            RS1.Open(dsSQL1);
            if (!RS1.EOF)
            {
                DateTimeFrom = Convert.ToInt64(Convert.ToString(RS1.Fields[0].Value));
                DateTimeTo = Convert.ToInt64(Convert.ToString(RS1.Fields[1].Value));
            }
            else
            {
                RS1.Close();

                // The second source is the type-wide period, used only when no per-POS row exists.
                dsSQL1 = "Select FromDate, ToDate from FINPERIOD " +
                    " Inner join BOS.TT on TT.I = FINPERIOD.TT " +
                    " Where TT.C='" + safeTrType + "'";
                RS1.Open(dsSQL1);

                if (!RS1.EOF)
                {
                    DateTimeFrom = Convert.ToInt64(Convert.ToString(RS1.Fields[0].Value));
                    DateTimeTo = Convert.ToInt64(Convert.ToString(RS1.Fields[1].Value));
                }
                else
                {
                    RS1.Close();



                    // The last source is the per-POS PERPOSTFROM/PERPOSTTO parameters. If several
                    // POS rows match, the last row read for each key wins, and splDate keeps the
                    // POS code of whichever row came last.
                    dsSQL1 = "Select Sysparams.C, SysValue, POS.C From SysParams " +
                            " Inner Join POS On paramClass=POS.C " +
                            " Where Sysparams.C In ('PERPOSTFROM','PERPOSTTO') And SysValue is Not Null And POS.I In (" + safeIds + ")";
                    RS1.Open(dsSQL1);

                    while (!RS1.EOF)
                    {
                        if (Convert.ToString(RS1.Fields[0].Value) == "PERPOSTFROM")
                        {
                            DateTimeFrom = Convert.ToInt64(Convert.ToString(RS1.Fields[1].Value));
                            splDate = Convert.ToString(RS1.Fields[2].Value);
                        }
                        else
                        {
                            DateTimeTo = Convert.ToInt64(Convert.ToString(RS1.Fields[1].Value));
                            splDate = Convert.ToString(RS1.Fields[2].Value);
                        }

                        RS1.MoveNext();
                    }
                }
            }

            // Every branch above leaves RS1 open, so this single Close covers all three paths
            // before RS1 is reopened.
            RS1.Close();
            // POSC needs at least three characters or Substring throws. The C column of the
            // class-99 row is parsed as the absolute lock date.
            dsSQL1 = "Select C, sysvalue, paramClass From MD.Sysparams Where PARAMCLASS=99 And CharIndex('S" + SqlText(POSC.Substring(0, 3)) + "',sysvalue)>0";
            RS1.Open(dsSQL1);
            if (!RS1.EOF)
            {
                DateClosedSQL = Convert.ToString(RS1.Fields[0].Value);
                DateTimeClosed = localsetting.DateTimeParse(ref DateClosedSQL);
            }

            RS1.Close();

            // The C column of the class-100 row is read as a day of the month, the monthly closing
            // day.
            dsSQL1 = "Select C, sysvalue, paramClass From MD.Sysparams Where PARAMCLASS=100 And CharIndex('S" + SqlText(POSC.Substring(0, 3)) + "',sysvalue)>0";
            RS1.Open(dsSQL1);

            if (!RS1.EOF)
            {
                DateTimeFromClosed = Convert.ToInt64(Convert.ToString(RS1.Fields[0].Value));
            }
            RS1.Close();

            CheckClosedDatetime = localsetting.SQLgetDate();

            string datePart1 = "M";
            string datePart2 = "Y";
            string datePart3 = "D";

            // Builds first-of-month strings in day/month/year form for the current and previous
            // month from the SQL server date. In January the previous month rolls to December of
            // the prior year, so 10/01/2024 gives "1/1/2024" and "1/12/2023".
            DateToSQL = "1" + "/" + localsetting.DateTimePart(CheckClosedDatetime, ref datePart1) + "/" + localsetting.DateTimePart(CheckClosedDatetime, ref datePart2) + " 00:00:00";
            if (localsetting.DateTimePart(CheckClosedDatetime, ref datePart1) == 1)
                DateFromSQL = "1" + "/12/" + (localsetting.DateTimePart(CheckClosedDatetime, ref datePart2) - 1) + " 00:00:00";
            else
                DateFromSQL = "1" + "/" + (localsetting.DateTimePart(CheckClosedDatetime, ref datePart1) - 1) + "/" + localsetting.DateTimePart(CheckClosedDatetime, ref datePart2) + " 00:00:00";

            DateThisMonth = localsetting.DateTimeParse(ref DateToSQL);
            DateLastMonth = localsetting.DateTimeParse(ref DateFromSQL);

            //Check closed day
            if (DateTimeClosed > 0)
            {
                // A lock date later than date1 rejects at once, and no window checks follow.
                if (DateTimeClosed > date1)
                {
                    result = "10001^Hệ thống đang khóa dữ liệu đến thời điểm " + DateClosedSQL + ";";
                    return result;
                }
            }


            if (DateTimeFromClosed > 0)
            {
                // Once today's day is past the closing day, last month is closed too. With a
                // closing day of 10, on 15 March date1 must be on or after 1 March. On 5 March it
                // only needs to be on or after 1 February.
                if (localsetting.DateTimePart(CheckClosedDatetime, ref datePart3) > DateTimeFromClosed)
                {
                    if (date1 < DateThisMonth)
                    {
                        result = "10002^Hệ thống đang khóa dữ liệu đến thời điểm cuối tháng trước;";
                        return result;
                    }
                }
                else
                {
                    if (date1 < DateLastMonth)
                    {
                        result = "10003^Hệ thống đang khóa dữ liệu đến thời điểm cuối tháng trước nữa;";
                        return result;
                    }
                }
            }


            if (DateTimeFrom > 0)
            {
                if (DateTimeFrom > date1)
                {
                    result = "1004^Không trong khoảng mở kỳ kế toán phương thức: " + localsetting.DateTimeStrVN(date1) + " < " + localsetting.DateStrVN(DateTimeFrom) + " (" + splDate + ");";
                }
            }

            // The two window checks do not return early, so both messages can be concatenated into
            // one result.
            if (DateTimeTo > 0)
            {
                // Adding 86399 keeps all of the ToDate day open when these values count seconds
                // from the start of that day.
                if (DateTimeTo + 86399 < date1)
                {
                    result = result + "1005^Không trong khoảng mở kỳ kế toán phương thức: " + localsetting.DateTimeStrVN(date1) + " > " + localsetting.DateStrVN(DateTimeTo) + " (" + splDate + ");";
                }
            }

            return result;


        }

        private static string SqlText(string value)
        {
            // Doubling single quotes keeps a value inside its SQL string literal, and null becomes
            // an empty string.
            return value == null ? "" : value.Replace("'", "''");
        }

        private static string SqlIdList(string ids)
        {
            // A null or empty list is returned unchanged, so the caller's IN clause is then built
            // from it as it is.
            if (string.IsNullOrEmpty(ids))
                return ids;

            List<string> items = new List<string>();
            foreach (string part in ids.Split(','))
            {
                string item = part.Trim();
                // Strips one enclosing pair of quotes, then emits numeric items bare and requotes
                // the rest after escaping. For example " 12,'ab' ,x" becomes "12,'ab','x'".
                if (item.Length >= 2 && item.StartsWith("'") && item.EndsWith("'"))
                    item = item.Substring(1, item.Length - 2);
                long number;
                items.Add(long.TryParse(item, out number) ? item : "'" + SqlText(item) + "'");
            }
            return string.Join(",", items);
        }
    }
}
