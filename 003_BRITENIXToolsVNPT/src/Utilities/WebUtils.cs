extern alias vbweb;
using System;
using System.Globalization;
using System.Text;
using ADODB;
using BOSL;
using WebTool = vbweb::WebUtils.WebTool;

namespace BRITENIX.Utilities.VNPT
{
    /// <summary>
    /// The e-invoice services' helpers: the program's own (021 WebUtils.WebTool and BOSL) under the
    /// names these services call, and the few that stand nowhere else.
    /// </summary>
    public static class WebUtils
    {
        /// <summary>The SOAP call of WebTool, with the request and its result written to sbLog.</summary>
        public static string CallWebService(ref string url, ref string xmlns, ref string func, ref string xmlParams, int timeoutMs, ref string errMsg, StringBuilder sbLog)
        {
            string result = WebTool.CallWebService(ref url, ref xmlns, ref func, ref xmlParams, timeoutMs, ref errMsg);
            sbLog?.AppendLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss >> ") + func + " " + url + " => " + result + (string.IsNullOrEmpty(errMsg) ? "" : " " + errMsg));
            return result;
        }

        public static string ExtractToken(ref string text, ref string tag) => WebTool.ExtractToken(ref text, ref tag);
        public static string VNPTDate2AyDate(ref string s) => WebTool.VNPTDate2AyDate(ref s);
        public static string GetErrMsg(int code) => WebTool.GetErrMsg(code);
        public static string EInvNumber(string num, int len) => WebTool.EInvNumber(num, len);
        public static long DateParse(ref string d) => localsetting.DateParse(ref d);
        public static string DateStrVN(object d) => localsetting.DateStrVN(d);
        public static string DateTimeStrVN(object d) => localsetting.DateTimeStrVN(d);
        public static long SQLgetDate() => localsetting.SQLgetDate();

        /// <summary>The invoice key of a document: "company.id" before the key cutover, else WebTool's code.</summary>
        public static string EINVEncode(long id, long packedDate, string company)
        {
            return packedDate < 1520726400 ? company + "." + id : WebTool.EINVEncode(id, packedDate);
        }

        /// <summary>An amount (its digits) in Vietnamese words.</summary>
        public static string numberToWord(string digits) => WebTool.ebang_chu(double.Parse(digits, CultureInfo.InvariantCulture)).Trim();

        public static void SQLExec(ref Recordset RS, ref string sql, ref bool writeLog, ref string seqName, ref string schemaName, ref string tabName, ref long recId, ref string op)
            => databasesys.SQLExec(ref RS, ref sql, ref writeLog, ref seqName, ref schemaName, ref tabName, ref recId, ref op);

        /// <summary>The number of decimals of quantities (Sysparams digitNumber).</summary>
        public static string getDigitNumber(Recordset RS) => SysParam(RS, "digitNumber");

        /// <summary>Whether invoices carry the vehicle's number plate (Sysparams LicensePlateRequired).</summary>
        public static bool isGetNumberPlate(Recordset RS) => SysParam(RS, "LicensePlateRequired") == "required";

        /// <summary>The POS's e-invoice version setting (EInvVersionConfig.VAR2).</summary>
        public static string GetEInvVersionConfig(Recordset RS, string POS)
            => BOSG.mdef.GetSQLVal(ref RS, "Select VAR2 From EInvVersionConfig Where POS=" + BOSL.databasesys.SQLCharConvert(POS));

        /// <summary>A date "dd/MM/yyyy" as the cash-register invoice writes it, yyyy-MM-dd.</summary>
        public static string ConvertDateMTT(string d, bool withTime)
        {
            DateTime t = DateTime.ParseExact(d.Trim(), withTime ? "dd/MM/yyyy HH:mm:ss" : "dd/MM/yyyy", CultureInfo.InvariantCulture);
            return t.ToString(withTime ? "yyyy-MM-ddTHH:mm:ss" : "yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        /// <summary>Midnight after the day of a date of the program's calendar.</summary>
        public static long convertToNext0Hour(string packed)
        {
            string next = DateTime.ParseExact(localsetting.DateStrVN(long.Parse(packed)), "dd/MM/yyyy", CultureInfo.InvariantCulture).AddDays(1).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
            return localsetting.DateParse(ref next);
        }

        private static string SysParam(Recordset RS, string key)
            => BOSG.mdef.GetSQLVal(ref RS, "Select sysvalue From Sysparams Where c=" + BOSL.databasesys.SQLCharConvert(key));
    }
}
