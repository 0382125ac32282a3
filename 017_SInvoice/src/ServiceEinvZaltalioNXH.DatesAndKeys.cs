/*
 * Turns packed date numbers into text and builds lookups for one batch in a transaction table. A
 * packed value counts seconds from 1976 using fixed 416-day years and 32-day months. DateTimeStr
 * unpacks such a value, TotalMilliseconds parses that text back into Unix epoch milliseconds, and
 * DateTimeStrVN writes the same fields as ISO text with a +07:00 offset. getInvKey and
 * getSqlUpdate each read the first matching row of a batch through a recordset supplied by the
 * caller. Both close the recordset before returning and return an empty string when there is no
 * row or any step fails.
 */
using SInvoice.Utilities;
using System;
using System.Globalization;

namespace SInvoice {
    public partial class ServiceEinvZaltalioNXH {

        /// <summary>
        /// Same unpacking as DateTimeStr, done with Visual Basic object arithmetic so that boxed
        /// numeric values are accepted; DBNull gives an empty string.
        /// </summary>
        public static string DateTimeStrVN(object tmp) {
            if (tmp is System.DBNull) return "";
            // Conversion.Int floors each quotient, so each step takes off the largest whole unit
            // and leaves the remainder in tmp for the next, smaller unit.
            int yearOffset = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(tmp, 35942400L)));
            tmp = Microsoft.VisualBasic.CompilerServices.Operators.SubtractObject(tmp, checked(yearOffset * 35942400L));
            int month = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(tmp, 2764800)));
            tmp = Microsoft.VisualBasic.CompilerServices.Operators.SubtractObject(tmp, checked(month * 2764800));
            int day = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(tmp, 86400)));
            tmp = Microsoft.VisualBasic.CompilerServices.Operators.SubtractObject(tmp, checked(day * 86400));
            int hour = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(tmp, 3600)));
            tmp = Microsoft.VisualBasic.CompilerServices.Operators.SubtractObject(tmp, checked(hour * 3600));
            int minutes = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(tmp, 60)));
            int year = checked(yearOffset + 1976);
            // Month and day are the raw quotients with no +1, seconds are always written as 00,
            // and the offset is fixed at +07:00, so 1734859800 becomes 2024-03-15T09:30:00+07:00.
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(year) + "-" + ((month < 10) ? "0" + Microsoft.VisualBasic.CompilerServices.Conversions.ToString(month) : Microsoft.VisualBasic.CompilerServices.Conversions.ToString(month)) + "-" + ((day < 10) ? "0" + Microsoft.VisualBasic.CompilerServices.Conversions.ToString(day) : Microsoft.VisualBasic.CompilerServices.Conversions.ToString(day)) + "T" + ((hour < 10) ? "0" + Microsoft.VisualBasic.CompilerServices.Conversions.ToString(hour) : Microsoft.VisualBasic.CompilerServices.Conversions.ToString(hour)) + ":" + Microsoft.VisualBasic.Strings.Right("0" + Microsoft.VisualBasic.CompilerServices.Conversions.ToString(minutes), 2) + ":00+07:00";
        }

        public static string TotalMilliseconds(object longDate) {
            // The parsed time has no zone, so the 25200000 ms (7 hours) subtracted after measuring
            // from the 1970 epoch treats it as UTC+7. A null input makes DateTimeStr return an
            // empty string, which ParseExact rejects with a FormatException.
            return ((long)DateTime.ParseExact(DateTimeStr(longDate), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture).Subtract(new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds - 25200000L).ToString();
        }

        public static string DateTimeStr(object longDate) {
            if (longDate == null) return "";
            // The value is parsed from its text form, so any numeric type or numeric string works.
            long packed = long.Parse(longDate.ToString());

            // 35942400 is 13 × 2764800, and 2764800 is 32 × 86400. Example: 1734859800 gives year
            // 48, month 3, day 15, hour 9 and minute 30, which is "2024/03/15 09:30:00".
            int year = (int)(packed / 35942400L);
            packed -= year * 35942400;

            int month = (int)(packed / 2764800L);
            packed -= month * 2764800;

            int day = (int)(packed / 86400L);
            packed -= day * 86400;

            int hour = (int)(packed / 3600L);
            packed -= hour * 3600;

            int minutes = (int)(packed / 60L);

            year += 1976;
            return year.ToString() + "/" + ((month >= 10) ? month.ToString() : ("0" + month)) + "/" + ((day >= 10) ? day.ToString() : ("0" + day)) + " " + ((hour >= 10) ? hour.ToString() : ("0" + hour)) + ":" + ((minutes >= 10) ? minutes.ToString() : ("0" + minutes)) + ":00";
        }
        
        private string getInvKey(string TrTab, string batch, ADODB.Recordset RS) {
            string stringInvkey = "";
            long INVDATE = 0L;
            try {
                // Parsing the batch to a long and back means only an integer reaches the SQL. Text
                // that is not a number throws inside the try, so the method returns an empty
                // string.
                string sSQL = "Select I INVKEY, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                // Open is given only a source, so the recordset must already have an active
                // connection.
                RS.Open(sSQL);
                if (!RS.EOF) {
                    INVDATE = ((RS.Fields["INVDATE"].Value is System.DBNull) ? 0L : long.Parse(RS.Fields["INVDATE"].Value.ToString()));
                    // Only the first row is read, and its key is encoded by EINVEncode.
                    stringInvkey = ((RS.Fields["INVKEY"].Value is System.DBNull) ? "" : WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString())));
                }
                else throw new Exception();
            } catch {
                // do nothing
            }
            finally {
                // A State of 0 means closed, so the recordset is closed only if Open succeeded,
                // whether the method returned normally or threw.
                if (RS.State != 0) RS.Close();
            }
            return stringInvkey;
        }

        private string getSqlUpdate(string TrTab, string batch, ADODB.Recordset RS) {
            string sSQL = "";
            string mausobk = "";
            string Tushobien10_5 = "";
            long INVDATE = 0L;
            try {
                string sSQLupdl = "Select I, N, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                RS.Open(sSQLupdl);
                if (!RS.EOF) {
                    Tushobien10_5 = ((RS.Fields["N"].Value is System.DBNull) ? "" : RS.Fields["N"].Value.ToString());
                    INVDATE = ((RS.Fields["INVDATE"].Value is System.DBNull) ? 0L : long.Parse(RS.Fields["INVDATE"].Value.ToString()));
                    mausobk = ((RS.Fields["I"].Value is System.DBNull) ? "" : RS.Fields["I"].Value.ToString());
                    sSQL = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + Tushobien10_5.Replace("'", "''") + "', i9 = 1 Where I In (" + mausobk + ")";
                }
                else throw new Exception();
            } catch {
            }
            finally {
                if (RS.State != 0) RS.Close();
            }
            return sSQL;
        }
    }
}
