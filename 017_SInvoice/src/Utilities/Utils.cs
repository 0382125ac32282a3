/*
 * Static helpers for an invoicing program that read single values and configuration rows through
 * ADO Recordsets, turn DBNull field values into defaults, check tax codes, e-mail lists and
 * licence plates, and convert between packed second-count dates, epoch milliseconds and text. Most
 * query helpers open a Recordset the caller passes in, read the first row and close it in finally,
 * so the same Recordset can be passed to the next helper. getIdByC and getCByID instead build
 * their own Recordset on a Connection. Most lookups turn an error into a default such as "",
 * "null" or 0. getSeqSaleLog, getDelayEinv, the two plate flags and getPrice412ESC let the error
 * reach the caller. getPrice412ESC runs getSQLVal and two primary-then-fallback query pairs one
 * after another on a single Recordset.
 */
using ADODB;
using BOSL;
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace SInvoice.Utilities
{
    public class Utils
    {
        public static long getCustIdFromPlxIdOrTax(string plxId, Recordset RS, bool MDFirst = false, bool onlyMD = false, bool onlyCC = false)
        {
            try
            {
                string source = "v_Customer";
                string order = "";
                // onlyMD takes precedence over onlyCC. Only the combined v_Customer view gets an
                // ordering: MDFirst sorts PartyType ascending, otherwise descending, and TOP 1
                // then picks the first row.
                if (onlyMD)
                    source = "MD.Customer";
                else if (onlyCC)
                    source = "Customer";
                else
                    order = MDFirst ? "Order by PartyType" : "Order by PartyType desc";
                // The id is quoted with single quotes doubled and is matched against both columns
                // through the same {1} placeholder, and a null id becomes an empty string.
                RS.Open(string.Format("Select top 1 I from {0} where (plxId ='{1}' Or TaxCode = '{1}') And COALESCE(CustomerRole, 1) = 1 {2}", source, (plxId ?? "").Replace("'", "''"), order));
                return RS.Fields["I"].Value is DBNull ? 0L : long.Parse(RS.Fields["I"].Value.ToString());
            }
            catch
            {
                return 0L;
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
        }

        public static string getIdByC(string tableName, string C, Connection conn)
        {
            Recordset rs = new Recordset();
            rs.ActiveConnection = conn;
            try
            {
                rs.Open("SELECT TOP 1 I FROM " + tableName + " WHERE C = '" + (C ?? "").Replace("'", "''") + "'");
                if (!rs.EOF) return rs.Fields["I"].Value.ToString();
                return "";
            }
            catch
            {
                return "";
            }
            finally
            {
                if (rs.State != 0) rs.Close();
            }
        }

        /// <summary>
        /// Splits a packed second count by successive remainders into year (35942400 per step,
        /// counted from 1976), month (2764800), day (86400), hour, minute and second. For example,
        /// 1739953815 gives "2024/5/10 8:30:15", which is parsed with the current culture and
        /// returned as "10/05/2024 08:30:15". The input must fit in an int, and a remainder that
        /// yields month or day 0 makes DateTime.Parse throw.
        /// </summary>
        public static string DateTimeStrSecond(object tmp)
        {
            long total = Convert.ToInt32(tmp);
            string year = (total / 35942400L + 1976L).ToString();
            string month = (total % 35942400L / 2764800L).ToString();
            string day = (total % 35942400L % 2764800L / 86400L).ToString();
            string hour = (total % 35942400L % 2764800L % 86400L / 3600L).ToString();
            string minute = (total % 35942400L % 2764800L % 86400L % 3600L / 60L).ToString();
            string second = (total % 35942400L % 2764800L % 86400L % 3600L % 60L / 1L).ToString();
            string text = string.Format("{0}/{1}/{2} {3}:{4}:{5}", year, month, day, hour, minute, second);
            return DateTime.Parse(text).ToString("dd/MM/yyyy HH:mm:ss");
        }

        public static string getCByID(string tableName, string ID, Connection conn)
        {
            Recordset rs = new Recordset();
            rs.ActiveConnection = conn;
            try
            {
                rs.Open("SELECT TOP 1 C FROM " + tableName + " WHERE I = '" + (ID ?? "").Replace("'", "''") + "'");
                if (!rs.EOF) return rs.Fields["C"].Value.ToString();
                return "";
            }
            catch
            {
                return "";
            }
            finally
            {
                if (rs.State != 0) rs.Close();
            }
        }

        /// <summary>
        /// Runs any query and returns the first column of the first row as text. It returns the
        /// literal "null" for no row, DBNull or an error, so the result can be spliced straight
        /// into further SQL.
        /// </summary>
        public static string getSQLVal(Recordset RS, string qry)
        {
            string result = "null";
            try
            {
                RS.Open(qry);
                if (!RS.EOF)
                    result = RS.Fields[0].Value is DBNull ? "null" : RS.Fields[0].Value.ToString();
            }
            catch (Exception)
            {
                Console.WriteLine("XXX");
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return result;
        }

        /// <summary>
        /// Same as getSQLVal, but the no-row, DBNull and error cases give "" and errors are not
        /// written to the console.
        /// </summary>
        public static string getSQLValDefault(Recordset RS, string qry)
        {
            string result = "";
            try
            {
                RS.Open(qry);
                if (!RS.EOF)
                    result = RS.Fields[0].Value is DBNull ? "" : RS.Fields[0].Value.ToString();
            }
            catch
            {
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return result;
        }

        /// <summary>
        /// Each call inserts a new SaleLog_Seq row and returns its identity, so every call uses up
        /// a fresh number. NOCOUNT keeps the insert from producing a row-count result ahead of the
        /// SELECT, which is the recordset that gets read. Failures are rethrown wrapped with the
        /// inner exception text.
        /// </summary>
        public static string getSeqSaleLog(ref Recordset RS)
        {
            try
            {
                RS.Open("SET NOCOUNT ON;Insert into SaleLog_Seq values(GetDate()); Select SCOPE_IDENTITY();");
                return RS.Fields[0].Value.ToString();
            }
            catch (Exception ex)
            {
                throw new Exception("Lỗi lấy I trong SaleLog_Seq: " + ex.ToString());
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
        }

        /// <summary>
        /// DBNull becomes ""; a plain null is not handled and ToString throws on it.
        /// </summary>
        public static string StrNull(object s)
        {
            return s is DBNull ? "" : s.ToString();
        }

        public static double CDblNull(object s)
        {
            return s is DBNull ? 0d : Convert.ToDouble(s);
        }

        public static long CLngNull(object s)
        {
            return s is DBNull ? 0L : Convert.ToInt64(s);
        }

        /// <summary>
        /// Unlike the other converters this unboxes directly, so a boxed long, short or decimal
        /// throws InvalidCastException instead of being converted.
        /// </summary>
        public static int CIntNull(object s)
        {
            return s is DBNull ? 0 : (int)s;
        }

        public static decimal DecimNull(object s)
        {
            return s is DBNull ? 0M : Convert.ToDecimal(s);
        }

        /// <summary>
        /// Accepts a 10-character code, or a 14-character code with '-' at index 10. The last three
        /// characters must be digits. The first nine digits are weighted 31, 29, 23, 19, 17, 13, 7,
        /// 5, 3, and 10 minus the sum mod 11 must equal the tenth digit. For example, 123456789
        /// gives a sum of 513, 513 mod 11 is 7, and the check is 3, so 1234567893 passes. A
        /// remainder of 0 gives 10, which no digit can equal.
        /// </summary>
        public static bool CheckMST(string mST)
        {
            bool valid = false;
            if (mST.Length != 14 && mST.Length != 10)
                return false;
            if (mST.Length == 14 && mST[10] != '-')
                return false;
            int length = mST.Length;
            if (!char.IsNumber(mST[length - 1]) || !char.IsNumber(mST[length - 2]) || !char.IsNumber(mST[length - 3]))
                return false;
            int sum = GetInt(mST[0]) * 31 + GetInt(mST[1]) * 29 + GetInt(mST[2]) * 23 + GetInt(mST[3]) * 19 + GetInt(mST[4]) * 17 + GetInt(mST[5]) * 13 + GetInt(mST[6]) * 7 + GetInt(mST[7]) * 5 + GetInt(mST[8]) * 3;
            int check = 10 - sum % 11;
            if (Math.Abs(check) == GetInt(mST[9]))
                valid = true;
            return valid;
        }

        /// <summary>
        /// Subtracts the code of '0' (48), so '0'..'9' map to 0..9; any other character gives its
        /// code offset from '0'.
        /// </summary>
        public static int GetInt(char ss)
        {
            return Convert.ToInt32(ss) - 48;
        }

        /// <summary>
        /// Every comma-separated part must match on its own. Parts are not trimmed, so a space
        /// after a comma fails, and an empty string also fails because it splits into a single
        /// empty item.
        /// </summary>
        public static bool CheckMail(string mail)
        {
            bool valid = true;
            foreach (string item in mail.Split(','))
            {
                valid = valid && CheckMailRegex(item);
            }
            return valid;
        }

        public static bool CheckMailRegex(string mail)
        {
            // The address needs a word-character local part and domain, each optionally joined by
            // single '.' or '-' characters, and it must end in one or more suffixes of 2 or 3 word
            // characters.
            return Regex.IsMatch(mail, "^\\w+([\\.-]?\\w+)*@\\w+([\\.-]?\\w+)*(\\.\\w{2,3})+$");
        }

        /// <summary>
        /// Builds a Unicode SQL string literal with quotes doubled, for example a'b becomes
        /// N'a''b'. A null or empty value becomes the bare keyword null.
        /// </summary>
        public static string valOrNull(string obj)
        {
            return string.IsNullOrEmpty(obj) ? "null" : "N'" + obj.Replace("'", "''") + "'";
        }

        /// <summary>
        /// Reads ZaltalioRefId from SaleLog for a txnid. When payMethod is given, rows with a null
        /// Module count as module 3, and module 2 rows must also match the pay method. Returns ""
        /// on no row, DBNull or error. A two-argument call binds to the overload below, because C#
        /// prefers the overload that needs no default argument.
        /// </summary>
        public static string? getTransByTxnid(Recordset RS, decimal txnid, string? payMethod= "")
        {
            try
            {
                string strSql = "";
                if (string.IsNullOrEmpty(payMethod))
                    strSql = string.Format("Select ZaltalioRefId from SaleLog Where txnid = {0};", txnid);
                else
                    strSql = string.Format("Select ZaltalioRefId from SaleLog Where txnid = {0} and (COALESCE(Module,3) = 3 Or (Module = 2 and PayMethod = N'{1}'));", txnid, payMethod.Replace("'", "''"));
                RS.Open(strSql);
                if (!RS.EOF)
                {
                    return RS.Fields["ZaltalioRefId"].Value is DBNull ? "" : RS.Fields["ZaltalioRefId"].Value.ToString();
                }
            }
            catch (Exception)
            {

            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return "";
        }

        /// <summary>
        /// Unfiltered txnid lookup. The txnid is written into the SQL text through string.Format,
        /// and the method returns "" on no row, DBNull or error.
        /// </summary>
        public static string getTransByTxnid(Recordset RS, decimal txnid)
        {
            try
            {
                string strSql = string.Format("Select ZaltalioRefId from SaleLog Where txnid = {0};", txnid);
                RS.Open(strSql);
                if (!RS.EOF)
                {
                    return RS.Fields["ZaltalioRefId"].Value is DBNull ? "" : RS.Fields["ZaltalioRefId"].Value.ToString();
                }
            }
            catch
            {
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return "";
        }

        /// <summary>
        /// Returns the digitNumber sysvalue text from Sysparams, or "" when it is missing, null or
        /// unreadable.
        /// </summary>
        public static string getDigitNumber(Recordset RS)
        {
            try
            {
                RS.Open("select sysvalue from Sysparams where c = 'digitNumber'");
                if (!RS.EOF)
                {
                    return RS.Fields["sysvalue"].Value is DBNull ? "" : RS.Fields["sysvalue"].Value.ToString();
                }
            }
            catch
            {
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return "";
        }

        /// <summary>
        /// Blocks the calling thread for the number of milliseconds stored as delay_einv. It does
        /// nothing when the row is missing or null, and logs and rethrows any failure, including a
        /// value that cannot be converted to int.
        /// </summary>
        public static void getDelayEinv(Recordset RS)
        {
            try
            {
                RS.Open("select sysvalue from Sysparams where c = 'delay_einv'");
                if (!RS.EOF && !(RS.Fields["sysvalue"].Value is DBNull))
                {
                    Thread.Sleep(Convert.ToInt32(RS.Fields["sysvalue"].Value));
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
        }

        /// <summary>
        /// True only when the LicensePlateRequired value equals the exact string "required", which
        /// is case-sensitive for string values. A missing or null row gives false, and errors are
        /// logged and rethrown.
        /// </summary>
        public static bool isGetNumberPlate(Recordset RS)
        {
            try
            {
                RS.Open("select sysvalue from Sysparams where c = 'LicensePlateRequired'");
                if (!RS.EOF)
                {
                    if (!(RS.Fields["sysvalue"].Value is DBNull) && RS.Fields["sysvalue"].Value.Equals("required"))
                        return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return false;
        }

        /// <summary>
        /// Same check as isGetNumberPlate, driven by the MISA_LicensePlateRequired key.
        /// </summary>
        public static bool isGetNumberPlateMisa(Recordset RS)
        {
            try
            {
                RS.Open("select sysvalue from Sysparams where c = 'MISA_LicensePlateRequired'");
                if (!RS.EOF)
                {
                    if (!(RS.Fields["sysvalue"].Value is DBNull) && RS.Fields["sysvalue"].Value.Equals("required"))
                        return true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return false;
        }

        /// <summary>
        /// Returns VAR2 for the given POS from EInvVersionConfig, or "" on no row, DBNull or error.
        /// </summary>
        public static string GetEInvVersionConfig(Recordset RS, string Pos)
        {
            try
            {
                string strSql = string.Format("Select VAR2 from EInvVersionConfig Where POS = N'{0}';", (Pos ?? "").Replace("'", "''"));
                RS.Open(strSql);
                if (!RS.EOF)
                {
                    return RS.Fields["VAR2"].Value is DBNull ? "" : RS.Fields["VAR2"].Value.ToString();
                }
            }
            catch
            {
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return "";
        }

                /// <summary>
                /// ParseExact throws FormatException unless the text matches the pattern exactly.
                /// The parsed value is treated as local time, so with a UTC+7 local zone,
                /// 01/01/1970 07:00:00 yields "0".
                /// </summary>
                public static string ViettelDateTimeV2(string AYDate, StringBuilder? log = null)
        {
            // Giả sử AYDate đang được lấy ở dạng string "dd/MM/yyyy HH:mm:ss"
            DateTime parsedDate = System.DateTime.ParseExact(AYDate, "dd/MM/yyyy HH:mm:ss", null);

            // Chuyển đổi múi giờ của chúng ta thành UTC
            DateTime utcDate = parsedDate.ToUniversalTime();

            // Với Epoch Time được ghi là số mili giây
            long result = (long)(utcDate - new DateTime(1970, 1, 1, 0, 0, 0)).TotalMilliseconds;
            return result.ToString();
        }

        /// <summary>
        /// Converts epoch milliseconds to UTC and then to local time, and formats the result as
        /// dd/MM/yyyy HH:mm:ss text so that localsetting.DateTimeParse can produce the long value
        /// it returns.
        /// </summary>
        public static long ViettelDateToAYDate(long ViettelDate)
        {
            DateTime utcDate = UnixTimeStampToDateTime(ViettelDate);
            DateTime localDate = utcDate.ToLocalTime();
            string text = localDate.ToString("dd/MM/yyyy HH:mm:ss");
            return localsetting.DateTimeParse(ref text);
        }

        /// <summary>
        /// The result has Kind Utc, which lets the caller's ToLocalTime apply the local offset.
        /// </summary>
        public static DateTime UnixTimeStampToDateTime(long unixTimeStampMilliseconds)
        {
            DateTime epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            return epoch.AddMilliseconds(unixTimeStampMilliseconds);
        }

        /// <summary>
        /// Finds a unit price for a customer, POS and product at tranDate, and sets RefI to the
        /// TPrice row used. The price is 0 and RefI is unchanged when nothing matches. There is no
        /// catch, so query errors reach the caller after the Recordset is closed.
        /// </summary>
        public static decimal getPrice412ESC(long custId, long posId, long tranDate, long productid, Recordset RS,
            ref string RefI)
        {
            decimal price = default;
            try
            {
                // The cast applies to tranDate before the division, and integer division then cuts
                // the value back to the start of its day, for example 1739953815 becomes
                // 1739923200.
                long DateA = (Int32)tranDate / 86400 * 86400;
                string strSrcCond = "";
                string PricingGrp = "411";
                string tMD = "";
                string CreditI = "";
                string Dlevel = "0";
                // A CreditArea of "-1" drops the Role filter. Any other text returned by getSQLVal
                // is inserted as the Role value.
                string CreditArea = getSQLVal(RS, "Select Top 1 CreditArea from BOS.TT where C = '" + PricingGrp + "'");
                // Contract rows valid on DateA. The ordering treats a non-positive toDate as 50,
                // so the first row read is the one with the smallest positive toDate.
                string sqlFilter = "Select PricingGrp,CPeriod,ArmotizationRule,ARMD.toDate,PayDate,Cust2POS.Role, Cust2POS.I, Cust2POS.I creditI, 0 DLevel From Cust2POS Left Join ArmRuleDetails ARMD On ArmotizationRule=ARMD.FK Where [=CNOTAM] And Cust=" +
                            custId.ToString() + " And POS=" + posId.ToString() + (CreditArea != "-1" ? string.Format(" And Role={0}", CreditArea) : "") + " And DateFrom<=" + DateA.ToString() + " And DateTo>=" +
                            DateA.ToString() + " ORDER BY Case When ARMD.toDate<=0 Then 50 Else ARMD.toDate End";

                // Rows with RiskCategory 2 are tried first, and the other categories are used only
                // when none match.
                RS.Open(sqlFilter.Replace("[=CNOTAM]", "RiskCategory=2"));
                if (RS.EOF)
                {
                    RS.Close();
                    RS.Open(sqlFilter.Replace("[=CNOTAM]", "RiskCategory<>2"));
                }
                if (!RS.EOF)
                {
                    CreditI = RS.Fields["creditI"].Value is DBNull ? "" : RS.Fields["creditI"].Value.ToString();
                    Dlevel = RS.Fields["DLevel"].Value is DBNull ? "" : RS.Fields["DLevel"].Value.ToString();
                    if (!(RS.Fields["PricingGrp"].Value is DBNull))
                        tMD = RS.Fields["PricingGrp"].Value.ToString();
                }
                if (RS.State != 0) RS.Close();

                // A contract pricing group other than empty or -1 wins; otherwise the customer's
                // own PricingGrp from v_Customer is used as srcID.
                if (tMD != "" && tMD != "-1")
                    strSrcCond = " And srcID=" + tMD;
                else
                    strSrcCond = " And srcID=(Select PricingGrp from v_Customer Where I=" + custId.ToString() + ")";

                string srcClass = "13110";
                string dstClass = "101015";
                string waterClass = "51111";
                // For each waterClass, srcID, dstID and waterID, selects the PC1 or PC3 row with
                // the latest D at or before tranDate whose i10 is null or not earlier than
                // tranDate.
                string TPLSQL = "Select TPrice.* From TPrice Inner Join (Select waterClass, srcID, dstID, waterID, Max(D) As MD From TPrice Where T In ('PC1','PC3') And D<=" +
                    tranDate.ToString() + " And (i10 Is Null Or i10>=" + tranDate.ToString() + ") Group By waterClass, srcID, dstID, waterID) MaxDate On TPrice.D=MaxDate.MD And TPrice.waterClass=MaxDate.waterClass And TPrice.srcID=MaxDate.SrcID And TPrice.dstID=maxDate.dstId And TPrice.waterID=maxDate.waterID And TPrice.T In ('PC1','PC3')";

                string CondDis;
                if (Dlevel == "0")
                {
                    // Discounts come from the latest effective PC8 row for this product, whose
                    // dstID is the POS's MAR and whose source matches strSrcCond. i2 is read as
                    // the discount amount.
                    CondDis = "Select waterId As DisWater, i2 As Dis From TPrice Inner Join (Select waterId As water2,Max(D) as D2 From TPrice Where T='PC8' And D<=" +
                                    tranDate + strSrcCond + " And (i10 Is Null Or i10>=" + tranDate + ") And (dstID=(Select MAR From POS Where I=" + posId.ToString() + ") And waterID=" + productid.ToString() + ") Group By waterID)M2 On waterId=water2 And D=D2 Where T='PC8' And D<=" + tranDate + strSrcCond + " And (i10 Is Null Or i10>=" + tranDate + ")";
                }
                else
                    CondDis = "Select P As DisWater, Discount As Dis From v_CustContractDiscount Where FK=" + CreditI;

                string POSCond = " (Select Grp from POS Where I= " + posId.ToString() + ") ";
                // The price is i7 minus the discount, with a missing discount counted as 0. Rows
                // are limited to the fixed classes, a dstID of -1 or the POS group, and the
                // product. [=SRCMATCH] is replaced by the source filter.
                string strSQP = "Select i7- Coalesce(Dis,0) price, TPL.I refI  From (" + TPLSQL + ") TPL LEFT JOIN (" + CondDis + ")Dis On waterID=DisWater Inner Join v_Pa On waterID=v_Pa.I Inner Join MD.PGrp1 On v_Pa.Grp1=PGrp1.I Where srcClass='" + srcClass + "' And dstClass='" + dstClass + "' And waterClass='" + waterClass + "'[=SRCMATCH]  And (dstID=-1 Or dstID=" + POSCond + ") And waterID=" + productid.ToString();


                // The customer's source group is tried first, and the generic SrcID=-1 prices are
                // used only when that returns no rows.
                RS.Open(strSQP.Replace("[=SRCMATCH]", strSrcCond));
                if (RS.EOF)
                {
                    RS.Close();
                    RS.Open(strSQP.Replace("[=SRCMATCH]", " And SrcID=-1"));
                }
                if (!RS.EOF)
                {
                    RefI = RS.Fields["refI"].Value is DBNull ? "" : RS.Fields["refI"].Value.ToString();
                    // The value is parsed from its text with the current culture.
                    price = RS.Fields["price"].Value is DBNull ? 0M : Convert.ToDecimal(decimal.Parse(RS.Fields["price"].Value.ToString()));
                }
                RS.Close();
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return price;
        }
        /// <summary>
        /// Splits the value with the same step sizes as DateTimeStrSecond but drops the seconds,
        /// for example 1739953815 gives "2024-05-10T08:30:00+07:00". DBNull gives "".
        /// </summary>
        public static string DateTimeStrVN(object tmp)
        {
            if (tmp is DBNull)
                return "";
            else
            {
                int y = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 35942400L)));
                tmp = Operators.SubtractObject(tmp, checked(y * 35942400L));
                int m = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 2764800)));
                tmp = Operators.SubtractObject(tmp, checked(m * 2764800));
                int d = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 86400)));
                tmp = Operators.SubtractObject(tmp, checked(d * 86400));
                int h = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 3600)));
                tmp = Operators.SubtractObject(tmp, checked(h * 3600));
                int n = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 60)));
                int YY = checked(y + 1976);
                // Month, day and hour are padded to two digits, and seconds are always written
                // as 00 with a fixed +07:00 offset.
                return "" + Conversions.ToString(YY) + "-" + (m < 10 ? "0" + Conversions.ToString(m) : Conversions.ToString(m)) + "-" + (d < 10 ? "0" + Conversions.ToString(d) : Conversions.ToString(d)) + "T" + (h < 10 ? "0" + Conversions.ToString(h) : Conversions.ToString(h)) + ":" + Strings.Right("0" + Conversions.ToString(n), 2) + ":00+07:00";
            }
        }

        /// <summary>
        /// An empty or null plate is accepted. Otherwise it must be in upper case and match one of
        /// four shapes, such as 30A-123.45, 30AB-1234, 30-123-AB-12 or AB-12-34.
        /// </summary>
        public static bool CheckBSX(string r)
        {
            if (string.IsNullOrEmpty(r))
                return true;
            if (Regex.IsMatch(r, "^[0-9]{2}[A-Z]{1,2}-[0-9]{3}\\.[0-9]{2}$") || Regex.IsMatch(r, "^[0-9]{2}[A-Z]{1,2}-[0-9]{4}$"))
                return true;
            if (Regex.IsMatch(r, "^[0-9]{2}-[0-9]{3}-[A-Z]{2}-[0-9]{2}$"))
                return true;
            if (Regex.IsMatch(r, "^[A-Z]{2}-[0-9]{2}-[0-9]{2}$"))
                return true;
            return false;
        }

    }
}
