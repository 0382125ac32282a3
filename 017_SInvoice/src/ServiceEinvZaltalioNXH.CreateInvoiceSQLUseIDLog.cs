using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;

using SInvoice.Model;
using SInvoice.Utilities;
using Newtonsoft.Json;
using System.Security.Cryptography.X509Certificates;
using Microsoft.VisualBasic;
using ADODB;

namespace SInvoice

{
    public partial class ServiceEinvZaltalioNXH
    {
        #region [ Method ]
        /// <summary>
        /// Returns "||||||true||00||message" on success or "||||||false||code||message" on failure.
        /// Inv must hold the row's B value, and sqlCommand must return a RefKey column for the
        /// recovery path in the outer catch.
        /// </summary>
        public string CreateInvoiceSQLUseIDLog(string sqlCommand, string TrType, string Inv, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " CreateInvoiceSQLUseIDLog Tạo hóa đơn mới \r\n ");
            // es is the result string, and each branch below overwrites it.
            string es = "", InvID = Inv;
            // Stays -1 unless it is set to 0 (cancelled invoice) or 99 (row not found). It is the
            // code reported by the outer catch.
            long _ErrorNumber = -1;
            // sqlCommandT stays empty unless a branch builds an update, and the check before
            // SQLExec skips the database write when it is empty.
            string ex = "", sqlCommandT = "";
            try
            {
                #region Hóa đơn bán
                // A non-empty exception field aborts before any query. The outer catch then
                // replaces es with a failure string built from this message.
                if (exception != null && exception != "")
                {
                    es = exception;
                    throw new Exception(exception);
                }

                // Single quotes in Inv are doubled, so A'B is sent as 'A''B'. Column D is read
                // both as InvDate and as IssueDate, so both dates come from the same value.
                string sqlCommandt = "Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T2011 TR \r\n" +
                                    "                        Where Left(WaterClass,3)='333' And TR.B = '" + (InvID ?? "").Replace("'", "''") + "'";

                Console.WriteLine(sqlCommandt);
                Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommandT: \r\n " + sqlCommandt);

                // RS2 is shared instance state, so each exit path below closes it when State != 0.
                RS2.Open(sqlCommandt);
                string invLineID = "0", sInvSeries = "", invNumberFull, sDocN="", sInvNumber = "", vInvDate="", vIssueDate="",U5=" ";
                long L=0;
                string V="T2011";
                if (!RS2.EOF)
                {

                    sDocN = RS2.Fields["N"].Value is DBNull ? "" : RS2.Fields["N"].Value.ToString();
                    // Defaults to "0". The value is placed unquoted into later IN (...) clauses
                    // and seeds the transaction UUID.
                    invLineID = RS2.Fields["InvID"].Value is DBNull ? "0" : RS2.Fields["InvID"].Value.ToString();
                    sInvSeries = RS2.Fields["InvSeri"].Value is DBNull ? "" : RS2.Fields["InvSeri"].Value.ToString();
                    sInvNumber = RS2.Fields["InvNumber"].Value is DBNull ? "" : RS2.Fields["InvNumber"].Value.ToString();
                    // For example, series "X" and number "12" give "X12", which is shown in the
                    // cancellation message.
                    invNumberFull = sInvSeries + sInvNumber;

                    string sInvDate = RS2.Fields["InvDate"].Value is DBNull ? "" : RS2.Fields["InvDate"].Value.ToString();
                    // serviceVersion V2 uses Utils.ViettelDateTimeV2; any other version uses the
                    // instance ViettelDateTime. Both take the string normalised by
                    // Utils.DateTimeStrSecond.
                    vInvDate = (serviceVersion== VIETTEL_SERVICE_VERSION.V2) 
                        ? Utils.ViettelDateTimeV2(Utils.DateTimeStrSecond(sInvDate),null) 
                        : ViettelDateTime(Utils.DateTimeStrSecond(sInvDate));
                    string sIssueDate = RS2.Fields["IssueDate"].Value is DBNull ? "" : RS2.Fields["IssueDate"].Value.ToString();
                    vIssueDate =(serviceVersion == VIETTEL_SERVICE_VERSION.V2) 
                        ? Utils.ViettelDateTimeV2(Utils.DateTimeStrSecond(sIssueDate),null)
                        : ViettelDateTime(Utils.DateTimeStrSecond(sIssueDate));
                    string contentType = "application/x-www-form-urlencoded";
                    string strToken = "";
                    string resToken = "";
                    string requestToken = "{\"username\":\"" + user + "\",\"password\":\"" + password + "\"}";
                    // This masked copy is the one written to Log, so the password does not appear
                    // in the log.
                    string requestTokenLog = "{\"username\":\"" + user + "\",\"password\":\"***\"}";

                    //đăng nhập token lấy access_token 
                    #region Lấy mã AccessToken
                    try
                    {
                        // A failed request, bad JSON or a null accessToken all land in the catch
                        // below. The token is sent onward as a form-style "access_token=..."
                        // string.
                        resToken = CreateRequest.webRequestgetToken(this.endPointToken, requestToken, timeOut, ref ex);
                        var accessToken = JsonConvert.DeserializeObject<responseGetAccessToken>(resToken);
                        strToken = "access_token=" + accessToken.access_token;
                    }
                    catch (Exception ex7)
                    {

                        // Logs the endpoint, the masked request and the raw response, then closes
                        // RS2 and rethrows so the outer catch builds the failure string.
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " endPointToken: \r\n " + this.endPointToken);
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " request: \r\n " + requestTokenLog);
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " resToken: \r\n " + resToken);


