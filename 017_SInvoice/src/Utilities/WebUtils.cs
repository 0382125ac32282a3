/*
 * Converts between d/M/yyyy date strings and a packed long timestamp, pads and encodes invoice
 * numbers, and spells amounts in Vietnamese words. The packed form is (year − 1976) × 35942400 +
 * month × 2764800 + day × 86400 + hour × 3600 + minute × 60 + second. This is a mixed-radix value,
 * not a count of elapsed seconds. DateParse and DateTimeParse build it once the private validators
 * accept the date. DateTimeStrVN, DateStrVN and convertToNext0Hour take it apart by repeated
 * division. SQLgetDate feeds the current local time through DateTimeParse.
 */
using System;
using System.Text.RegularExpressions;

namespace SInvoice.Utilities
{
    public class WebUtils
    {
        /// <summary>
        /// Weights of the packed timestamp: 2764800 is 32 × 86400 and 35942400 is 13 × 2764800. Day
        /// 1–31 therefore stays below one month unit, and month 1–12 below one year unit.
        /// </summary>
        private const long Yfactor = 35942400;
        private const int MFactor = 2764800;
        private const int DFactor = 86400;
        private const int HFactor = 3600;
        private const int NFactor = 60;
        /// <summary>
        /// Base year subtracted when packing and added back when unpacking; 2020 packs as 44 year
        /// units.
        /// </summary>
        private const int YearMedium = 1976;

        internal static readonly Object RSA_PEM;

        public static string DateTimeStrVN(object longDate)
        {
            // Null gives an empty string; any other value must print as an integer, or Int64.Parse
            // throws.
            if (longDate == null) return "";

            var inpDate = Int64.Parse(longDate.ToString());

            // Peels off year, month, day, hour and minute by division and remainder. Example:
            // 1591093800 / 35942400 gives 44, leaving 9628200; that gives month 3, leaving
            // 1333800; then day 15, leaving 37800; then hour 10 and minute 30; 44 + 1976 = 2020.
            var year = (int)(inpDate / Yfactor);
            inpDate = inpDate - year * Yfactor;
            var month = (int)(inpDate / MFactor);
            inpDate = inpDate - month * MFactor;
            var day = (int)(inpDate / DFactor);
            inpDate = inpDate - day * DFactor;
            var hour = (int)(inpDate / HFactor);
            inpDate = inpDate - hour * HFactor;
            var minute = (int)(inpDate / NFactor);
            year += YearMedium;

            // Each part is zero-padded to two digits, and seconds always print as :00 because the
            // remainder after minutes is dropped. The example above prints 15/03/2020 10:30:00.
            return (day < 10 ? "0" + day.ToString() : day.ToString()) + "/" + (month < 10 ? "0" + month.ToString() : month.ToString()) + "/" + year + " " + (hour < 10 ? "0" + hour.ToString() : hour.ToString()) + ":" + (minute < 10 ? "0" + minute.ToString() : minute.ToString()) + ":00";
        }

        public static string DateStrVN(object longDate)
        {
            if (longDate == null) return "";

            var inpDate = Int64.Parse(longDate.ToString());

            // Stops after the day and discards the time of day, so 1591093800 prints 15/03/2020.
            var year = (int)(inpDate / Yfactor);
            inpDate = inpDate - year * Yfactor;
            var month = (int)(inpDate / MFactor);
            inpDate = inpDate - month * MFactor;
            var day = (int)(inpDate / DFactor);
            year += YearMedium;

            return (day < 10 ? "0" + day.ToString() : day.ToString()) + "/" + (month < 10 ? "0" + month.ToString() : month.ToString()) + "/" + year;
        }

