/*
 * Carries the request, payment, result and print fields of one sale, and turns them into SQL
 * Server INSERT statements for the S3PayLog and S3Log tables. ToSQLS3PayLog and ToSQLS3Log read
 * only the object's own properties and share the private Esc helper for quoting text. Both build
 * their statement by string concatenation, write a missing nullable value as SQL null, format
 * decimals in invariant culture, and return an empty string if an exception occurs. Clone yields a
 * separate copy, so one command can be changed without touching another.
 */
using System;
using System.Globalization;

namespace Common.Model
{
    public class SaleCommand : ICloneable
    {
        /// <summary>
        /// MemberwiseClone makes a shallow copy. Every property here is a value type, a nullable
        /// value type or an immutable string, so setting a property on the copy leaves the original
        /// unchanged.
        /// </summary>
        public object Clone()
        {
            return MemberwiseClone();
        }
        public Int32 ClientId { get; set; }
        public long PAYID { get; set; }
        public long S3ID { get; set; }
        public string POSID { get; set; }
        public long WShiftId { get; set; }
        public long ProductId { get; set; }
        public string ProductName { get; set; }
        public long TDHID { get; set; }
        public string PumpSeri { get; set; }
        /// <summary>
        /// The SQL builders write each nullable property that has no value as the literal null
        /// instead of 0.
        /// </summary>
        public decimal? Price { get; set; }
        public decimal? REQQty { get; set; }
        public decimal? REQAmt { get; set; }
        public long? cmdTime { get; set; }
        public decimal? cmdQty { get; set; }
        public decimal? cmdAmt { get; set; }
        public long? retTime { get; set; }
        public decimal? retQty { get; set; }
        public decimal? retAmt { get; set; }
        public int? PAYState { get; set; }
        public int? JobState { get; set; }
        public int? PrevState { get; set; }
        public int? IsPrinting { get; set; }
        public int? PrintState { get; set; }
        public string POSIP { get; set; }
        public string BANKSVR { get; set; }
        public int? TerminalId { get; set; }
        public string PAYRefNo { get; set; }
        public string PAYInfo { get; set; }
        public string CustTel { get; set; }
        public string BankCode { get; set; }
        public string ReqStr { get; set; }
        public long? PAYReqDate { get; set; }
        public long? PAYResDate { get; set; }
        /// <summary>
        /// PAYAmt is not nullable, so ToSQLS3PayLog always writes a number for it, 0 when it was
        /// never set.
        /// </summary>
        public decimal PAYAmt { get; set; }
        public String ReqType { get; set; }
        public long? MerchantId { get; set; }
        public String CardHolderName { get; set; }
        public String ResCode { get; set; }
        public string ResStr { get; set; }
        public  long SysD { get; set; }
        public Int32? T { get; set; }
        public bool? Confirmed { get; set; }
        public Int32 StationNo { get; set; }

        public string CardVendorNumber { get; set; }

        public string CardNumber { get; set; }

        public string CardType { get; set; }

        public double? discount { get; set; }

        public string PaymentCode { get; set; }
        public string EIV_CardCode { get; set; }
        public string EIV_TaxCode { get; set; }
        public string EIV_InfoStr { get; set; }
        public string EIV_InvoiceNo { get; set; }

