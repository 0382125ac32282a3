/*
 * Reads invoice rows from the shared ADODB recordset RS and calls the Viettel invoice-list
 * endpoint with the supplier tax code and a date range. The two list methods first build an
 * authorization value. For V2 they request an access token; otherwise they encode user:password.
 * Then they POST the request: one returns the parsed ResponseGetListData, the other the raw
 * response text. CreateInvoiceSQLUseID wraps CreateInvoiceViettelLogUseID; on failure it marks the
 * source record with U4 = 3 and returns a pipe-delimited failure string. The methods that use RS
 * close it before returning, because the next Open on that shared recordset needs it closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Diagnostics;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Data.SqlClient;
using SInvoice.Model;
using SInvoice;
using ADODB;
using System.Runtime.InteropServices;
using SInvoice.Utilities;


namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Maps each row of szsql into a DataDSInfo, so the query must return the columns B,
        /// searchID, POSN, SeriNo, InvNo, G_S and PR. A NULL text column becomes "", and a NULL G_S
        /// becomes 0.
        /// </summary>
        public List<DataDSInfo> GetZaltalioData(string szsql, string fromdate,string todate)
        {
            List<DataDSInfo> lstData = new List<DataDSInfo>();
            Console.WriteLine(lstData.Count);
            // RS is shared by the whole class, so it must be closed on entry; the finally block
            // below closes it again for the next caller.
            RS.Open(szsql);
            // An exception partway through (for example a G_S value that long.Parse rejects) is
            // written to the console and then rethrown, so the caller never gets back the rows
            // read before the failure as if they were the whole list.
            try
            {
                while (!RS.EOF)
                {
                    DataDSInfo oData = new DataDSInfo();
                    oData.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    oData.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    oData.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    oData.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    oData.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    // G_S must be whole-number text; a value such as "12.5" makes long.Parse
                    // throw, which ends the loop through the catch below.
                    oData.g_S = RS.Fields["G_S"].Value is DBNull ? 0 : long.Parse(RS.Fields["G_S"].Value.ToString());
                    oData.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    lstData.Add(oData);
                    // Advancing last keeps the loop moving toward EOF; without it the same row
                    // would be added forever.
                    RS.MoveNext();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                throw;
            }
            finally
            {
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                    RS.Close();
            }
            return lstData;

        }
        /// <summary>
        /// Builds an authorization value, then POSTs the tax code and dates. If the token step
        /// fails, stringAuthorization stays "" and the request is still sent. Any later failure
        /// returns response as it stands: either the empty instance created here or the object
        /// already deserialized.
        /// </summary>
        public ResponseGetListData GetListInvoiceDataControl(string fromdate, string todate)
        {
            ResponseGetListData response = new ResponseGetListData();
            string result = "";
            string responseContent = "";
            long length = -1;
            string stringAuthorization = "";
            if (serviceVersion == VIETTEL_SERVICE_VERSION.V2) // Viettel v2
            {
                string requestContent = JsonConvert.SerializeObject(new { username = user, password = password });
                try
                {
                    string resultLogin = Utilities.CreateRequest.webRequestgetToken(endPointToken, requestContent, timeOut, ref responseContent);
                    responseGetAccessToken access_token = (responseGetAccessToken)JsonConvert.DeserializeObject(resultLogin, typeof(responseGetAccessToken));
                    // V2 sends the token as the text "access_token=" followed by the token value.
                    stringAuthorization = "access_token=" + access_token.access_token;
                }
                catch (Exception ex)
                {
                }
            }
            else //-- Viettel v1
            {
                stringAuthorization = Utilities.CreateRequest.Base64Encode(user + ":" + password);
            }
            string contenttype = "application/json";
            try
            {
                GetListInvoiceDataControIInfo request = new GetListInvoiceDataControIInfo();
                request.supplierTaxCode = taxCode;
                request.fromDate = fromdate;
                request.toDate = todate;
                Console.WriteLine(JsonConvert.SerializeObject(request));
                result = Utilities.CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(request), stringAuthorization, "POST", contenttype, timeOut, ref responseContent, serviceVersion);
                response = (ResponseGetListData)JsonConvert.DeserializeObject(result, typeof(ResponseGetListData));
                // The result can arrive in either lstInvoiceBO or invoices. When lstInvoiceBO is
                // empty, invoices is copied in, so callers read only lstInvoiceBO. A null
                // lstInvoiceBO throws here and ends in the catch with the deserialized object
                // unchanged.
                if (response.lstInvoiceBO.Count == 0)
                    response.lstInvoiceBO = response.invoices;
                return response;
            }
            catch (Exception ex)
            {
                return response;
            }
        }
        /// <summary>
        /// Builds authorization and the request the same way as GetListInvoiceDataControl, but
        /// returns the raw response body. If webRequest throws, result is still "", so the caller
        /// gets an empty string.
        /// </summary>
        public string GetListInvoiceDataControlLog(string fromdate, string todate)
        {
            ResponseGetListData response = new ResponseGetListData();
            string result = "";
            string responseContent = "";
            long length = -1;
            string stringAuthorization = "";
            if (serviceVersion == VIETTEL_SERVICE_VERSION.V2) // Viettel v2
            {
                string requestContent = JsonConvert.SerializeObject(new { username = user, password = password });
                try
                {
                    string resultLogin = Utilities.CreateRequest.webRequestgetToken(endPointToken, requestContent, timeOut, ref responseContent);
                    responseGetAccessToken access_token = (responseGetAccessToken)JsonConvert.DeserializeObject(resultLogin, typeof(responseGetAccessToken));
                    stringAuthorization = "access_token=" + access_token.access_token;
                }
                catch (Exception ex)
                {
                }
            }
            else //-- Viettel v1
            {
                stringAuthorization = Utilities.CreateRequest.Base64Encode(user + ":" + password);
            }
            string contenttype = "application/json";
            try
            {
                GetListInvoiceDataControIInfo request = new GetListInvoiceDataControIInfo();
                request.supplierTaxCode = taxCode;
                request.fromDate = fromdate;
                request.toDate = todate;
                Console.WriteLine(JsonConvert.SerializeObject(request));
                result = Utilities.CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(request), stringAuthorization, "POST", contenttype, timeOut, ref responseContent, serviceVersion);
                return result;
            }
            catch (Exception ex)
            {
                return result;
            }
        }
        public string CreateInvoiceSQLUseID(string sqlCommand, string TrType, string Inv, string TrTab, string Template, string Seri, StringBuilder Log) {
            string ret = "";
            try {
                // A non-empty exception field skips creation entirely; the throw sends control to
                // the catch, which replaces ret with the failure string.
                if (exception != null && exception != "") {
                    ret = exception;
                    throw new Exception(exception);
                }
                ret = CreateInvoiceViettelLogUseID(sqlCommand, TrTab, Template, Seri, Log);
            }
            catch (Exception ex)
            {
                try
                {
                    // RS may still be open from earlier use, and Open needs it closed.
                    if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                        RS.Close();
                    RS.Open(sqlCommand);
                    if (!RS.EOF)
                    {
                        string refKey = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        long refId = 0;
                        // A NULL RefKey becomes "0", and text that does not parse leaves refId at
                        // 0, so the lookup below then targets I = 0.
                        long.TryParse(refKey, out refId);
                        if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                            RS.Close();
                        string strSql = "Select * From " + TrTab + " Where ET=3 And Left(WaterClass,3) = '333' And I = " + refId;
                        RS.Open(strSql);
                        if (!RS.EOF)
                        {
                            string pBno = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                            long lBno = 0;
                            long.TryParse(pBno, out lBno);
                            if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                                RS.Close();
                            // The "U4 is null" condition means only a row not yet marked is set to
                            // 3; a row that already has a U4 value keeps it.
                            strSql = "Update " + TrTab + " Set U4 = 3 Where I In (" + refId + ") And ET = 3 And U4 is null";
                            bool lNotBMan = true;
                            string lTownID = "";
                            string lZone = "";
                            string TabR = "U";
                            BOSL.databasesys.SQLExec(ref RS, ref strSql, ref lNotBMan, ref lTownID, ref lZone, ref TrTab, ref lBno, ref TabR);
                        }
                    }
                }
                catch(Exception e2)
                {
                    // Errors while marking the row go only to Log, so ret still carries the
                    // original exception from the creation step.
                    Log.AppendLine(e2.ToString());
                }
                string status = "false";
                string errorCode = "99";
                // For a message "Timeout", ret starts "||||||false||99||Timeout" and the stack
                // trace follows directly with no separator.
                ret = "||||||" + status + "||" + errorCode + "||" + ex.Message + ex.StackTrace;
            }
            finally
            {
                // Runs on both the success and failure paths, so RS is closed whether the reopened
                // queries finished or threw.
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed)
                    RS.Close();
            }
            return ret;
        }
    }
}