        public static long convertToNext0Hour(object longDate)
        {
            // Null returns 0 here, unlike the string methods, which return empty text.
            if (longDate == null) return 0;

            var inpDate = Int64.Parse(longDate.ToString());

            var year = (int)(inpDate / Yfactor);
            inpDate = inpDate - year * Yfactor;
            var month = (int)(inpDate / MFactor);
            inpDate = inpDate - month * MFactor;
            var day = (int)(inpDate / DFactor);
            year += YearMedium;
            // Rebuilding the date as text and reparsing it drops the hours and minutes, leaving
            // that day's midnight.
            var strDay = day + "/" + month + "/" + year;

            // Adding one day unit gives the next midnight in packed form: 15/3/2020 10:30 yields
            // 1591056000 + 86400 = 1591142400. If DateParse rejects the rebuilt text, it returns 0
            // and the result is 86400.
            var returnDate = DateParse(ref strDay) + 86400;

            return returnDate;
        }

        public static string EInvNumber(string num, int ilen)
        {
            // Trimming first means blank or whitespace-only input returns empty without padding; a
            // null num throws on Trim.
            var ret = num.Trim();
            if (ret == "") return "";

            // Left-pads with zeros up to ilen, so ("42", 7) gives "0000042". A longer value comes
            // back unchanged, because l2Add is then negative and the loop does not run.
            var l2Add = ilen - ret.Length;
            for (var i = 0; i < l2Add; i++) ret = "0" + ret;
            return ret;
        }

        /// <summary>
        /// Writes inp in base chrUbnd (32), using chrLib entries as digits and appending the least
        /// significant digit first.
        /// </summary>
        public static string EINVEncode(long inp)
        {
            var ret = "";
            var chrLib = new[] { "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z", "2", "3", "4", "5", "6", "7", "8", "9" };
            var chrUbnd = chrLib.Length - 1;

            // Zero maps straight to the first symbol. A negative value returns empty, because the
            // loop only runs while inp is positive.
            if (inp == 0) return chrLib[0];
            if (inp < 0) return "";
            while (inp > 0)
            {
                // inp / chrUbnd is long integer division, so Math.Round receives an already
                // truncated value. Example: 100 gives index 4 ("E") and leaves 3, which gives "D",
                // so the result is "ED".
                var idx = (int)(inp % chrUbnd);
                inp = (long)Math.Round((double)(inp / chrUbnd));
                ret = ret + chrLib[idx];
            }
            return ret;
        }

        public static string EINVEncode(long inp, long expDate, string company)
        {
            var ret = "";
            var chrLib = new[] { "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z", "2", "3", "4", "5", "6", "7", "8", "9" };
            var chrUbnd = chrLib.Length - 1;

            if (inp == 0) return chrLib[0];
            if (inp < 0) return "";
            // The zero and negative checks come first, so 0 still yields "A". Below this expDate
            // threshold the result is company, a dot and the decimal number: company "X" with inp
            // 100 gives "X.100". Otherwise the digits match the single-argument overload.
            if (expDate < 1520726400) return company + "." + inp;
            while (inp > 0)
            {
                var idx = (int)(inp % chrUbnd);
                inp = (long)Math.Round((double)(inp / chrUbnd));
                ret = ret + chrLib[idx];
            }
            return ret;
        }

