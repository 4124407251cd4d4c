/*
 * Formats values as SQL literal text and decodes a numeric seconds count into date text. The
 * valOrNull overloads return fragments ready to concatenate into SQL: strings are quoted with
 * doubled apostrophes, and null or zero numbers become 0.
 */
using System;
using System.Linq;
using System.Globalization;

namespace Common.Utilities
{
    public class ValidationUtil
    {
        public static string valOrNull(string obj)
        {
            // Empty and null both give the unquoted keyword null, and "O'Neil" becomes N'O''Neil'.
            return (obj != null && obj != "") ? "N'" + obj.Replace("'", "''") + "'" : "null";
        }

        public static string valOrNull(long? obj)
        {
            // Null maps to the same unquoted "0" as zero, while other values are quoted.
            return (obj != null && obj != 0) ? "'" + obj.ToString() + "'" : "0";
        }

        public static string valOrNull(decimal? obj)
        {
            return (obj != null && obj != 0) ? "'" + obj.Value.ToString(CultureInfo.InvariantCulture) + "'" : "0";
        }

        public static string valOrNull(double? obj)
        {
            return (obj != null && obj != 0) ? "'" + obj.Value.ToString(CultureInfo.InvariantCulture) + "'" : "0";
        }

        /// <summary>
        /// An index past the end returns an empty string; a negative index still throws.
        /// </summary>
        public static string iifArray(string[] inputArray, int index)
        {
            if (index >= inputArray.Length) return "";
            else return inputArray[index];
        }

        public static bool checkStringIsNumeric(string input)
        {
            // An empty string returns true, because All holds when there are no characters.
            // Unicode digits other than 0-9 also count.
            return input.All(char.IsDigit);
        }

        public static string getDateTimeString(long input, string fomartType)
        {
            if (input < 0) return null;
            string output = "";
            try
            {
                // Splits the seconds using fixed steps of 35942400 per year and 2764800 per month,
                // with month and day starting at 0. For example, 90061 gives "01/00/1976 01:01:01"
                // in VI form.
                long year = 1976 + input / 35942400;
                long c_year = input % 35942400;
                long month = c_year / 2764800;
                string month_s = month > 9 ? month.ToString() : "0" + month.ToString();
                long c_month = c_year % 2764800;
                long day = c_month / 86400;
                string day_s = day > 9 ? day.ToString() : "0" + day.ToString();
                long c_day = c_month % 86400;
                long hour = c_day / 3600;
                string hour_s = hour > 9 ? hour.ToString() : "0" + hour.ToString();
                long c_hour = c_day % 3600;
                long minute = c_hour / 60;
                string minute_s = minute > 9 ? minute.ToString() : "0" + minute.ToString();
                long c_minute = c_hour % 60;
                string second_s = c_minute > 9 ? c_minute.ToString() : "0" + c_minute.ToString();
                // Null, empty or "VI" give day/month/year and "EN" gives year-month-day; any other
                // value returns an empty string.
                if (fomartType == null || fomartType == "" || fomartType == "VI")
                {
                    output += day_s + "/" + month_s + "/" + year.ToString() + " " + hour_s + ":" + minute_s + ":" + second_s;
                }
                else if (fomartType == "EN")
                {
                    output += year.ToString() + "-" + month_s + "-" + day_s + " " + hour_s + ":" + minute_s + ":" + second_s;
                }
            }
            catch
            {
                output = null;
            }

            return output;
        }
    }
}