                        if (RS2.State != 0) RS2.Close();
                        throw new Exception("[endPointToken] Kiểm tra lại tài khoản đăng nhập NCC hóa đơn: " + resToken + " || " + ex7.Message);

                    }

                    #endregion

                    // The provider is searched by this UUID, which is derived from invLineID.
                    string transactionUuid = GenerateUUID(invLineID);
                    Console.WriteLine(transactionUuid);
                    // A form-urlencoded body that matches contentType, with both values
                    // URL-encoded.
                    string jsonParamsearchbytransactionid = "supplierTaxCode=" +
                                System.Web.HttpUtility.UrlEncode(taxCode) +
                                "&transactionUuid=" +
                                System.Web.HttpUtility.UrlEncode(transactionUuid);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " searchInvoiceByTransactionUuid: \r\n " + searchInvoiceByTransactionUuid);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " jsonParamsearchbytransactionid: \r\n " + jsonParamsearchbytransactionid);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " request: \r\n " + requestTokenLog);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " serviceVersion: \r\n " + serviceVersion.ToString());
                    string res = CreateRequest.webRequest(this.searchInvoiceByTransactionUuid, jsonParamsearchbytransactionid, strToken, "POST", contentType, timeOut, ref ex, serviceVersion);
                    ResponseSearchbytransactionUid res1=new ResponseSearchbytransactionUid();
                    // kiểm tra nếu ko có thì tạo hóa đơn// kiểm tra nếu có thì update DB. 
                    if (res.Contains("NOT_FOUND_DATA") || res.Contains("INVOICE_NOT_EXIST"))
                    {
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Bắt đầu tạo hóa đơn \r\n ");
                        try
                        {
                            es = CreateInvoiceViettelUseIDLog(sqlCommand, TrTab, Template, Seri, Log);
                        }
                        catch (Exception)
                        {
                            // The outer finally closes only RS, so RS2 is closed here before the
                            // rethrow.
                            if (RS2.State != 0) RS2.Close();
                            throw;
                        }
                    }
                    else// nếu có thì update.
                    {
                        try
                        {
                            // A response that cannot be parsed is rethrown together with its raw
                            // text.
                            res1 = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(res);
                        }
                        catch (Exception esf)
                        {
                            if (RS2.State != 0) RS2.Close();
                            throw new Exception("[searchInvoiceByTransactionUuid] Lỗi trong quá trình xử lý dữ liệu trả về: " + res + " || " + esf.Message);

                        }
                        bool isCancel = false;
                        try
                        {
                            // Compares the status text case-insensitively. An empty result list or
                            // a null status throws, is swallowed, and leaves isCancel false.
                            isCancel = res1.result[0].status.Equals("Hóa đơn xóa bỏ", StringComparison.CurrentCultureIgnoreCase);
                        }
                        catch { }
                        if (isCancel)
                        {
                            // A cancelled invoice still counts as success, with error number 0.
                            _ErrorNumber = 0;
                            es = "||||||true||00||Hoá đơn điện tử " + invNumberFull + " đã huỷ. ";
                            try
                            {
                                // invoiceNo is split at six characters: "AB12CD0000045" gives i11
                                // "AB12CD" and i12 "0000045". issueDate is parsed as a long and
                                // converted into i5. A short invoiceNo or a non-numeric date is
                                // swallowed here, so sqlCommandT stays empty and nothing is
                                // written, although es still reports the cancellation.
                                sIssueDate = res1.result[0].issueDate;
                                long issueAYDate = Utils.ViettelDateToAYDate(long.Parse(sIssueDate.ToString()));
                                sqlCommandT = "Update T2011 Set U4 = 0, i12 = '" + res1.result[0].invoiceNo.Substring(6).Replace("'", "''") + "', i11 = '" + res1.result[0].invoiceNo.Substring(0, 6).Replace("'", "''") + "',U5 = '" + (res1.result[0].reservationCode ?? "").Replace("'", "''") + "',i5 = " + issueAYDate.ToString() + " Where I In (" + invLineID + ") And ET = 3";
                                Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái hủy \r\n ");
                            }
                            catch { }
                        }
                        else if (string.IsNullOrEmpty(res1.errorCode))// đã phát hành thì cập nhật thông tin vào db
                        {
                            // A null or empty errorCode is treated as issued. Unlike the cancelled
                            // branch, failures here are not caught locally and reach the outer
                            // catch.
                            sIssueDate = res1.result[0].issueDate;
                            long issueAYDate = Utils.ViettelDateToAYDate(long.Parse(sIssueDate.ToString()));
                            sqlCommandT = "Update T2011 Set U4 = 0, i12 = '" + res1.result[0].invoiceNo.Substring(6).Replace("'", "''") + "', i11 = '" + res1.result[0].invoiceNo.Substring(0, 6).Replace("'", "''") + "',U5 = '" + (res1.result[0].reservationCode ?? "").Replace("'", "''") + "',i5 = " + issueAYDate.ToString() + " Where I In (" + invLineID + ") And ET = 3";
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + sqlCommandT);
                            es = "||||||true||00||Đã cập nhật hóa đơn điện tử ";
                        }
                        else if (res1.errorCode == "ERROR")//nếu chưa phát hành và lỗi -> bỏ qua lần này
                        {
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response: \r\n " + res);
                            // Reports the provider's own errorCode and description, and marks the
                            // row U4 = 3.
                            es = "||||||false||" + res1.errorCode + "||" + res1.description;

                            sqlCommandT = "Update T2011 Set U4 = 3 Where I In (" + invLineID + ") And ET = 3";

                        }
                        else if (res1.errorCode == "UnAuthorize")//nếu chưa phát hành và lỗi -> bỏ qua lần này
                        {
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response: \r\n " + res);
                            // Same row update as ERROR, but the message asks for the service
                            // credentials to be checked.
                            es = "||||||false||" + res1.errorCode + "||Kiểm tra lại user pass service";

                            sqlCommandT = "Update T2011 Set U4 = 3 Where I In (" + invLineID + ") And ET = 3";

                        }
                        else
                        {
                            // Any other errorCode falls back to creating the invoice. If the call
                            // throws, RS2 is closed only by the outer flow, not here.
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Bắt đầu tạo hóa đơn \r\n ");
                            es = CreateInvoiceViettelUseIDLog(sqlCommand, TrTab, Template, Seri, Log);
                        }
                    }
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "\r\n Đã pass kiểm tra Transactionuuid \r\n ");
                }
                else
                {
                    // No T2011 row matched the B value, so there is nothing to search for or
                    // create.
                    _ErrorNumber = 99;
                    es = "||||||false||" + _ErrorNumber + "||Lỗi Không tìm thấy chứng từ Trong Zaltalio!  " + sqlCommandt;
                }
                // RS2 is closed before the update runs.
                if (RS2.State != 0) RS2.Close();
                if (sqlCommandT != "")
                {
                    try
                    {
                        bool reT = true;
                        string strErT = "";
                        string getAT = "";
                        string getET = "U";
                        long getET2 = 0;
                        // Passes V ("T2011") and getET2 (0) by reference along with the built
                        // command. The arguments are locals because SQLExec takes every parameter
                        // by ref.
                        BOSL.databasesys.SQLExec(ref RS,ref sqlCommandT, ref reT, ref strErT, ref getAT, ref V, ref getET2, ref getET); 
                    }
                    catch (Exception e1)
                    {
                        // If the update throws, this fallback sets U4 = 3 on TrTab, not T2011, and
                        // only where U4 is still null. The error is logged, and an exception from
                        // the fallback itself reaches the outer catch.
                        string com = "Update " + TrTab + " Set U4 = 3 Where I In (" + invLineID + ") And ET = 3 And U4 is null";
                        bool reT = true;
                        string strErT = "";
                        string getAT = "";
                        string getET = "U";
                        BOSL.databasesys.SQLExec(ref RS,ref com, ref reT, ref strErT, ref getAT, ref TrTab, ref L, ref getET);
                        Log.AppendLine(e1.ToString());
                    }
                }
                #endregion
            }
            catch (Exception ex2)
            {
                try
                {
                    // Recovery path: re-runs the caller's sqlCommand on RS to read RefKey, loads
                    // the TrTab row with I = RefKey, ET = 3 and a '333' WaterClass prefix, and
                    // sets U4 = 3 there if it is still null.
                    if (RS.State != 0) RS.Close();
                    RS.Open(sqlCommand);
                   
                    if (!RS.EOF)
                    {
                        string refij = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        if (RS.State != 0) RS.Close();
                        string comK = "Select * From " + TrTab + " Where ET=3 And Left(WaterClass,3) = '333' And I = " + refij;
                        RS.Open(comK);
                        if (!RS.EOF)
                        {
                            string refij2 = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                            long refijk;
                            // refijk stays 0 when B is not numeric, and it is passed to SQLExec as
                            // is.
                            long.TryParse(refij2, out refijk);
                            if (RS.State != 0) RS.Close();
                            string com = "Update " + TrTab + " Set U4 = 3 Where I In (" + refij + ") And ET = 3 And U4 is null";
                            bool reT = true;
                            string strErT = "";
                            string getAT = "";
                            string getET = "U";
                            BOSL.databasesys.SQLExec(ref RS, ref com, ref reT, ref strErT, ref getAT, ref TrTab, ref refijk, ref getET);
                        }                        
                    }
                }
                catch (Exception on)
                { Log.AppendLine(on.ToString()); }
                string test1 = "false";
                // The message and stack trace are joined without a separator. _ErrorNumber is
                // still -1 unless an earlier branch set it.
                es = "||||||" + test1 + "||" + _ErrorNumber.ToString() + "||" + ex2.Message + ex2.StackTrace;
            }
            finally
            {
                // Only RS is closed here; RS2 is handled on the paths above.
                if (RS.State != 0) RS.Close();              
            }
            return es;
        }
        #endregion

    }
}
