using System;

namespace VALLENEX
{
    public partial class EGASTT
    {
        /// <summary>
        /// Valid nội dung tham số do người dùng nhập vào
        /// </summary>
        /// <param name="colName">Tên cột (show trong lỗi nếu có)</param>
        /// <param name="paramDef">Thông tin về cột: thông tin ngăn cách bởi dấu phẩy,
        /// Mục 1: Loại dữ liệu phẩy>byte>short>int>long>decimal>float>varchar
        /// Mục 2: Xem như primary key phẩy>
        /// Mục 3: Min phẩy>
        /// Mục 4: Max phẩy>
        /// Mục 5: (Nếu có) mã kích hoạt high risk
        /// ngăn cách nhau bởi ^, trong mỗi thông tin về cột lại ngăn cách nhau bởi dấu '>'
        /// </param>
        /// <param name="fVal">Giá trị dữ liệu</param>
        /// <param name="errCode">Mã lỗi</param>
        /// <returns>Giá trị đã được fix (nếu có)</returns>
        public string ValidInput(string colName, string paramDef, string fVal, ref string errCode)
        {
            try
            {
                string sMin = "";
                string sMax = "";
                // Fields are separated by the two-character sequence ",>", so a lone comma or '>'
                // inside a field does not split it; the type code is field 0, min field 2, max
                // field 3.
                string[] cTypes = paramDef.Split(new string[] { ",>" }, StringSplitOptions.None);
                if (cTypes.Length > 0)
                {
                    // The commas on both sides force a whole-code match, so a type like "IN" is
                    // not taken as "I" or "N".
                    if (",D,T,O,I,N,P,".Contains("," + cTypes[0] + ","))
                    {
                        // A definition of these types with fewer than four fields throws here and
                        // is reported through the outer "-1^" entry instead of a range check.
                        sMin = cTypes[2];
                        sMax = cTypes[3];
                    }
                    switch (cTypes[0])
                    {
                        case "D":
                            break;
                        case "T":
                            break;
                        case "O":
                            break;
                        case "I":
                        case "N":
                        case "P":
                            try
                            {
                                // A value that is not numeric throws, which is reported below as a
                                // "6^" entry; min and max are then not checked.
                                double db = Convert.ToDouble(fVal);
                                double ultil;
                                // An empty or non-numeric limit means that bound is not enforced;
                                // the value is only checked against the limits that parse.
                                if (!string.IsNullOrEmpty(sMin) && double.TryParse(sMin, out ultil))
                                {
                                    if (db < Convert.ToDouble(sMin))
                                    {
                                        // Entries are appended, each ending with ';', so one value
                                        // below min gives for example "5^Qty (Min=1);".
                                        errCode = errCode + "5^" + colName + " (Min=" + sMin + ");";
                                    }
                                }
                                if (!string.IsNullOrEmpty(sMax) && double.TryParse(sMax, out ultil))
                                {
                                    if (db > Convert.ToDouble(sMax))
                                    {
                                        errCode = errCode + "5^" + colName + " (Max=" + sMax + ");";
                                    }
                                }
                            }
                            catch (System.Exception)
                            {
                                errCode = errCode + "6^" + colName + " (" + fVal + ");";
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                errCode = errCode + "-1^Lỗi trong quá trình valid input: " + ex.Message;
            }
            // The input is returned unchanged in every case; callers learn of problems only
            // through errCode.
            return fVal;
        }

        /// <summary>
        /// Valid giá trị của cột theo ngữ cảnh, nếu ngữ cảnh t, valid = theo paramDefs
        /// Nếu ngữ cảnh p (parameters water box), và có thiết định khác
        /// thì dùng thiết định của p
        /// </summary>
        /// <param name="colIName">Tên cột dạng iN</param>
        /// <param name="colName">Tên cột thực</param>
        /// <param name="waterParamDefs">Tham số water (nếu cột ko liên quan, lấy từ paramDefs)</param>
        /// <param name="paramDefs">Tham số bom, chung cho tất cả</param>
        /// <param name="fVal">Giá trị</param>
        /// <param name="errCode">Lỗi</param>
        /// <returns>Giá trị đã được fix (nếu có), hoặc default</returns>
        public string ValidInputForI(string colIName, string colName, string waterParamDefs, string paramDefs, string fVal, ref string errCode)
        {
            try
            {
                // Only names of the form "i" plus a number are checked, e.g. "i3" uses the third
                // '^'-separated definition, index 2; any other name returns the value unchecked.
                if (colIName.Length > 1 && colIName.StartsWith("i"))
                {
                    int index;
                    if (int.TryParse(colIName.Substring(1), out index))
                    {
                        if (index > 0)
                        {
                            index--;
                            string[] cDefs = paramDefs.Split(new char[] { '^' });
                            string[] cWDefs = waterParamDefs.Split(new char[] { '^' });
                            // A missing or empty specific definition falls back to the shared list
                            // at the same position; if that list is shorter, the exception becomes
                            // a "-2^" entry.
                            if (cWDefs.Length > index && !string.IsNullOrEmpty(cWDefs[index]))
                            {
                                return ValidInput(colName, cWDefs[index], fVal, ref errCode);
                            }
                            else
                            {
                                return ValidInput(colName, cDefs[index], fVal, ref errCode);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                errCode = errCode + "-2^Lỗi trong quá trình ValidInputForI: " + ex.Message;
            }
            return fVal;
        }
    }
}
