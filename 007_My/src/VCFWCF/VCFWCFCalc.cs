/*
 * Provides static density and correction-factor calculations. CalWCF is pure arithmetic; the other
 * public methods query tables through a caller-supplied ADODB recordset and linearly interpolate
 * between bracketing rows. Each query opens that recordset, reads the first field of the first row
 * (0 when no row comes back) and closes it again, so RS must arrive closed and is reused for every
 * query in a calculation. CalVCF snaps the temperature to a step of 25 hundredths, brackets the
 * density with getDU and blends two VCFTable values. DTT2D15 and DTT2D15SQL bracket Dtt among T53B
 * rows and blend their D15 values, differing only in row-limiting SQL syntax, and all interpolated
 * results are rounded to four decimals.
 */
using System;
using System.Linq;
using System.Reflection;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace VCFWCF
{
    /// <summary>
    /// StandardModule marks the class as a Visual Basic module, so VB callers can use its members
    /// without qualifying them.
    /// </summary>
    [StandardModule]
    public sealed class VCFWCFCalc
    {

        /// <summary>
        /// Rounds half up by comparing the fraction above the floor: 2.5 gives 3, 2.4 gives 2, and
        /// -2.5 gives -2 because Int floors toward negative infinity.
        /// </summary>
        private static double Round(double num)
        {
            double result;
            if (num - Conversion.Int(num) >= 0.5)
            {
                result = Conversion.Int(num) + 1.0;
            }
            else
            {
                result = Conversion.Int(num);
            }
            return result;
        }

        /// <summary>
        /// Negative densities give 0; otherwise the branch depends on the density's current-culture
        /// string, where "0.8456" has six characters and Mid from position 5 yields "56", so num is
        /// 6.
        /// </summary>
        public static double CalWCF(double density15)
        {
            double result;
            double s;
            if (density15 < 0.0)
            {
                s = 0.0;
            }
            else
            {
                string str = Conversions.ToString(density15);
                if (Strings.Len(str) < 6)
                {
                    s = density15 - 0.0011;
                }
                else
                {
                    double num = Conversions.ToDouble(Strings.Mid(str, 5, 2)) % 10.0;
                    s = density15 - num / 10000.0 - 0.0011 + 0.0001 * num;
                }
            }
            result = s;
            return result;
        }

        /// <summary>
        /// Density15 must equal a dens_15 value exactly and Temperature names the column, so a
        /// scaled temperature of 1525 reads column t1525; no matching row gives 0.
        /// </summary>
        private static double sCalVCF(ref ADODB.Recordset RS, ref double Temperature, ref double Density15)
        {
            ADODB.Recordset recordset = RS;
            string stmt = "Select t" + Conversions.ToString(Temperature) + " from MD.VCFTable where dens_15 =" + Conversions.ToString(Density15);
            recordset.Open(BOSL.localsetting.QryCheckRW(ref stmt), Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, -1);
            double result;
            if (RS.EOF)
            {
                result = 0.0;
            }
            else
            {
                result = Conversions.ToDouble(RS.Fields[0].Value);
            }
            RS.Close();
            return result;
        }

        public static double CalVCF(ref ADODB.Recordset RS, double Temperature, double Density15)
        {
            Temperature *= 100.0;
            // For example 15.13 becomes 1513, and 1513 / 25 = 60.52 rounds to 61, giving 1525.
            Temperature = Round(Temperature / 25.0) * 25.0;
            double u = 0.0;
            double d = 0.0;
            getDU(Density15, ref d, ref u);
            double result;
            double vcf;
            // A density already on an even thousandth needs one lookup; otherwise num (at d) and
            // num2 (at u) are blended with weight (u - D) / (u - d) on num.
            if (d == u)
            {
                vcf = sCalVCF(ref RS, ref Temperature, ref Density15);
            }
            else
            {
                double num = sCalVCF(ref RS, ref Temperature, ref d);
                double num2 = sCalVCF(ref RS, ref Temperature, ref u);
                vcf = (num * (Density15 - u) + num2 * (d - Density15)) / (d - u);
            }
            result = Round(vcf * 10000.0) / 10000.0;
            return result;
        }

        /// <summary>
        /// Runs any single-value query on RS and leaves RS closed, ready for the next call.
        /// </summary>
        private static double getSQLNum(ref ADODB.Recordset RS, ref string Stmt)
        {
            RS.Open(BOSL.localsetting.QryCheckRW(ref Stmt), Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, -1);
            double result;
            if (RS.EOF)
            {
                result = 0.0;
            }
            else
            {
                result = Conversions.ToDouble(RS.Fields[0].Value);
            }
            RS.Close();
            return result;
        }

        public static double DTT2D15(ref ADODB.Recordset RS, double T, double Dtt)
        {
            // Snaps T to the nearest 0.25: 20.1 gives 2010, and 2010 / 25 = 80.4 rounds to 80, so
            // T becomes 20.0.
            T = Round((100.0 * T) / 25.0) * 25.0;
            T /= 100.0;
            double result;
            // The ordered inner query with outer Rownum<2 picks the smallest Dtt at or above the
            // input; the next query picks the largest at or below.
            string stmt = "Select Dtt From (Select Dtt From MD.T53B Where Dtt>=" + Conversions.ToString(Dtt) + " Order By Dtt) Where Rownum<2";
            double dtt_Up = getSQLNum(ref RS, ref stmt);
            stmt = "Select Dtt From (Select Dtt From MD.T53B Where Dtt<=" + Conversions.ToString(Dtt) + " Order By Dtt Desc) Where Rownum<2";
            double dtt_Low = getSQLNum(ref RS, ref stmt);
            // A missing bracket, or a stored Dtt of 0, yields 0 instead of interpolating.
            if (dtt_Low == 0.0 | dtt_Up == 0.0)
            {
                result = 0.0;
            }
            else
            {
                stmt = string.Concat(new string[]
                {
                    "Select D15 From MD.T53B Where T=",
                    Conversions.ToString(T),
                    " And Rownum<2 And Dtt=",
                    Conversions.ToString(dtt_Low)
                });
                double d_Low = getSQLNum(ref RS, ref stmt);
                stmt = string.Concat(new string[]
                {
                    "Select D15 From MD.T53B Where T=",
                    Conversions.ToString(T),
                    " And Rownum<2 And Dtt=",
                    Conversions.ToString(dtt_Up)
                });
                double d_Up = getSQLNum(ref RS, ref stmt);
                // An exact table hit makes both brackets equal, so IIf adds 0 and the result is
                // d_Low; IIf evaluates both branches, but double division by zero gives NaN or
                // infinity rather than throwing.
                decimal num2 = Conversions.ToDecimal(Operators.AddObject(d_Low, Interaction.IIf(dtt_Up - dtt_Low == 0.0, 0, (d_Up - d_Low) * (Dtt - dtt_Low) / (dtt_Up - dtt_Low))));
                // Multiplying in decimal before rounding keeps four decimal places, e.g. 0.84567
                // becomes 8456.7, then 8457, then 0.8457.
                result = Round(Convert.ToDouble(decimal.Multiply(num2, new decimal(10000L)))) / 10000.0;
            }
            return result;
        }

        /// <summary>
        /// Follows the same steps as DTT2D15, but uses TOP 1 instead of Rownum subqueries to limit
        /// rows.
        /// </summary>
        public static double DTT2D15SQL(ref ADODB.Recordset RS, double T, double Dtt)
        {
            T = Round((100.0 * T) / 25.0) * 25.0;
            T /= 100.0;
            double result;
            string stmt = "Select Top 1 Dtt From MD.T53B Where Dtt>=" + Conversions.ToString(Dtt) + " Order By Dtt";
            double dtt_Up = getSQLNum(ref RS, ref stmt);
            stmt = "Select Top 1 Dtt From MD.T53B Where Dtt<=" + Conversions.ToString(Dtt) + " Order By Dtt Desc";
            double dtt_Low = getSQLNum(ref RS, ref stmt);
            if (dtt_Low == 0.0 | dtt_Up == 0.0)
            {
                result = 0.0;
            }
            else
            {
                stmt = string.Concat(new string[]
                {
                    "Select Top 1 D15 From MD.T53B Where T=",
                    Conversions.ToString(T),
                    " And Dtt=",
                    Conversions.ToString(dtt_Low)
                });
                double d_Low = getSQLNum(ref RS, ref stmt);
                stmt = string.Concat(new string[]
                {
                    "Select Top 1 D15 From MD.T53B Where T=",
                    Conversions.ToString(T),
                    " And Dtt=",
                    Conversions.ToString(dtt_Up)
                });
                double d_Up = getSQLNum(ref RS, ref stmt);
                decimal num2 = Conversions.ToDecimal(Operators.AddObject(d_Low, Interaction.IIf(dtt_Up - dtt_Low == 0.0, 0, (d_Up - d_Low) * (Dtt - dtt_Low) / (dtt_Up - dtt_Low))));
                result = Round(Convert.ToDouble(decimal.Multiply(num2, new decimal(10000L)))) / 10000.0;
            }
            return result;
        }

        /// <summary>
        /// Sets d to an even thousandth at or below dens, and u to d + 0.002 unless dens equals d;
        /// for example 0.8445 gives Int(844.5) = 844, which is even, so d is 0.844 and u is 0.846.
        /// </summary>
        private static void getDU(double dens, ref double d, ref double u)
        {
            d = dens;
            // An odd thousandths digit steps down by 0.0001 until it turns even, so 0.8457 falls
            // into the 844 range.
            while (Conversion.Int(d * 1000.0) % 2.0 != 0.0)
            {
                d -= 0.0001;
            }
            d = Conversion.Int(d * 1000.0) / 1000.0;
            if (dens != d)
            {
                u = d + 0.002;
            }
            else
            {
                u = d;
            }
        }
    }
}