        /// <summary>
        /// Doubles each single quote so the value stays inside one SQL string literal; for example,
        /// a'b becomes a''b. It throws on null, which is why every caller tests for null (or empty)
        /// first.
        /// </summary>
        private static string Esc(string value)
        {
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Builds an INSERT with 29 columns and 29 values matched by position. A column added to or
        /// removed from the list needs its value added or removed at the same place. Integers are
        /// concatenated directly, decimals use invariant culture, and strings are escaped and
        /// quoted.
        /// </summary>
        public string ToSQLS3PayLog()
        {
            try
            {
                string sqlCommandText = "INSERT INTO [S3PayLog] ";
                sqlCommandText += "           ([I] ";
                sqlCommandText += "           ,[S3Id] ";
                sqlCommandText += "           ,[POSId] ";
                sqlCommandText += "           ,[ProductId] ";
                sqlCommandText += "           ,[PumpId] ";
                sqlCommandText += "           ,[TerminalId] ";
                sqlCommandText += "           ,[REQQty] ";
                sqlCommandText += "           ,[REQAmt] ";
                sqlCommandText += "           ,[PAYRefNo] ";
                sqlCommandText += "           ,[PAYReqDate] ";
                sqlCommandText += "           ,[PAYResDate] ";
                sqlCommandText += "           ,[PAYAmt] ";
                sqlCommandText += "           ,[PAYInfo] ";
                sqlCommandText += "           ,[PAYAcct] ";
                sqlCommandText += "           ,[CustTel] ";
                sqlCommandText += "           ,[BankCode] ";
                sqlCommandText += "           ,[PAYState] ";
                sqlCommandText += "           ,[PrintState] ";
                sqlCommandText += "           ,[ReqStr] ";
                sqlCommandText += "           ,[ResStr] ";
                sqlCommandText += "           ,[MerchantId] ";
                sqlCommandText += "           ,[ResCode] ";
                sqlCommandText += "           ,[CardHolderName] ";
                sqlCommandText += "           ,[ReqType] ";
                sqlCommandText += "           ,[WSId] ";
                sqlCommandText += "           ,[T] ";
                sqlCommandText += "           ,[ClientId] ";
                sqlCommandText += "           ,[SysD] ";
                sqlCommandText += "           ,[SysU]) ";

                sqlCommandText += "   VALUES (";
                sqlCommandText += PAYID + "";
                // The S3Id column is written as null, and S3ID is not used by this statement.
                sqlCommandText += " , null ";

                // POSID becomes a plain quoted literal, while PAYRefNo, PAYInfo, ReqStr, ResStr
                // and CardHolderName below take the N prefix so SQL Server reads them as Unicode.
                sqlCommandText += "      ," + (POSID != null ? "'" + Esc(POSID) + "'" : "null");
                sqlCommandText += " ," + ProductId + " ";
                sqlCommandText += " ," + TDHID + " ";
                sqlCommandText += "      ," + (TerminalId != null ? TerminalId + "" : "null");
                // InvariantCulture keeps a dot as the decimal separator, so 12.5 is written as
                // 12.5 even where the current culture gives 12,5, which inside VALUES would split
                // into two values.
                sqlCommandText += "      ," + (REQQty != null ? REQQty.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "      ," + (REQAmt != null ? REQAmt.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "      ," + (PAYRefNo != null ? "N'" + Esc(PAYRefNo) + "'" : "null");
                sqlCommandText += "      ," + (PAYReqDate != null ? PAYReqDate + "" : "null");
                sqlCommandText += "      ," + (PAYResDate != null ? PAYResDate + "" : "null");
                sqlCommandText += "      ," + PAYAmt.ToString(CultureInfo.InvariantCulture);
                sqlCommandText += "      ," + (PAYInfo != null ? "N'" + Esc(PAYInfo) + "'" : "null");
                // The PAYAcct column receives EIV_InvoiceNo.
                sqlCommandText += "      ," + (EIV_InvoiceNo != null ? "'" + Esc(EIV_InvoiceNo) + "'" : "null");
                sqlCommandText += "      ," + (CustTel != null ? "'" + Esc(CustTel) + "'" : "null");
                sqlCommandText += "      ," + (BankCode != null ? "'" + Esc(BankCode) + "'" : "null");
                sqlCommandText += "      ," + (PAYState != null ? PAYState + "" : "null");
                sqlCommandText += "      ," + (PrintState != null ? PrintState + "" : "null");
                sqlCommandText += "      ," + (ReqStr != null ? "N'" + Esc(ReqStr) + "'" : "null");
                sqlCommandText += "      ," + (ResStr != null ? "N'" + Esc(ResStr) + "'" : "null");
                sqlCommandText += "      ," + (MerchantId != null ? MerchantId + "" : "null");
                sqlCommandText += "      ," + (ResCode != null ? "'" + Esc(ResCode) + "'" : "null");
                sqlCommandText += "      ," + (CardHolderName != null ? "N'" + Esc(CardHolderName) + "'" : "null");
                sqlCommandText += "      ," + (ReqType != null ? "'" + Esc(ReqType) + "'" : "null");
                // WShiftId, ClientId and SysD are not nullable, so they are always written as
                // numbers, 0 when unset.
                sqlCommandText += "      ,"+WShiftId+" ";
                sqlCommandText += "      ," + (T != null ? T + "" : "null");
                sqlCommandText += "      ," + ClientId + " ";
                sqlCommandText += "      ," + SysD + " ";
                // SysU is always written as null.
                sqlCommandText += "      ,null";
                sqlCommandText += ")";

                return sqlCommandText;
            }
            catch (Exception)
            {
                // Any exception yields an empty string, so callers must treat "" as a failed build
                // rather than run it.
                return "";
            }
        }
        public string ToSQLS3Log()
        {
            try
            {
                string sqlCommandText = "INSERT INTO [S3Log] ";
                sqlCommandText += "           ([I] ";
                sqlCommandText += "           ,[POS] ";
                sqlCommandText += "           ,[WShift] ";
                sqlCommandText += "           ,[PumpTDHID] ";
                sqlCommandText += "           ,[ProductI] ";
                sqlCommandText += "           ,[SalePrice] ";
                sqlCommandText += "           ,[cmdAmt] ";
                sqlCommandText += "           ,[retAmt] ";
                sqlCommandText += "           ,[retQty] ";
                sqlCommandText += "           ,[cmdTime] ";
                sqlCommandText += "           ,[retTime] ";
                sqlCommandText += "           ,[jobStatus] ";
                sqlCommandText += "           ,[sysU] ";
                sqlCommandText += "           ,[prevStatus] ";
                sqlCommandText += "           ,[paidStatus] ";
                sqlCommandText += "           ,[PAYId] ";
                sqlCommandText += "           ,[PrintState] ";
                sqlCommandText += "           ,[CardNumber] ";
                sqlCommandText += "           ,[discount]) ";
                sqlCommandText += "     VALUES (";
                sqlCommandText += S3ID + "";
                sqlCommandText += "           ," + (POSID != null ? "'" + Esc(POSID) + "'" : "null");
                sqlCommandText += "           ," + WShiftId + " ";
                sqlCommandText += "           ," + TDHID + " ";
                sqlCommandText += "           ," + ProductId + " ";
                // Price fills SalePrice, and cmdAmt, retAmt and retQty follow with the same
                // formatting; cmdQty is not written.
                sqlCommandText += "           ," + (Price != null ? Price.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "           ," + (cmdAmt != null ? cmdAmt.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "           ," + (retAmt != null ? retAmt.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "           ," + (retQty != null ? retQty.Value.ToString(CultureInfo.InvariantCulture) : "null");
                sqlCommandText += "           ," + (cmdTime != null ? cmdTime + "" : "null");
                sqlCommandText += "           ," + (retTime != null ? retTime + "" : "null");
                sqlCommandText += "           ," + (JobState != null ? JobState + "" : "null");
                // sysU, and PrintState further down, are always written as null, while JobState,
                // PrevState and PAYState fill jobStatus, prevStatus and paidStatus.
                sqlCommandText += "           ,null ";
                sqlCommandText += "           ," + (PrevState != null ? PrevState + "" : "null");
                sqlCommandText += "           ," + (PAYState != null ? PAYState + "" : "null");
                sqlCommandText += "           ," + PAYID + " ";
                sqlCommandText += "           ,null";
                // Unlike the strings above, CardNumber becomes null when it is empty as well as
                // when it is null, so "" is never stored. discount is a double written in
                // invariant culture, so 0.05 is written as 0.05.
                sqlCommandText += "          , " + (!string.IsNullOrEmpty(CardNumber) ? "'" + Esc(CardNumber) + "'" : "null") + " , " + (discount != null ? discount.Value.ToString(CultureInfo.InvariantCulture) : "null") + " ) ";

                return sqlCommandText;
            }
            catch (Exception)
            {
                // On any exception the method returns an empty string instead of a statement.
                return "";
            }
        }
    }
}