        /// <summary>
        /// Spells a digit string as Vietnamese words, capitalises the first letter and appends "
        /// đồng chẵn".
        /// </summary>
        public static string numberToWord(string number)
        {
            var ketQua = "";
            var _Number = number;

            // Leading zeros are removed so the digit loop starts at the first significant digit;
            // "0" or "000" becomes empty and later reads as "không".
            while (_Number.Length > 0 && _Number.Substring(0, 1) == "0")
            {
                _Number = _Number.Substring(1);
            }

            var t = new[] { "không", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín" };
            var g = new[] { "", "nghìn", "triệu", "tỷ" };
            int i, j, donvi, chuc, tram;
            var isn = false;
            decimal number2;
            // number2 only decides whether to prefix "Âm". The words come from the characters of
            // _Number, and a string that fails to parse counts as zero here.
            try
            {
                number2 = Convert.ToDecimal(_Number.ToString());
            }
            catch
            {
                number2 = decimal.Zero;
            }
            if (number2 < decimal.Zero)
            {
                number2 = -number2;
                isn = true;
            }
            i = _Number.Length;
            if (i == 0)
                ketQua = t[0] + ketQua;
            else
            {
                j = 0;
                // Each pass takes up to three digits from the right as units, tens and hundreds,
                // with -1 marking a position before the start of the string. The group name g[j]
                // is placed before that group's words.
                while (i > 0)
                {
                    donvi = int.Parse(_Number.Substring(i - 1, 1));
                    i--;
                    if (i > 0)
                        chuc = int.Parse(_Number.Substring(i - 1, 1));
                    else
                        chuc = -1;
                    i--;
                    if (i > 0)
                        tram = int.Parse(_Number.Substring(i - 1, 1));
                    else
                        tram = -1;
                    i--;
                    // A group name is written only for a nonzero group, except tỷ at j == 3, which
                    // is always written. j then cycles through 1, 2, 3, so groups above billions
                    // reuse nghìn, triệu and tỷ.
                    if ((donvi > 0) || (chuc > 0) || (tram > 0) || (j == 3))
                        ketQua = g[j] + ketQua;
                    j++;
                    if (j > 3) j = 1;
                    // Unit digit rules: 1 after tens of 2 or more reads mốt; 5 after any nonzero
                    // tens reads lăm; other nonzero digits use t; a zero unit adds nothing.
                    if ((donvi == 1) && (chuc > 1))
                        ketQua = "mốt " + ketQua;
                    else
                    {
                        if ((donvi == 5) && (chuc > 0))
                            ketQua = "lăm " + ketQua;
                        else if (donvi > 0)
                            ketQua = t[donvi] + " " + ketQua;
                    }
                    // Stops when no tens digit remains. Otherwise, zero tens with a nonzero unit
                    // inserts linh, tens of 1 reads mười, and higher tens read the digit plus
                    // mươi.
                    if (chuc < 0)
                        break;
                    if ((chuc == 0) && (donvi > 0)) ketQua = "linh " + ketQua;
                    if (chuc == 1) ketQua = "mười " + ketQua;
                    if (chuc > 1) ketQua = t[chuc] + " mươi " + ketQua;
                    if (tram < 0) break;
                    if ((tram > 0) || (chuc > 0) || (donvi > 0))
                        ketQua = t[tram] + " trăm " + ketQua;
                    ketQua = " " + ketQua;
                }
            }
            if (isn)
                ketQua = "Âm " + ketQua;
            // Example: "21" builds "hai mươi mốt", which is returned as "Hai mươi mốt đồng chẵn".
            var vR = ketQua.Trim().Substring(0, 1).ToUpper() + ketQua.Trim().Substring(1) + " đồng chẵn";
            return vR;
        }

        public static long SQLgetDate()
        {
            // Round-trips the current local time through text, so the result is DateTimeParse's
            // packed form with seconds included.
            var inpDate = String.Format("{0:d/M/yyyy HH:mm:ss}", DateTime.Now);
            var dRet = DateTimeParse(ref inpDate);
            return dRet;
        }

        /// <summary>
        /// Month length for m in year y, with February's leap years taken from DateTime.IsLeapYear;
        /// any other value falls to 31.
        /// </summary>
        private static int monthdays(ref int m, ref int y)
        {
            switch (m)
            {
                case 2:
                    return DateTime.IsLeapYear(y) ? 29 : 28;
                case 4:
                case 6:
                case 9:
                case 11:
                    return 30;
                default:
                    return 31;
            }
        }

        /// <summary>
        /// True only for a month of 1–12 and a day from 1 to that month's length: 29/2/2024 passes,
        /// 29/2/2021 fails.
        /// </summary>
        private static bool isAyDate(ref int y, ref int m, ref int d)
        {
            if (m > 0 && m < 13)
                if (d > 0 && d <= monthdays(ref m, ref y))
                    return true;
            return false;
        }

        private static bool isAyDateExpr(ref string date)
        {
            // The pattern allows a one- or two-digit day and month and a four-digit year, so it
            // also accepts text like 39/19/2020. The range check below rejects that, as well as
            // dates such as 31/4/2020.
            var rx = "^[0-3]?[0-9]/[0-1]?[0-9]/[0-9]{4}$";
            if (date != "")
                if (Regex.IsMatch(date, rx))
                {
                    var ymdStr = date.Split('/');
                    var inpYear = Int32.Parse(ymdStr[2]);
                    var inpMonth = Int32.Parse(ymdStr[1]);
                    var inpDay = Int32.Parse(ymdStr[0]);
                    var rv = isAyDate(ref inpYear, ref inpMonth, ref inpDay);
                    return rv;
                }
            return false;
        }

        /// <summary>
        /// Returns midnight of a valid d/M/yyyy date in packed form, or 0 when the text fails
        /// validation. "15/3/2020" gives 44 × 35942400 + 3 × 2764800 + 15 × 86400 = 1591056000.
        /// </summary>
        public static long DateParse(ref string date)
        {
            var p1 = 0;
            var p2 = 0;
            var year = 0;
            var month = 0;
            var day = 0;
            if (isAyDateExpr(ref date))
            {
                p1 = date.IndexOf('/');
                p2 = date.LastIndexOf('/');
                if (p1 > 0 && p2 > 0 && p1 < p2)
                {
                    // The named groups extract the day, month and year that isAyDateExpr has
                    // already checked.
                    var g = Regex.Match(date, @"(?<day>\d{1,2})/(?<month>\d{1,2})/(?<year>\d{4})");
                    day = Int32.Parse(g.Groups["day"].Value);
                    month = Int32.Parse(g.Groups["month"].Value);
                    year = Int32.Parse(g.Groups["year"].Value);

                    return (year - YearMedium) * Yfactor + month * MFactor + day * DFactor;
                }
            }
            return 0;
        }

        /// <summary>
        /// Same month and day range test as isAyDate, used by DateTimeParse.
        /// </summary>
        private static Boolean IsAyDate(ref int y, ref int m, ref int d)
        {
            if (m > 0 && m < 13)
                if (d > 0 && d <= monthdays(ref m, ref y))
                    return true;

            return false;
        }

        /// <summary>
        /// Parses d/M/yyyy H:m with optional seconds into the packed form. Text that does not match
        /// this pattern goes to DateParse, so a date-only string yields its midnight and anything
        /// else yields 0.
        /// </summary>
        public static long DateTimeParse(ref string date)
        {
            var lRet = (long)0;
            if (date == "") return 0;
            var ptn = @"^(?<day>[0-3]?[0-9])/(?<month>[0-1]?[0-9])/(?<year>[0-9]{4}) (?<hour>[0-2]?[0-9]):(?<minute>[0-5]?[0-9])(:(?<second>[0-5]?[0-9]))?$";
            if (Regex.IsMatch(date, ptn))
            {
                var g = Regex.Match(date, ptn);

                var day = Int32.Parse(g.Groups["day"].Value);
                var month = Int32.Parse(g.Groups["month"].Value);
                var year = Int32.Parse(g.Groups["year"].Value);
                var hour = g.Groups["hour"].Value;
                var minute = g.Groups["minute"].Value;
                var second = g.Groups["second"].Value;
                // The pattern allows hours up to 29, so anything above 23 is rejected here. A
                // matching string with an invalid calendar date leaves lRet at 0.
                if (Int32.Parse(hour) > 23) return 0;
                if (IsAyDate(ref year, ref month, ref day))
                {
                    // Example: "15/3/2020 10:30:45" gives 1591056000 + 36000 + 1800 + 45 =
                    // 1591093845. When the seconds group is absent its value is empty and adds
                    // nothing.
                    lRet = (year - YearMedium) * Yfactor + month * MFactor + day * DFactor;
                    if (hour != "")
                    {
                        lRet = lRet + Int32.Parse(hour) * HFactor;
                        if (minute != "")
                        {
                            lRet = lRet + Int32.Parse(minute) * NFactor;
                        }

                        if (second != "") lRet = lRet + Int32.Parse(second);
                    }
                }
            }
            else
                return DateParse(ref date);
            return lRet;
        }
    }
}
