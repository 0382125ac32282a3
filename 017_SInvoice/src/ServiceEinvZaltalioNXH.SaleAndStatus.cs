/*
 * Creates e-invoices for posted transaction batches and queries their status by transaction UUID.
 * createTT_Einv first creates the transaction through EGASTT, then dispatches on EINVService. One
 * provider path runs CreateInvoice, which builds the batch's data query, loads series and template
 * into the shared fields SeriAuto and TemplateAuto, and hands both to CreateInvoiceSQLUseIDLog.
 * GetlInvoiceTransactionUuID gets a token from Gen_access_token for each batch and asks the
 * provider about it. The instance methods share the recordset RS, and each closes it after use so
 * the next Open on that object can succeed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SInvoice.Model;
using SInvoice.Utilities;
using ADODB;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Reflection;
using System.Web;
using BOSL;
using System.Security.Cryptography;
using BosBase;

namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Returns the result of CreateInvoiceSQLUseIDLog, or an
        /// "ERR||||key||false||29||message||sqlFlag||logFlag" string when any step throws. Callers
        /// read the fields by position.
        /// </summary>
        public string CreateInvoice(string TrType, string batch, string TrTab, StringBuilder sbLog)
        {
            string result = "";

            try
            {
                // A configuration failure stored earlier in exception is thrown here, so it goes
                // through the same error path: mark the source record, write EINVLog, return ERR.
                if (!string.IsNullOrEmpty(exception)) { throw new Exception(exception); }
                // Round-tripping through long normalises the batch text, so "00123" becomes "123".
                // Non-numeric input throws here and goes to the error path below.
                string batchId = long.Parse(batch).ToString();
                String sqlCommand = "";
                try
                {
                    // Single quotes in TrType are doubled so they stay inside the SQL literal. Any
                    // row whose C contains "EINVSQL" followed by the type matches, and only the
                    // first row returned is read.
                    String sqlCommandRPTSQL = "Select tempFile From MD.RptTemps Where GRP = N'EINV' And CHARINDEX('EINVSQL" + (TrType ?? "").Replace("'", "''") + "',C) > 0";
                    Console.WriteLine("sqlCommandRPTSQL:" + sqlCommandRPTSQL);

                    RS.Open(sqlCommandRPTSQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        sqlCommand = RS.Fields["tempFile"].Value is (DBNull)
                        ? ""
                        : RS.Fields["tempFile"].Value.ToString();
                        // The stored template is compressed, so it must be decompressed before the
                        // placeholders below can be found in it.
                        sqlCommand = BosBase.BUtils.AyDeCompress(ref sqlCommand);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lay xong cau lenh SQL truy van du lieu\r\n");
                    }
                    else
                    {
                        // With no configured row, the default query in SqlEInvCreat is used, so
                        // the method still proceeds.
                        sqlCommand = SqlEInvCreat;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chua cau hinh cau lenh SQL truy van du lieu o MD.RptTemps, lấy câu lệnh mặc định!\r\n");
                    }
                    // Placeholders are replaced in the query text. [=B] gets the normalised batch
                    // id and [=POS] gets this instance's POS value.
                    sqlCommand = sqlCommand.Replace("[=DBYEAR]", "2011");
                    sqlCommand = sqlCommand.Replace("[=B]", batchId);
                    sqlCommand = sqlCommand.Replace("[=POS]", POS);
                }
                catch (Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Loi lay cau lenh SQL truy van du lieu!\r\n" + ex.ToString() + "\r\n");
                    // The detailed exception goes to sbLog only. The outer catch sees just this
                    // shorter message.
                    throw new System.Exception("Loi lay cau lenh SQL o rptSQL");
                }
                finally
                {
                    // RS is shared, so it is closed in finally whether the lookup succeeded or
                    // threw.
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }
                //Lấy ra SeriAuto
                try
                {
                    // Looks up the series (C) and template (N) for the transaction type at this
                    // POS. If no row is found or the query throws, SeriAuto and TemplateAuto keep
                    // whatever values they already held.
                    String sqlSeri = " Select C,N From EInvSeri Where TT= (Select I From BOS.TT where C='" + (TrType ?? "").Replace("'", "''") + "') And POS=" + POS;
                    Console.WriteLine(sqlSeri);
                    RS.Open(sqlSeri, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        SeriAuto = RS.Fields["C"].Value is (DBNull)
                        ? ""
                        : RS.Fields["C"].Value.ToString();
                        TemplateAuto = RS.Fields["N"].Value is (DBNull)
                        ? ""
                        : RS.Fields["N"].Value.ToString();
                    }
                }
                catch (Exception ex3)
                {
                }
                finally
                {
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " sqlCommand : " + sqlCommand
                    + "!\r\n<br>");

                // The filled query plus the series and template values are passed on. That call's
                // result string is returned unchanged.
                result = CreateInvoiceSQLUseIDLog(sqlCommand, TrType, batch, TrTab, TemplateAuto, SeriAuto, sbLog);
            }
            catch (Exception ex)
            {
                // Both flags start at 1 and drop to 0 when their write fails. They become the last
                // two fields of the returned error string.
                int isErrorSQL = 1;
                int isErrorFILE = 1;
                string invKey = getInvKey(TrTab, batch, RS);
                string sqlUpdateT = getSqlUpdate(TrTab, batch, RS);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Loi trong khi lay thong so cau hinh E-Invoice ");
                try
                {
                    bool blnErr = true;
                    String strErr = "";
                    string result_1 = "";
                    string sqlUpdateErr = sqlUpdateT;
                    string isDel = "U";
                    long updateId = Int64.Parse(batch);
                    // Runs the update statement from getSqlUpdate against the source record, with
                    // the batch as the update id and mode "U".
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateErr, ref blnErr, ref strErr, ref result_1, ref TrTab, ref updateId, ref isDel);
                    sbLog.Append("(Da update loi tao vao chung tu goc, ");
                }
                catch
                {
                    sbLog.Append("(Chua update loi tao vao chung tu goc, ");
                    isErrorSQL = 0;
                }
                try
                {
                    // Writes an error row with code 29 for the batch. The exception message is cut
                    // to at most 150 characters and its quotes are doubled before it is embedded
                    // in the N'' literal.
                    sqlUpdateT = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + Int64.Parse(batch).ToString() + ",29," + BOSL.localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + ex.Message.Substring(0, Math.Min(150, ex.Message.Length)).Replace("'", "''") + "' ,2," + COMPANYC + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
                    bool blnErr = true;
                    String strErr = "";
                    string result_1 = "";
                    string isDel = "I";
                    String tbName = "EINVLog";
                    long updateId = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateT, ref blnErr, ref strErr, ref result_1, ref tbName, ref updateId, ref isDel);
                    sbLog.Append("(Da ghi log vao EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    isErrorFILE = 0;
                    sbLog.Append("(Chua ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                // Example with invKey "K": "ERR||||K||false||29||msg||1||1". After createTT_Einv
                // collapses "||" and splits, index 3 is "false" and index 4 is "29".
                result = "ERR||||" + invKey + "||false||29||" + ex.Message + "||" + isErrorSQL.ToString() + "||" + isErrorFILE.ToString();
            }

            return result;
        }
        /// <summary>
        /// Takes a comma-separated list of batch ids. It returns one
        /// "code|message|series|number|template|reservationCode" record per id, with records joined
        /// by "&lt;/br&gt;".
        /// </summary>
        public String GetlInvoiceTransactionUuID(string delBatch, StringBuilder Log)
        {
            String result = "";
            long isInvoiceTransactionUuID = -1;
            String sysMgs = "";
            String sysSeri = "";
            String sysNumner = "";
            String sysTemplateCode = "";
            String sysReCode = "";
            String sysMyTin = "";
            String authenEinv = "";
            // One status record is appended per item, records separated by "</br>". The sys*
            // fields start empty for each item.
            string[] phanBatch = delBatch.Split(',');
            foreach (string item in phanBatch)
            {
                // Clears the per-item values so a failed item does not report the previous item's
                // series or number.
                sysMgs = sysSeri = sysNumner = sysTemplateCode = sysReCode = "";
                string token = "";
                try
                {
                    string contentType = "application/x-www-form-urlencoded";
                    // A fresh token is requested for each item. If it fails, an empty string is
                    // passed on as the token.
                    token = Gen_access_token(user, password, Log);
                    // Reads the T_HIST row carrying the highest SysV for the batch, and keeps it
                    // only if WaterClass starts with '333' and U4 is in the listed set. A null U4
                    // counts as -1, so it is excluded.
                    string sqlComand = @"Select I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T_HIST TR
                                                Inner Join (select B, max(sysV)sysv from T_Hist where B = " + long.Parse(item) + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where Left(WaterClass,3)='333' And Coalesce(U4,-1) in (-2,-3,0,3,4,5) And TR.B =" + long.Parse(item);
                    RS.Open(sqlComand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    string invID = "0";
                    String invSeri = "";
                    String invNumber = "";
                    String invNumberFull = "";
                    string TRUE_TAB = "T_HIST";
                    if (!RS.EOF)
                    {
                        invID = RS.Fields["InvID"].Value is (DBNull)
                        ? "0"
                        : RS.Fields["InvID"].Value.ToString();
                        invSeri = RS.Fields["InvSeri"].Value is (DBNull)
                        ? ""
                        : RS.Fields["InvSeri"].Value.ToString();
                        invNumber = RS.Fields["InvNumber"].Value is (DBNull)
                        ? ""
                        : RS.Fields["InvNumber"].Value.ToString();
                        invNumberFull = invSeri + invNumber;

                        string site = "";
                        // The UUID sent to the provider is derived from the invoice id by
                        // GenerateUUID.
                        string uuid = GenerateUUID(invID);
                        string parameters = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                                        + "&transactionUuid=" + HttpUtility.UrlEncode(uuid);

                        string result1 = CreateRequest.webRequest(searchInvoiceByTransactionUuid, parameters, token, "POST", contentType, timeOut, ref sysMyTin, serviceVersion);
                        ResponseSearchbytransactionUid responseRPdemo = new ResponseSearchbytransactionUid();
                        try
                        {
                            responseRPdemo
                            = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(result1);
                            Console.WriteLine(responseRPdemo + "_" + responseRPdemo.description);
                        }
                        catch (Exception ex)
                        {
                            // -3 marks a response that could not be parsed. RS is closed early
                            // here, and the checks below still run against the empty response
                            // object.
                            isInvoiceTransactionUuID = -3;
                            sysMgs = "Lỗi tra cứu: "
                                    + ex;
                            if (RS.State != (int)ObjectStateEnum.adStateClosed)
                                RS.Close();
                        }
                        bool isStatus = false;
                        try
                        {
                            // The fixed status text on the first result marks the invoice as
                            // cancelled. Any error reading it, such as an empty result list,
                            // leaves isStatus false.
                            isStatus = responseRPdemo.result[0].status.Equals("Hóa đơn xóa bỏ", StringComparison.CurrentCultureIgnoreCase);
                        }
                        catch { }

                        if (isStatus == true)
                        {
                            isInvoiceTransactionUuID = -1;
                            sysMgs = "Hoá đơn điện tử đã huỷ. ";
                        }
                        else if (string.IsNullOrEmpty(responseRPdemo.errorCode))
                        {

                            // 1 means found: an empty errorCode is treated as success, and
                            // authenEinv is set.
                            isInvoiceTransactionUuID = 1;
                            List<Result> invoiceGetRpt = responseRPdemo.result;

                            String sDate = BOSL.localsetting.AyDate();
                            long ayDatCUR = BOSL.localsetting.DateParse(ref sDate);

                            authenEinv = "true";
                            // invoiceNo is split at position 6. For example, "XXXXXX123" gives
                            // series "XXXXXX" and number "123".
                            sysNumner = invoiceGetRpt[0].invoiceNo.Substring(6);
                            sysSeri = invoiceGetRpt[0].invoiceNo.Substring(0, 6);
                            sysReCode = invoiceGetRpt[0].reservationCode;
                            sysTemplateCode = invoiceGetRpt[0].templateCode;
                            sysMgs = "Hoá đơn điện tử ";
                        }
                        else if (responseRPdemo.errorCode == "ERROR")
                        {
                            // Status codes used: -1 cancelled, 1 found, 3 provider error "ERROR",
                            // 0 any other error code, 99 no matching local record, 999 exception.
                            isInvoiceTransactionUuID = 3;
                            sysMgs = responseRPdemo.errorCode + "_" + responseRPdemo.description;
                        }
                        else
                        {
                            isInvoiceTransactionUuID = 0;
                            sysMgs = "Không tìm thấy hoá đơn điện tử ";
                        }
                    }
                    else
                    {
                        // The SQL text is appended to the message so the failed lookup can be seen
                        // in the returned record.
                        isInvoiceTransactionUuID = 99;
                        sysMgs = "Lỗi hủy: Không tìm thấy chứng từ Trong Zaltalio!  " + sqlComand;
                    }
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }
                catch (Exception ex)
                {
                    isInvoiceTransactionUuID = 999;
                    sysMgs = "Hủy hóa đơn điện tử lỗi: " + ex.Message + ex.StackTrace;
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                        RS.Close();
                }
                // Records are separated by "</br>" only between items. A single batch therefore
                // yields one record with no separator.
                result = result + (result == "" ? "" : "</br>") + isInvoiceTransactionUuID.ToString() + "|" + sysMgs + "|"
                    + sysSeri + "|" + sysNumner + "|" + sysTemplateCode + "|" + sysReCode;
            }
            return result;
        }
        /// <summary>
        /// Returns "access_token=" followed by the token, or an empty string when the request or
        /// JSON parse fails. Failures are logged and never thrown.
        /// </summary>
        public String Gen_access_token(string userName, string passWord, StringBuilder sbLog)
        {
            string restr = "";
            // The JSON is built by concatenation, so the username and password go in unescaped.
            String strjson = "{\"username\":\"" + userName + "\",\"password\":\"" + passWord + "\"}";
            // This copy masks the password, and only it reaches the console and sbLog.
            String strjsonLog = "{\"username\":\"" + userName + "\",\"password\":\"***\"}";
            try
            {
                Console.WriteLine(strjsonLog);
                Console.WriteLine(endPointToken);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Token: " + strjsonLog + " \r\n");
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Link Token: " + endPointToken + " \r\n");
                var responseData = "";
                var result = CreateRequest.webRequestgetToken(endPointToken, strjson, timeOut, ref responseData);
                // The token response is logged as "***" when non-empty, so the token value stays
                // out of the log.
                sbLog.AppendLine("Msg Token: [" + (string.IsNullOrEmpty(result) ? "" : "***") + "]" + responseData);
                responseGetAccessToken getAccessToken = JsonConvert.DeserializeObject<responseGetAccessToken>(result);
                restr = "access_token=" + getAccessToken.access_token;
            }
            catch (Exception ex)
            {
                sbLog.AppendLine("Có lỗi xảy ra khi lấy Token (" + endPointToken + "): " + strjsonLog + " [" + ex.Message + "]");
            }

            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " restr Token: " + (string.IsNullOrEmpty(restr) ? "" : "access_token=***") + " \r\n");
            return restr;
        }
        /// <summary>
        /// Creates the transaction first. An invoice is attempted only when that step returns
        /// "OKC|batch|id|serial". The results are "OK|...", "ERRH|batch|id|err1|err2|serial",
        /// "ERR|..." or an exception text.
        /// </summary>
        public String createTT_Einv(String trType, String trTab, List<PrZaltalio> listPrZaltalio, string plxid, string mst, string cust, string address, string email, string httt, string posID, string wShiftID, ADODB.Connection conn, ref StringBuilder sbLog, decimal txnId, long tranDate, string tranType, string M = "2", long custId = 0)
        {
            EGASAPI.EGASTT eGASTT = new EGASAPI.EGASTT(posID, wShiftID, conn, tranDate, txnId);
            String response = eGASTT.createZaltalioTransaction(trType, 1, trTab, listPrZaltalio, plxid, mst, cust, address, email, httt, sbLog, tranType, M, custId);
            string[] batchArr = response.Split('|');
            string result = batchArr[0];
            String batch = "";
            String idinvoice = "";
            String serialnumber = "";
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Response TT " + response + "<br>");

            if (result == @"OKC")
            {
                batch = batchArr[1];
                idinvoice = batchArr[2];
                serialnumber = batchArr[3];
            }
            else
            {
                // A failed transaction is passed back whole behind "ERR|", and no invoice call is
                // made.
                return "ERR|" + response;
            }

            switch (EINVService)
            {
                case "VIETTEL":
                case "PIACOM":
                    try
                    {
                        String sqlCreateInvoiceNXH = CreateInvoice(trType, batch, trTab, sbLog);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Response E-Invoice " + sqlCreateInvoiceNXH + "<br>");
                        // Collapsing "||" to "|" before splitting keeps CreateInvoice's double-bar
                        // format at fixed indexes, with index 3 holding the "true"/"false" flag.
                        string[] batchArrInv = sqlCreateInvoiceNXH.Replace("||", "|").Split('|');
                        string authenEInv = batchArrInv[3];
                        var templateCode = "";
                        var InvoiceNo = "";
                        var prIdinvoice = "";
                        var erpMsg = "";
                        var err1 = "";
                        var err2 = "";
                        var SportCode = "";
                        var RaCoderemark = "";
                        var reMoti = "";
                        Console.WriteLine("response:" + sqlCreateInvoiceNXH);
                        #region create hóa đơn
                        if (authenEInv == "true")
                        {

                            // The template comes from TemplateAuto, which CreateInvoice just set,
                            // not from the response.
                            templateCode = TemplateAuto;
                            InvoiceNo = batchArrInv[1];
                            prIdinvoice = batchArrInv[2];
                            err1 = batchArrInv[4];
                            err2 = batchArrInv[5];
                            SportCode = batchArrInv[6];
                            // Field order: batch, transaction id, template, series, invoice
                            // number, provider id, code, and then empty message, reservation and
                            // reason slots, followed by the serial.
                            return "OK" + "|" + batch + "|" + idinvoice + "|" + templateCode + "|" + SeriAuto + "|"
                            + InvoiceNo + "|" + prIdinvoice + "|" + SportCode + "|" + erpMsg + "|" + RaCoderemark + "|" + reMoti + "|" + serialnumber;
                        }
                        else
                        {
                            err1 = batchArrInv[4];
                            err2 = batchArrInv[5];
                            // err1 and err2 are response fields 4 and 5. For a CreateInvoice error
                            // string, these are the code 29 and the message.
                            return "ERRH" + "|" + batch + "|" + idinvoice + "|" + err1 + "|" + err2 + "|" + serialnumber;
                        }
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " ERR1 " + ex.ToString() + ex.StackTrace + "\r");
                        // The exception text is returned in place of a pipe-delimited result, so
                        // callers that split on "|" will not find OK/ERR in field 0.
                        return ex.ToString();
                    }

                case "VNPT":
                    try
                    {
                        // This template uses [=BATCH] rather than [=B], and is filled here before
                        // being passed to Services.
                        String sqlCommandVNPT = sql2VNPT;
                        sqlCommandVNPT = sqlCommandVNPT.Replace("[=DBYEAR]", "2011");
                        sqlCommandVNPT = sqlCommandVNPT.Replace("[=BATCH]", batch);
                        sqlCommandVNPT = sqlCommandVNPT.Replace("[=POS]", POS);
                        String sqlCreateInvoiceNXH;
                        // When listTransactionTypeMTT is set and contains trType, CreateInvoiceMTT
                        // is used; in every other case, CreateInvoice is used. If
                        // listTransactionTypeMTT is a string, Contains is a substring match.
                        if (string.IsNullOrEmpty(listTransactionTypeMTT))
                        {
                            sqlCreateInvoiceNXH = Services.CreateInvoice(trType, batch, sqlCommandVNPT, trTab, sbLog);
                        }
                        else
                        {
                            if (listTransactionTypeMTT.Contains(trType))
                                sqlCreateInvoiceNXH = Services.CreateInvoiceMTT(batch, sqlCommandVNPT, trTab, sbLog);
                            else
                                sqlCreateInvoiceNXH = Services.CreateInvoice(trType, batch, sqlCommandVNPT, trTab, sbLog);
                        }
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Response E-Invoice " + sqlCreateInvoiceNXH + "<br>");
                        string[] batchArrInv = sqlCreateInvoiceNXH.Split('|');
                        string result1 = batchArrInv[0];
                        var _seri = "";
                        var templateCode = "";
                        var _InvoiceNo = "";
                        var _invoiceSerialNo = "";
                        var erpMsg = "";
                        var err1 = "";
                        var err2 = "";
                        var fkey = "";
                        var _invRaCode = "";
                        var reMoti = "";
                        #region create hóa đơn
                        // "OKH" marks success. Fields 1 to 3 are template, serial number and
                        // invoice number, and field 6 is the key returned as fkey.
                        if (result1 == "OKH")
                        {

                            templateCode = batchArrInv[1];
                            _InvoiceNo = batchArrInv[3];
                            _invoiceSerialNo = batchArrInv[2];
                            err1 = batchArrInv[4];
                            err2 = batchArrInv[5];
                            fkey = batchArrInv[6];

                            // getDelayEinv runs on both the success and failure paths before
                            // returning.
                            SInvoice.Utilities.Utils.getDelayEinv(RS);
                            return "OK|" + batch + "|" + idinvoice + "|" + templateCode + "|" + _seri + "|" + _InvoiceNo + "|" + _invoiceSerialNo + "|" + fkey + "|" + erpMsg + "|" + _invRaCode + "|" + reMoti + "|" + serialnumber;
                        }
                        else
                        {
                            // On failure, the two error fields sit at indexes 1 and 2 of this
                            // provider's response.
                            err1 = batchArrInv[1];
                            err2 = batchArrInv[2];
                            SInvoice.Utilities.Utils.getDelayEinv(RS);
                            return "ERRH|" + batch + "|" + idinvoice + "|" + err1 + "|" + err2 + "|" + serialnumber;
                        }
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " ERR1 " + ex.ToString() + ex.StackTrace + "\r");
                        return ex.ToString();
                    }
                default:
                    // Any other EINVService value ends here without an invoice being attempted.
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " ERR99 \r");
                    return "ERR|KHÔNG có cấu hình NCC";
            }
        }
        /// <summary>
        /// Returns MD.Company.I for the company whose C equals the first three characters of the
        /// POS code. It returns an empty string when there is no match or the query throws, because
        /// the exception thrown below is caught and only printed.
        /// </summary>
        public static String getCompanyIdByPosId(String PosId, ADODB.Recordset RS)
        {
            try
            {
                String SqlComp = "SELECT TOP 1 CC.I, CC.C, CC.N from MD.Company CC inner join POS Pos on CC.C = Left(Pos.C,3) And POS.I = " + long.Parse(PosId);
                RS.Open(SqlComp, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (!RS.EOF)
                {
                    return RS.Fields["I"].Value is (DBNull)
                        ? ""
                        : RS.Fields["I"].Value.ToString();
                }
                else
                {
                    throw new Exception("Khong map duoc Company tu CHXD (PosId = " + PosId + ")");
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
            finally
            {
                // The caller owns RS. It is closed here so the caller can reuse it.
                if (RS.State != (int)ObjectStateEnum.adStateClosed)
                    RS.Close();
            }
            return "";
        }
        /// <summary>
        /// True only when a WShift row with id wShiftID covers date D and its WStatus is 0.
        /// Otherwise msg explains why.
        /// </summary>
        public static bool WShiftIsOpening(String wShiftID, ADODB.Recordset RS, Int64 D, ref string msg)
        {
            int WStatus = -1;
            try
            {
                // A null CloseDate becomes D itself, so an open-ended shift matches any D on or
                // after WDate.
                String sql2 = string.Format("Select WStatus From WShift Where I={0} And WDate <= {1} And {1} <= COALESCE(CloseDate,{1})", long.Parse(wShiftID), D);
                RS.Open(sql2, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (!RS.EOF)
                {
                    // A null WStatus becomes -1, so that shift counts as not open.
                    WStatus = !(RS.Fields["WStatus"].Value is DBNull) ? int.Parse(RS.Fields["WStatus"].Value.ToString()) : -1;
                    if (WStatus != 0) msg = "Ca tại ZALTALIO đang đóng!";
                }
                else
                    msg = "Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.";
            }
            catch
            {
                // Any exception leaves WStatus at -1, so the method returns false with this
                // message.
                msg = "Kiểm tra ca gặp lỗi!";
            }
            finally
            {
                if (RS.State != (int)ObjectStateEnum.adStateClosed)
                    RS.Close();
            }

            return WStatus == 0;
        }

    }
}
