/*
 * Gives an expression evaluator a set of callable functions, most of them thin wrappers over the
 * Visual Basic runtime, localsetting, mdef, and the current HTTP request and session. Numeric
 * arguments come in as double and are rounded to int or long with checked casts before they reach
 * the VB string and format routines. A value out of range throws OverflowException. Math.Round
 * rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4. Several methods take ref parameters,
 * and DTDF and MDays write new values back into them.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using BOSG;
using BOSL;
using System.Web;

namespace EvalExtend
{
    public class EvalFunctions
    {

        // COUNTING DAYS

        public string aydatetime()
        {
            return localsetting.AyDateTime();
        }

        public DateTime now()
        {
            return DateTime.Now;
        }

        public DateTime today()
        {
            return DateTime.Today;
        }

        public int MTD()
        {
            return DateTime.Today.Month;
        }

        public double currM()
        {
            return DateTime.Today.Month;
        }

        /// <summary>
        /// Weeks start on Sunday, and week 1 is the week that contains January 1.
        /// </summary>
        public double datepart(string p, DateTime d)
        {
            return DateAndTime.DatePart(p, d, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
        }

        public double abs(double num)
        {
            return Math.Abs(num);
        }

        public string left(string str, double index)
        {
            return Strings.Left(str, checked((int)Math.Round(index)));
        }

        public string right(string str, double index)
        {
            return Strings.Right(str, checked((int)Math.Round(index)));
        }

        public string mid(string str, double index, double len)
        {
            return Strings.Mid(str, checked((int)Math.Round(index)), checked((int)Math.Round(len)));
        }

        public int len(string str)
        {
            return Strings.Len(str);
        }

        public string trim(string str)
        {
            return Strings.Trim(str);
        }

        /// <summary>
        /// Both values are computed by the caller before the call, so the branch not taken is still
        /// evaluated.
        /// </summary>
        public double ifn(bool cond, double TrueValue, double FalseValue)
        {
            if (cond) return TrueValue;

            return FalseValue;
        }

        public string ifs(bool cond, string TrueValue, string FalseValue)
        {
            if (cond) return TrueValue;

            return FalseValue;
        }

        public string FormatDouble(double value, double prec)
        {
            // The fourth FormatNumber argument turns on parentheses for negative numbers, so -3
            // with prec 0 formats as "(3)" before ReplaceNumX.
            return (mdef.ReplaceNumX(Strings.FormatNumber(value, checked((int)Math.Round(prec)),TriState.UseDefault,TriState.True)));
        }

        public string FMF(double value, double prec, double mulp)
        {
            var _temp1 = prec;
            // Zero returns an empty string rather than a formatted zero; otherwise the value is
            // scaled first, so value 1500, mulp 1000 and prec 2 format 1.5 as "1.50".
            if (!(value == 0.0))
                return (mdef.ReplaceNumX(Strings.FormatNumber((value / mulp), checked((int)Math.Round(_temp1)), TriState.UseDefault, TriState.True)));

            return (""); 
        }

        public double Int(double value)
        {
            // Conversion.Int floors toward negative infinity, so -2.5 gives -3, where a plain cast
            // would give -2.
            return (Conversion.Int(value));
        }

        public double Round(double value)
        {
            return (Math.Round(value));
        }

        public double Round1(double value, double p)
        {
            return (Math.Round(value, checked((int)Math.Round(p))));
        }

        public string dateadd(ref string spec, double n, ref DateTime d)
        {
            // The result is passed by ref, so any change localsetting.AyDate makes to it stays
            // local to this method.
            DateTime dt = DateAndTime.DateAdd(spec, n, d);
            return localsetting.AyDate(ref dt);
        }

        public int DTDF(ref string p1, ref double date1, ref double date2, ref double addD)
        {
            // Conversions.ToChar keeps only the first character of p1, and the value
            // localsetting.DTDF leaves in dtype is copied back to p1.
            char dtype = Conversions.ToChar(p1);
            long r1 = checked((long)Math.Round(date1));
            long r2 = checked((long)Math.Round(date2));
            int r =localsetting.DTDF(ref dtype, ref r1, ref r2);
            date2 = r2;
            date1 = r1;
            p1 = Conversions.ToString(dtype);
            // addD is added before rounding, so r = 10 and addD = 0.5 round to even and give 10.
            return checked((int)Math.Round(r + addD));
        }

        public string DATESTRVN(ref object d)
        {
            return localsetting.DateStrVN(d);
        }

        public string DATETIMEPARSE(ref string d)
        {
            return (Conversions.ToString(localsetting.DateTimeParse(ref d)));
        }

        public string DATETIMESTRVN(ref object d)
        {
            return localsetting.DateTimeStrVN(d);
        }

        public string urlrequest(ref string param)
        {
            // A missing parameter gives an empty string instead of null.
            if ((HttpContext.Current.Request[param] == null)) return "";
            return (HttpContext.Current.Request[param]);
        }

        public double MDays(ref string d, ref double delta)
        {
            // The caller's d holds a request-parameter name on entry and is overwritten with that
            // parameter's value.
            d = HttpContext.Current.Request[d];
            int p1 = Strings.InStr(d, "/");
            int p2 = Strings.InStrRev(d, "/");
            int p3 = Strings.InStrRev(d, " ");

            // Fewer than two slashes gives -1 and skips parsing.
            double ret = (p1==0 | p2==0 | p1 == p2) ? -1:0;
            if (ret == 0)
            {
                // For "15/03/2024 10:00", p1 = 3, p2 = 6 and p3 = 11, so the month is "03" and the
                // year is mid(d, 7, 4) = "2024".
                int m = Conversions.ToInteger((mid(d, (p1 + 1), (p2 - p1 - 1))));
                int y;
                if((p3==0)) {
                 y = Conversions.ToInteger(right(d, (len(d) - p2)));
                }
                else {
                y = Conversions.ToInteger((mid(d, (p2 + 1), (p3 - p2 - 1))));
                }
                // delta shifts only the month and not the year, so March with delta 1 gives mm =
                // 2, which returns 29 for 2024.
                double mm = (m - delta);
                if (mm == 2)
                {
                    // Any year divisible by 4 counts as a leap year here.
                    if (((y % 4) == 0))
                    {
                        ret = 29;
                    }
                    else
                    {
                        ret = 28;
                    }
                }
                else if (mm == 4 || mm == 6 || mm == 9 || mm == 11)
                {
                    ret = 30;
                }
                else
                {
                    ret = 31;
                }
            }
            return ret;
        }

        public string swapDate(ref string d)
        {
            return mdef.swapDate(d);
        }

        // PRINT FUNCTIONS
        public object INWORDS(ref double num)
        {
            return PRINTING.Printutils.bang_chu(num);
        }

        
        public double CalVCF(double Temperature, double Density15)
        {
            ADODB.Connection conn = null;
            ADODB.Recordset rs = new ADODB.RecordsetClass();
            // OpenDB fills conn by ref, and the recordset is bound to that connection before the
            // calculation uses it.
            mdef.OpenDB(ref conn);
            rs.ActiveConnection = conn;
            return VCFWCF.VCFWCFCalc.CalVCF(ref rs, Temperature, Density15);
        }

        public string SqlIdRange(ref string tabalias)
        {
            long n;
            if (Information.IsNumeric(HttpContext.Current.Session["U_POSNAME"]))
            {
                n = (Conversions.ToLong(HttpContext.Current.Session["U_POSNAME"]));
            }
            else
            {
                // A missing or non-numeric U_POSNAME stops the query build instead of producing an
                // unbounded range.
                throw new Exception("\"Check Session U_POSNAME!\"");
            }
            // A binary compare against an empty string; VB CompareString treats null as empty, so
            // a null alias also gives the form without a prefix.
            if (0 != Operators.CompareString(tabalias, "", false))
            {
                // Both bounds are exclusive, so n = 3 with alias t gives "t.I>30000000 And
                // t.I<40000000".
                return (tabalias + ".I>" + Conversions.ToString(checked(10000000L * n)) + " And " + tabalias + ".I<" + Conversions.ToString(checked(10000000L * (n + 1))));
            }
            return ("I>" + Conversions.ToString(checked(10000000L * n)) + " And I<" + Conversions.ToString(checked(10000000L * (n + 1))));
        }

        public bool isUserRole(ref string RoleN)
        {
            return mdef.isUserRole(ref RoleN);
        }

        // GLOBALVARS
        public string getGlobalVar(ref string var)
        {
            return mdef.getGlobalVar(ref var);
        }
        public string session(ref string var)
        {
            return Conversions.ToString(HttpContext.Current.Session[var]);
        }
        // AYDATE DD/MM/YYYY -> YYMMDD
        public string date6(ref string var)
        {
            string[] s = Strings.Split(var, "/");
            // Each part is padded with "0" and then its last two characters are taken, so
            // "5/3/2024" becomes "240305". Input with fewer than two slashes throws
            // IndexOutOfRangeException.
            return (right(s[2], 2) + right(("0" + s[1]), 2) + right(("0" + s[0]), 2));
        }
        public string extractdatepart(ref string d)
        {
            return (mdef.ExtractDatePart(d));
        }
    }
}
