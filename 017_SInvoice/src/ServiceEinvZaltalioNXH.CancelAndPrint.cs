/*
 * Cancels issued e-invoices, fetches their printable file and lists them through an HTTP e-invoice
 * service, and keeps a local status column in step. For each comma-separated batch, cancelling
 * reads the newest matching local row, builds an auth header (a token on V2, Base64 of user and
 * password otherwise), looks the invoice up by a zero-padded transaction id, posts the cancel,
 * then writes a U4 value and an EINVLog row. Every method shares RS: each query opens it, and it
 * must be closed before the next Open or before it is passed to an SQLExec call. CheckError and
 * the date helpers turn service replies and local dates into the forms the calls need.
 */
using Newtonsoft.Json;
using System;
using ADODB;
using System.Collections.Generic;
using SInvoice.Model;
using SInvoice.Utilities;
using System.Web;
using System.Runtime.InteropServices;
using System.Text;
using BOSL;


namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Returns one "code||message&lt;/br&gt;" segment per batch entry, joined together. Any
        /// exception in an entry is caught and logged, so the remaining entries still run.
        /// </summary>
        public string CancelInvoiceLogUseID(string delBatch, string ReferenceDesc, StringBuilder log)
        {
            long recCount = -1;
            string result = "";
            string msgName = "";
            string SqlEinvline = "";
            string SqlEinv = "";
            // An entry that is not a number leaves batchNo at 0 through TryParse, and the query
            // then runs with B = 0.
            string[] DataSet = delBatch.Split(',');
            foreach (string fields in DataSet)
            {
                string Msg = "";
                long batchNo;
                Int64.TryParse(fields, out batchNo);
                try
                {
                    // The inner join keeps only rows whose SysV equals the batch's largest SysV,
                    // so only the newest version is used. U4 must be null (treated as -1) or one
                    // of the listed values, and only the first row returned is read.
                    string strsql = @"Select TR.N, TR.I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate, EINVSeri.N as templateCode from T_HIST TR
                                                Left Join EINVSeri On EINVSeri.POS=TR.DstID And EINVSeri.TT=TR.TT 
                                                Inner Join (select B, max(sysV)sysv from T_Hist where B = " + batchNo + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where Left(WaterClass,3)='333' And Coalesce(U4,-1) in (-2,-3,0,3,4,5) And TR.B =" + batchNo + " And EINVSeri.einvtype=1";
                    log.Append(strsql);
                    RS.Open(strsql, Type.Missing,
                                    CursorTypeEnum.adOpenUnspecified,
                                    LockTypeEnum.adLockUnspecified,
                                    -1);
                    string invoiceId = "0";
                    string invoiceSeri = "";
                    string invoiceNumber = "";
                    string templateCode = "";
                    string invoiceNo = "";

                    string invoiceDatestr = "";
                    string invoiceissueDatestr = "";
                    long card_Number = 0;
                    string tableName = "T_HIST";
                    string invoiceName = "";
                    if (!RS.EOF)
                    {
                        invoiceName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        invoiceId = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                        invoiceSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                        templateCode = RS.Fields["templateCode"].Value is DBNull ? "" : RS.Fields["templateCode"].Value.ToString();
                        invoiceNumber = RS.Fields["InvNumber"].Value is DBNull ? "" : RS.Fields["InvNumber"].Value.ToString();
                        // The series and number are joined with no separator, so series "X1" and
                        // number "25" give "X125".
                        invoiceNo = invoiceSeri + invoiceNumber;

                        // InvDate and IssueDate are both column D in the query, so both strings
                        // come from the same value, formatted for whichever service version is
                        // configured.
                        String issueDate = Utilities.Utils.DateTimeStrSecond(RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString());
                        invoiceDatestr = serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utilities.Utils.ViettelDateTimeV2(issueDate, null) : ViettelDateTime(issueDate);

                        String issueDate2 = Utilities.Utils.DateTimeStrSecond(RS.Fields["IssueDate"].Value is DBNull ? "" : RS.Fields["IssueDate"].Value.ToString());
                        invoiceissueDatestr = serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utilities.Utils.ViettelDateTimeV2(issueDate2, null) : ViettelDateTime(issueDate2);

                        String contentType = "application/x-www-form-urlencoded";

                        string header = "";
                        // A new token is requested for every batch entry on V2. The V1 branch
                        // below needs no network call.
                        if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                        {
                            var reqToken = "{\"username\":\"" + user + "\",\"password\":\"" + password + "\"}";
                            try
                            {
                                var result_token = CreateRequest.webRequestgetToken(endPointToken, reqToken, timeOut, ref msgName);
                                log.AppendLine("Msg Token: " + msgName);
                                responseGetAccessToken responseToken = JsonConvert.DeserializeObject<responseGetAccessToken>(result_token);
                                header = "access_token=" + responseToken.access_token;
                            }
                            catch (Exception e)
                            {
                                // On token failure U4 is set to -3 before throwing. The outer
                                // catch then updates only rows where U4 is null, so this -3 stays,
                                // and no EINVLog row is written for this entry.
                                log.AppendLine("Có lỗi xảy ra khi lấy Token (" + endPointToken + "): " + user + " [" + e.Message + "]");
                                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                                SqlEinv = "Update " + tableName + " Set U4 = -3 Where I In (" + invoiceId + ") And ET = 3";
                                Utilities.DBUtils.SQLExec(ref RS, ref SqlEinv, true, ref Utilities.DBUtils.SEQUENCE_NAME, ref Utilities.DBUtils.SCHEMA_NAME, ref tableName, ref card_Number, "U");
                                throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");
                            }
                        }
                        else
                        {
                            header = CreateRequest.Base64Encode(user + ":" + password);
                        }
                        // The lookup key is the local invoice id left-padded to ten characters:
                        // "4521" becomes "0000004521".
                        string uuid = GenerateUUID(invoiceId);
                        Console.WriteLine(uuid);
                        string dataSearch = ("supplierTaxCode=" + HttpUtility.UrlEncode(taxCode))
                                                 + ("&transactionUuid=" + HttpUtility.UrlEncode(uuid));
                        log.AppendLine("URL: " + searchInvoiceByTransactionUuid);
                        log.AppendLine("User: " + user);
                        log.AppendLine("Data: " + dataSearch);

                        // Form-encoded POST. Each value is URL-encoded separately and then joined
                        // with "&".
                        var searchresult = CreateRequest.webRequest(searchInvoiceByTransactionUuid, dataSearch, header, "POST", contentType, timeOut, ref msgName, serviceVersion);
                        log.AppendLine("Result: " + searchresult);
                        var searchDetail = new ResponseSearchbytransactionUid();
                        try
                        {
                            searchDetail = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(searchresult);
                            Console.WriteLine(searchDetail + "_" + searchDetail.description);

                        }
                        catch (Exception)
                        {
                            if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                            SqlEinv = "Update " + tableName + " Set U4 = -3 Where I In (" + invoiceId + ") And ET = 3";
                            Utilities.DBUtils.SQLExec(ref RS, ref SqlEinv, true, ref Utilities.DBUtils.SEQUENCE_NAME, ref Utilities.DBUtils.SCHEMA_NAME, ref tableName, ref card_Number, "U");

                            throw new Exception("Không giải mã được kết quả EINV trả về transactionid ! (kiểm tra lại input request) ");
                        }

                        //begin : Xu ly trường hợp hóa đơn đã đc huỷ trước đó
                        bool isInvoiceDeleted = false;
                        // A missing result list, an empty list or a null status throws here and is
                        // swallowed. The invoice is then treated as not deleted and falls through
                        // to the errorCode checks.
                        try
                        {
                            isInvoiceDeleted = searchDetail.result[0].status.Equals("Hóa đơn xóa bỏ", StringComparison.CurrentCultureIgnoreCase);
                        }
                        catch { }

                        // The service already reports the invoice as deleted, so no cancel is sent
                        // and it is recorded as success: U4 is set to 0 and the code is 0.
                        if (isInvoiceDeleted)
                        {
                            recCount = 0;
                            Msg = invoiceName + ": Hoá đơn điện tử " + invoiceNo + " đã huỷ. ";
                            SqlEinv = "Update " + tableName + " Set U4 = 0 Where I In (" + invoiceId + ") And ET = 3";
                        } //end
                        else if (string.IsNullOrEmpty(searchDetail.errorCode))
                        {
                            string dataDelete = "";
                            // The locally formatted issue date is replaced by the one the lookup
                            // returned. If the reply has an empty errorCode but no result entries,
                            // indexing throws and the outer catch marks the row.
                            invoiceissueDatestr = searchDetail.result[0].issueDate;

                            invoiceNo = invoiceSeri + invoiceNumber;
                            dataDelete = ("supplierTaxCode=" + HttpUtility.UrlEncode(taxCode))
                                                  + ("&invoiceNo=" + HttpUtility.UrlEncode(invoiceNo))
                                                  + ("&strIssueDate=" + HttpUtility.UrlEncode(invoiceissueDatestr))
                                                  + ("&additionalReferenceDesc=" + HttpUtility.UrlEncode("Desc: " + ReferenceDesc))
                                                  + ("&additionalReferenceDate=" + HttpUtility.UrlEncode(invoiceDatestr));
                            // Only the service value named in the case adds templateCode to the
                            // cancel body; all other services send the body without it.
                            switch (EINVService)
                            {
                                case "PIACOM":
                                    dataDelete += "&templateCode=" + HttpUtility.UrlEncode(templateCode);
                                    break;
                            }


                            log.AppendLine("URL: " + endPointCancel);
                            log.AppendLine("User: " + user);
                            log.AppendLine("Data: " + dataDelete);

                            var sresult = CreateRequest.webRequest(endPointCancel, dataDelete, header, "POST", contentType, timeOut, ref msgName, serviceVersion);

                            log.AppendLine("Response: " + sresult);
                            Response resultDetail = new Response();

                            // If the reply cannot be parsed, U4 is set to -3 through databasesys
                            // and the exception is thrown again. The finally block closes RS on
                            // both the success and failure paths.
                            try
                            {
                                resultDetail = JsonConvert.DeserializeObject<Response>(sresult);
                                Console.WriteLine(resultDetail);
                            }
                            catch (Exception)
                            {
                                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                                SqlEinv = "Update " + tableName + " Set U4 = -3 Where I In (" + invoiceId + ") And ET = 3";
                                if (SqlEinv != "")
                                {
                                    try
                                    {
                                        bool Mtrunc = true;
                                        string ComputerName = "";
                                        string subComputerName = "";
                                        string cissue = "U";
                                        long Offset = card_Number;
                                        databasesys.SQLExec(ref RS, ref SqlEinv, ref Mtrunc, ref ComputerName, ref subComputerName, ref tableName, ref Offset, ref cissue);

                                    }
                                    catch (Exception ex)
                                    {

                                        log.AppendLine(ex.ToString());
                                    }
                                }
                                throw new Exception("Không giải mã được kết quả EINV trả về! (kiểm tra lại input request) ");
                            }
                            finally
                            {
                                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                            }

                            // CheckError sets recCount from the reply's code. On success that
                            // value is replaced with 0 below.
                            SqlEinvline = CheckError(resultDetail, out recCount);
                            if (string.IsNullOrEmpty(resultDetail.errorCode))
                            {
                                recCount = 0;
                                Msg = invoiceName + ": Hủy hóa đơn điện tử " + invoiceNo + " thành công. ";
                                string ayDate = localsetting.AyDate();
                                long postDate = localsetting.DateParse(ref ayDate);
                                SqlEinv = "Update " + tableName + " Set U4 = 0 " + " Where I In (" + invoiceId + ") And ET = 3";

                            }
                            else
                            {
                                Msg = invoiceName + ": Hủy hóa đơn điện tử lỗi: " + SqlEinvline + resultDetail.errorCode;
                                // && binds tighter than ||, so this reads recCount == 20 || (code
                                // "400" && message "INVOICE_NULL"). Both branches write the same
                                // -3 update, so a missing invoice ends in the same state as any
                                // other cancel error.
                                if ( recCount == 20 || resultDetail.code == "400" && resultDetail.message == "INVOICE_NULL")
                                {//Chung tu khong ton tai tren EINV
                                    SqlEinv = "Update " + tableName + " Set U4 = -3" + " Where I In (" + invoiceId + ") And ET = 3";
                                }
                                else
                                    SqlEinv = "Update " + tableName + " Set U4 = -3 Where I In (" + invoiceId + ") And ET = 3";
                            }

                        }
                        else if (searchDetail.errorCode == "ERROR")
                        {
                            Msg = searchDetail.errorCode + "_" + searchDetail.description;
                            SqlEinv = "Update " + tableName + " Set U4 = -3 Where I In (" + invoiceId + ") And ET = 3";
                        }
                        else
                        {
                            // Any other lookup error code clears U4 to Null and reports code 0,
                            // instead of marking the row -3.
                            recCount = 0;
                            Msg = ": không tìm thấy hóa đơn trên EINV" + searchDetail.errorCode + "_" + searchDetail.description;
                            SqlEinv = "Update " + tableName + " Set U4 = Null Where I In (" + invoiceId + ") And ET = 3";
                        }
                    }
                    else
                    {
                        // Code 99 flags that no local row matched. The message carries the query
                        // text, and the update runs with invoiceId still "0".
                        recCount = 99;
                        // Notes: them dong nay vao de biet cau select cau
                        Msg = "Lỗi hủy: Không tìm thấy chứng từ cần hủy Trong Zaltalio!  " + strsql;
                        SqlEinv = "Update " + tableName + " Set U4 = Null Where I In (" + invoiceId + ") And ET = 3";
                    }
                    // RS must be closed here because the same object is passed into SQLExec, which
                    // runs the update through it.
                    if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                    if (SqlEinv != "")
                    {
                        try
                        {
                            bool Mtrunc = true;
                            string ComputerName = "";
                            string subComputerName = "";
                            string cissue = "U";
                            long Offset = card_Number;
                            databasesys.SQLExec(ref RS, ref SqlEinv, ref Mtrunc, ref ComputerName, ref subComputerName, ref tableName, ref Offset, ref cissue);

                        }
                        catch (Exception ex)
                        {

                            log.AppendLine(ex.ToString());
                        }
                    }

                    try
                    {

                        // Single quotes in Msg are doubled so the message fits inside the N'...'
                        // literal. The log row is written whether the cancel succeeded or failed,
                        // but not when an exception escaped above.
                        String strins = "Insert Into EINVLog(B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD)  Values(" + batchNo + "," + recCount.ToString() + "," + localsetting.SQLgetDate() + ",N'" + Msg.Replace("'", "''") + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + localsetting.SQLgetDate() + ")";
                        bool Mtrunc = true;
                        string ComputerName = "";
                        string subComputerName = "";
                        string cissue = "I";
                        string DataTable = "EINVLog";
                        long Offset = -1;
                        databasesys.SQLExec(ref RS, ref strins, ref Mtrunc, ref ComputerName, ref subComputerName, ref DataTable, ref Offset, ref cissue);

                    }
                    catch (Exception ex)
                    {

                        log.AppendLine(ex.ToString());
                    }
                }
                catch (Exception ex)
                {
                    // Recovery path: re-reads the batch and sets U4 to -3 only where it is still
                    // null. Any state written before the exception is kept, and the offset passed
                    // to SQLExec is parsed from the raw batch entry.
                    Msg = "Hủy hóa đơn điện tử lỗi: " + ex.Message;
                    log.Append(ex);
                    try
                    {
                        if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                        string sqlset = "Select * From T_HIST Where ET=3 And Left(WaterClass,3) = '333' And B = " + batchNo;
                        RS.Open(sqlset, Type.Missing,
                                        CursorTypeEnum.adOpenUnspecified,
                                        LockTypeEnum.adLockUnspecified,
                                        -1);

                        if (!RS.EOF)
                        {
                            String id_Part = RS.Fields["I"].Value is DBNull ? "0" : RS.Fields["I"].Value.ToString();
                            long num = 0;
                            Int64.TryParse(id_Part, out num);
                            if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                            string sql = "Update T_HIST Set U4 = -3 Where I In (" + num + ") And ET = 3 And U4 is null";

                            bool Mtrunc = true;
                            string ComputerName = "";
                            string subComputerName = "";
                            string cissue = "U";
                            string tableName = "T_HIST";
                            long card_Number;
                            Int64.TryParse(fields, out card_Number);

                            databasesys.SQLExec(ref RS, ref sql, ref Mtrunc, ref ComputerName, ref subComputerName, ref tableName, ref card_Number, ref cissue);


                        }

                    }
                    catch (Exception ec)
                    {

                        log.AppendLine(ec.ToString());
                    }

                }
                finally
                {
                    if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                }
                // A segment is added for every entry, even one that failed, so the output has as
                // many segments as there are entries in delBatch.
                result = result + recCount.ToString() + "||" + Msg + "</br>";
            }
            return result;
        }

        /// <summary>
        /// A failed token request is swallowed and the request goes out with an empty header. Any
        /// exception, or a reply containing "ERR" anywhere, returns the result object as it stands
        /// at that point.
        /// </summary>
        public ResponseGetListData GetListInvoiceDataControlUseID(string fromdate, string todate)
        {
            ResponseGetListData result = new ResponseGetListData();
            string msgName = "";
            long recCount = -1;
            string header = "";
            if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
            {
                var reqToken = "{\"username\":\"" + user + "\",\"password\":\"" + password + "\"}";
                try
                {
                    var result_token = CreateRequest.webRequestgetToken(endPointToken, reqToken, timeOut, ref msgName);
                    responseGetAccessToken responseToken = JsonConvert.DeserializeObject<responseGetAccessToken>(result_token);
                    header = "access_token=" + responseToken.access_token;
                }
                catch (Exception) { }
            }
            else
            {
                header = CreateRequest.Base64Encode(user + ":" + password);
            }

            var contentType = "application/json";
            try
            {
                GetListInvoiceDataControIInfo req = new GetListInvoiceDataControIInfo();
                req.supplierTaxCode = taxCode;
                req.fromDate = fromdate;
                req.toDate = todate;

                Console.WriteLine(JsonConvert.SerializeObject(req));
                // msgName is passed by ref and also receives the return value, so the reply body
                // replaces whatever webRequest wrote into it.
                msgName = CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(req), header, "POST", contentType,timeOut, ref msgName, serviceVersion);
                if (msgName.Contains("ERR"))
                {
                    recCount = 1;
                    return result;
                }
                result = JsonConvert.DeserializeObject<ResponseGetListData>(msgName);
                // If lstInvoiceBO is empty, the invoices list is used instead. If lstInvoiceBO is
                // null, Count throws and the catch returns the already deserialized object
                // unchanged.
                if (result.lstInvoiceBO.Count == 0) result.lstInvoiceBO = result.invoices;
                return result;
            }
            catch (Exception) { return result; }
        }
        /// <summary>
        /// Runs the caller's SQL as given and maps each row to a DataDSInfo. The query must return
        /// columns ID, B, searchID, POSN, SeriNo, InvNo, G_S and PR, or reading a field throws.
        /// </summary>
        public List<DataDSInfo> GetZaltalioDataUseID(string szsql, string fromdate, string todate)
        {
            List<DataDSInfo> data = new List<DataDSInfo>();
            Console.WriteLine(data.Count);
            RS.Open(szsql, Type.Missing,
                                          CursorTypeEnum.adOpenUnspecified,
                                          LockTypeEnum.adLockUnspecified,
                                          -1);
            try
            {
                while (!RS.EOF)
                {
                    DataDSInfo item = new DataDSInfo();
                    item.id = RS.Fields["ID"].Value is DBNull ? "" : RS.Fields["ID"].Value.ToString();
                    item.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    item.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    item.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    item.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    item.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    // G_S must be integer text. Anything else throws, and the catch closes RS
                    // and passes the error on.
                    item.g_S = RS.Fields["G_S"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["G_S"].Value.ToString());
                    item.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    data.Add(item);
                    RS.MoveNext();
                }
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();

            }
            catch (Exception e2)
            {
                Console.WriteLine(e2);
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
                throw;
            }

            return data;
        }

        /// <summary>
        /// Returns "00||" plus the file content, or "01||" plus an error message. The invoice id
        /// comes from the first T2011 row of the batch; if there is none, the id stays "" and the
        /// padded key becomes "0000000000".
        /// </summary>
        public String RepresentationFileLog(string invoiceNo, string templateCode, string batch, StringBuilder sb)
        {
            long recCount = -1;
            string result = "";
            string msgName = "";
            string tableName = "T2011";
            string invoiceId = "";
            long batchNo;
            Int64.TryParse(batch, out batchNo);
            String strsql = @"Select * From " + tableName + " Where ET=3 And Left(WaterClass,3) = '333' And B = " + batchNo;

            RS.Open(strsql, Type.Missing,
                            CursorTypeEnum.adOpenUnspecified,
                            LockTypeEnum.adLockUnspecified,
                            -1);
            if (!RS.EOF)
            {
                invoiceId = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
            }
            if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
            String jsonExport = "";
            try
            {
                string RequestContentType = "application/json";
                string header = "";
                if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                {
                    var reqToken = "{\"username\":\"" + user + "\",\"password\":\"" + password + "\"}";
                    sb.Append("token: " + user + "\r\n");
                    try
                    {
                        var result_token = CreateRequest.webRequestgetToken(endPointToken, reqToken, timeOut, ref msgName);
                        sb.AppendLine("Msg Token: " + msgName);
                        SInvoice.Model.responseGetAccessToken responseToken = JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(result_token);
                        header = "access_token=" + responseToken.access_token;
                    }
                    catch (Exception e)
                    {
                        sb.AppendLine("Có lỗi xảy ra khi lấy Token (" + endPointToken + "): " + user + " [" + e.Message + "]");
                        throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");

                    }
                }
                else
                {
                    header = CreateRequest.Base64Encode(user + ":" + password);
                }
                var data = new RepresentationFile
                {
                    supplierTaxCode = taxCode,
                    invoiceNo = invoiceNo,
                    templateCode = templateCode,
                    transactionUuid = GenerateUUID(invoiceId),
                    fileType = "PDF"
                };

                string jsonParam = JsonConvert.SerializeObject(data);
                sb.Append("endPointRepresentationFile: " + endPointRepresentationFile + "\r\n");
                sb.Append("Method: POST \r\n");
                sb.Append("contentType: " + RequestContentType + "\r\n");
                sb.Append("timeOut: " + timeOut + "\r\n");
                sb.Append("jsonParam: " + jsonParam + "\r\n");
                string httpResult = CreateRequest.webRequest(endPointRepresentationFile, jsonParam, header, "POST", RequestContentType, timeOut, ref msgName, serviceVersion);
                sb.Append("httpResult: " + httpResult + "\n");
                Response resp = JsonConvert.DeserializeObject<Response>(httpResult);
                // A null errorCode or "200" counts as success. Any other code, including
                // non-numeric ones, is returned as an error.
                if (resp.errorCode == null || resp.errorCode == "200")
                {
                    result = "00||" + resp.fileToBytes;
                }
                else
                {
                    result = "01||In hóa đơn lỗi: " + resp.errorCode;
                }
            }
            catch (Exception ex)
            {
                sb.Append("Exception: " + ex + "\n");
                result = result = "01||In hóa đơn lỗi: " + ex.Message; ;
            }
            return result;
        }
        /// <summary>
        /// Pads with leading zeros up to ten characters: "77" becomes "0000000077". An input of ten
        /// or more characters gives a loop count of zero or less and comes back unchanged.
        /// </summary>
        private string GenerateUUID(string batch)
        {
            //chi khac 10 ky tu thi tao them ky tu
            int b10 = (10 - batch.Length);
            for (int i = 0; i < b10; i++)
            {
                batch = "0" + batch;
            }

            return batch;
        }

        /// <summary>
        /// Under V1, errorCode strings map to fixed numeric codes; null and "SUCCESS" both map to
        /// 0, and an unknown code becomes the message itself with code 9999. Otherwise the message
        /// is data, replaced by error when both are set, and the code is parsed from code, with
        /// 9999 when it is null or not numeric.
        /// </summary>
        private string CheckError(Response res, out long ercode)
        {
            string sMsg = string.Empty;
            if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
            {
                switch (res.errorCode)
                {
                    case null:
                    case "SUCCESS":
                        sMsg = "Thành công! "; ercode = 0;
                        break;
                    case "DONOT_HAVE_PERMISSION":
                        sMsg = "Tài khoản đăng nhập sai hoặc không có quyền! "; ercode = 1;
                        break;
                    case "TEMPLATE_NOT_FOUND":
                        sMsg = "Mẫu hóa đơn không đúng! "; ercode = 2;
                        break;
                    case "OUT_OF_INVOICE_NO":
                        sMsg = "Hết số hóa đơn, chuyển sang seri hóa đơn dự phòng! "; ercode = 3;
                        break;
                    case "INVOICE_ISSUED_DATE_OVER_CURRENT_TIME":
                        sMsg = "Ngày lập hóa đơn không được vượt quá ngày hiện tại! "; ercode = 4;
                        break;
                    case "INVOICE_ISSUED_DATE_INVALID":
                        sMsg = "Ngày lập hóa đơn không hợp lệ! "; ercode = 5;
                        break;
                    case "PAYMENT_TYPE_NAME_NULL":
                        sMsg = "Loại thanh toán không được để trống! "; ercode = 6;
                        break;
                    case "SUM_OF_TOTAL_LINE_AMOUNT_WITHOUT_TAX_NULL":
                        sMsg = "Tổng tiền trước thuế không được bỏ trống! "; ercode = 7;
                        break;
                    case "TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL":
                        sMsg = "Tổng tiền sau thuế bằng chữ không được để trống! "; ercode = 8;
                        break;
                    case "TOTAL_AMOUNT_WITHOUT_TAX_NULL":
                        sMsg = "Tổng tiền sau thuế không được để trống! "; ercode = 9;
                        break;
                    case "TOTAL_TAX_AMOUNT_NULL":
                        sMsg = "Tổng tiền thuế không được để trống! "; ercode = 10;
                        break;
                    case "NO_RECORD_FOUND":
                        sMsg = "Không tìm thấy hóa đơn điện tử trên EInvoice! "; ercode = 20;
                        break;
                    case "1002":
                        sMsg = "Mã số thuế không hợp lệ! "; ercode = 21;
                        break;
                    case "0001":
                        sMsg = "Số hóa đơn không được bỏ trống! "; ercode = 22;
                        break;
                    case "0002":
                        sMsg = "Số hóa đơn không hợp lệ! "; ercode = 23;
                        break;
                    case "0003":
                        sMsg = "Không có thông tin loại tiền tệ của hóa đơn trong bản tin lập hóa đơn! "; ercode = 24;
                        break;
                    case "1520":
                        sMsg = "Mã số thuế của chi nhánh không hợp lệ! "; ercode = 25;
                        break;
                    case "0060":
                        sMsg = "Ngày phát hành không hợp lệ! "; ercode = 26;
                        break;
                    case "0500":
                        sMsg = "Có lỗi xảy ra với server! "; ercode = 500;
                        break;
                    case "0422":
                        sMsg = "Dữ liệu không thể xử lý! "; ercode = 422;
                        break;
                    case "0400":
                        sMsg = "Dữ liệu đầu vào sai! "; ercode = 400;
                        break;
                    case "0503":
                        sMsg = "Dịch vụ gián đoạn! "; ercode = 503;
                        break;
                    case "0405":
                        sMsg = "Định dạng ngày lập hóa đơn không hợp lệ! "; ercode = 405;
                        break;
                    case "PASSWORD_NOT_FOUND":
                        sMsg = "Tên đăng nhập hoặc mật khẩu sai! "; ercode = 600;
                        break;
                    case "1513":
                        sMsg = "Mã mẫu hóa đơn không hợp lệ! "; ercode = 1513;
                        break;
                    case "1516":
                        sMsg = "Dải hóa đơn không tồn tại! "; ercode = 1516;
                        break;
                    case "1066":
                        sMsg = "Mã số thuế không hoạt động! "; ercode = 1066;
                        break;
                    case "BUYER_PHONE_NUMBER_INVALID":
                        sMsg = "Số điện thoại người mua không hợp lệ!"; ercode = 1067;
                        break;
                    case "INVOICE_INVALID":
                        sMsg = "INVOICE_INVALID!"; ercode = 1068;
                        break;
                    case "TRANSACTION_IS_BEING_PROCESSED":
                        sMsg = "Máy chủ Viettel đang bảo trì nâng cấp hệ thống. Vui lòng thử lại sau!"; ercode = 1069;
                        break;
                    // Two different service codes share code 1010 and the same message.
                    case "1010":
                    case "BUYER_EMAIL_INVALID":
                        sMsg = "Địa chỉ email không hợp lệ!"; ercode = 1010;
                        break;
                    default:
                        sMsg = res.errorCode; ercode = 9999;
                        break;
                }
            }
            else
            {
                if (res.data != null) sMsg = res.data;
                if (res.error != null) sMsg = res.error;
                if (!long.TryParse(res.code, out ercode)) ercode = 9999;
            }
            return sMsg;
        }
        /// <summary>
        /// Parses "d/M/yyyy" and adds a zero time: "5/3/2024" becomes "20240305000000". With a null
        /// provider, the "/" in the format matches the current culture's date separator.
        /// </summary>
        public string ViettelDateTime(String AYDate)
        {
            DateTime dt = DateTime.ParseExact(AYDate, "d/M/yyyy", null);
            return (String.Format("{0:yyyyMMddHHmmss}", dt));
        }
        /// <summary>
        /// Keeps the time part: "2024-03-05 14:30:00" becomes "20240305143000".
        /// </summary>
        public string ViettelDateTimeV1(String issueDate)
        {
            DateTime dt = DateTime.ParseExact(issueDate, "yyyy-MM-dd HH:mm:ss", null);
            return (String.Format("{0:yyyyMMddHHmmss}", dt));
        }
        public string ViettelDateTimeV2(string AYDate)
        {
            // Milliseconds from 1970-01-01 to local midnight of the parsed date, with no time-zone
            // shift: "2/1/1970" is 2 January and gives "86400000".
            TimeSpan span = DateTime.ParseExact(AYDate, "d/M/yyyy", null) - new DateTime(1970, 1, 1, 0, 0, 0, 0);
            return ((long)span.TotalMilliseconds).ToString();
        }
    }
}
