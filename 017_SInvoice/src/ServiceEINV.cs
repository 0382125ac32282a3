/*
 * Publishes, prints, lists and cancels electronic invoices through a remote HTTP e-invoice service
 * for one point of sale, and uses an ADO connection both to read source data and to write statuses
 * back. The constructor reads credentials, endpoint URLs and tuning values from the database once.
 * A failure there is kept in a field, and the public create methods then return it as an error
 * string without calling out. Create methods run a line query, group consecutive rows into invoice
 * payloads, post the first one, then update the transaction table and insert an EINVLog row. Every
 * method that queries shares one Recordset.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Reflection;
using SInvoice.Utilities;
using ADODB;
using BosBase;
using Newtonsoft.Json;
using System.Globalization;
using System.Text.RegularExpressions;
using SInvoice.Model;
using BOSL;
using System.Web;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SInvoice
{
    /// <summary>
    /// One instance serves one user, POS and company context. Every querying member opens the
    /// single RS field, reads it and closes it in turn, so an instance can only serve one caller at
    /// a time and calls cannot interleave. Create results are strings with ||-separated fields.
    /// Cancel results are ercode||message segments, each ended by &lt;/br&gt;.
    /// </summary>
    public class ServiceEINV
    {
        /// <summary>
        /// Supplier tax code taken from the signature row. It goes into every request body, and it
        /// replaces [=SIGN] in the two publish URLs, so it has to be read before the endpoint
        /// settings.
        /// </summary>
        public string taxCode;
        /// <summary>
        /// Login name from the signature row, aliased UserN. Each request joins it with password as
        /// user:password and Base64-encodes the result through CreateRequest.Base64Encode.
        /// </summary>
        public string user;
        /// <summary>
        /// Holds the UserP value after it passes through BUtils.TBTDecrypt. An empty result counts
        /// as missing credentials in the final check of readConfigEINV.
        /// </summary>
        public string password;
        /// <summary>
        /// Publish URL, with [=SIGN] replaced by taxCode. Every single-invoice create path posts to
        /// this URL.
        /// </summary>
        public string endPointPublish;
        /// <summary>
        /// Batch publish URL, read with the same [=SIGN] substitution. The validation in
        /// readConfigEINV requires it to be non-empty.
        /// </summary>
        public string endPointPublishBatch;
        /// <summary>
        /// Cancel URL. The cancel methods post to it form-encoded, and only after a successful
        /// search by transaction id.
        /// </summary>
        public string endPointCancel;
        /// <summary>
        /// PDF rendering URL, posted with a JSON body by RepresentationFile and
        /// RepresentationFileLog.
        /// </summary>
        public string endPointRepresentationFile;
        /// <summary>
        /// Required to be non-empty by readConfigEINV before credentials are accepted as complete.
        /// </summary>
        public string endPointCreateExchangeInvoiceFile;
        /// <summary>
        /// Search URL. Every cancel queries it first to confirm that the invoice exists remotely
        /// before the cancel request is sent.
        /// </summary>
        public string searchInvoiceByTransactionUuid;
        /// <summary>
        /// List URL, used by the three date-range list methods.
        /// </summary>
        public string endPointGetListInvoiceDataControl;

        public string posC;
        public string posName;
        public string posAddr;

        /// <summary>
        /// CompName and CompAddr come from the MD.Company row matched on COMPANY; DBNull becomes an
        /// empty string.
        /// </summary>
        public string CompName;
        public string CompAddr;
        public string CompParent;

        /// <summary>
        /// Context values from the constructor. They are concatenated unquoted into SQL text: POS
        /// into WHERE clauses and the [=POS] placeholder, COMPANY into the company lookup, and all
        /// three into EINVLog inserts. Each must therefore already be a valid SQL literal at those
        /// spots.
        /// </summary>
        public string U;
        public string POS;
        public string COMPANY;

        /// <summary>
        /// Shared Recordset bound to connect. Each method opens it, reads, and closes it before the
        /// next Open. ADO raises an error when Open is called on a Recordset that is already open,
        /// so a method must finish with it before another uses it.
        /// </summary>
        private Recordset RS;
        /// <summary>
        /// Kept so that a second Recordset can be bound while RS is still open mid-loop, as the
        /// email rejection branches do.
        /// </summary>
        private Connection connect;

        /// <summary>
        /// Message of the configuration failure caught in readConfigEINV. When it is non-empty, the
        /// public create methods report it in the ||||||false||99|| form instead of querying.
        /// </summary>
        private string exception;

        /// <summary>
        /// Timeout handed to every CreateRequest.webRequest call. It is 6000 unless einv_timeout in
        /// BNT.einvinfo overrides it.
        /// </summary>
        private int timeOut = 6000;

        /// <summary>
        /// Starts as "0" and is replaced by einv_exseri from BNT.einvinfo when that row exists.
        /// </summary>
        private string einvExseri = "0";

        /// <summary>
        /// Chooses the backend in CreateInvoice. If this does not equal the literal tested there,
        /// CreateInvoice sends nothing and returns an empty string.
        /// </summary>
        private string EINVService = "";

        /// <summary>
        /// Stores the context, binds RS to the caller's connection and loads configuration at once.
        /// A configuration error is not thrown from here; it is recorded in exception.
        /// </summary>
        public ServiceEINV(string U, string POS,string COMPANY, Connection conn)
        {
            

            this.U = U;
            this.POS = POS;
            this.COMPANY = COMPANY;

            this.connect = conn;

            // RS must be bound before readConfigEINV runs, since every configuration query goes
            // through it.
            RS = new Recordset();
            RS.ActiveConnection = conn;

            readConfigEINV();
        }

        /// <summary>
        /// Only drops the reference. Neither RS nor the connection is closed here.
        /// </summary>
        ~ServiceEINV()
        {
            RS = null;
        }

        /// <summary>
        /// Loads settings in a fixed order. Credentials come first, because taxCode feeds the URL
        /// substitution. Endpoint URLs follow, then POS and company details, then tuning values.
        /// Last comes the completeness check. Any exception, including the check's own throws, is
        /// caught, and its message is stored in exception instead of being propagated.
        /// </summary>
        public void readConfigEINV() {


            try
            {
                // S1 is the POS-specific signature row and S2 the default row with a null pos. The
                // full join on the constant TT pairs them, so each Coalesce prefers the POS value
                // and falls back to the default. With neither row present, nothing is read, the
                // credentials stay null and the final check rejects them.
                string SQL = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP From(Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS + ") S1 Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                Console.WriteLine(SQL);
                // Missing.Value keeps the connection already set on RS. The unspecified cursor and
                // lock types take provider defaults, and -1 is the ADO "unspecified" options
                // value. The same call shape is used for every Open in this class.
                RS.Open(SQL, Missing.Value , CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                // Each row overwrites the three fields, so if the join returns several rows the
                // last one read is kept.
                while (RS.EOF == false)
                {
                    this.user = RS.Fields["UserN"].Value.ToString();
                    this.password = BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                    this.taxCode = RS.Fields["C"].Value.ToString();
                    RS.MoveNext();
                }
                RS.Close();


                //lấy service Hóa đơn điện tử

                string SQLConfig = @"Select C,sysvalue From MD.sysparams where paramClass=79";

                // Rows of this parameter class map to endpoint fields by code. Unknown codes are
                // ignored, and a duplicated code keeps its last value. Only the two publish URLs
                // go through the [=SIGN] substitution.
                RS.Open(SQLConfig, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                while (RS.EOF == false)
                {
                    switch (RS.Fields["C"].Value.ToString()) {
                        case "viettel_create":
                            // Example: a sysvalue containing [=SIGN] in its path, with taxCode T,
                            // becomes the same URL with T in that place. A URL without the
                            // placeholder is kept unchanged.
                            this.endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode); break;
                        case "viettel_cancel":
                            this.endPointCancel = RS.Fields["sysvalue"].Value.ToString(); break;
                        case "viettel_createBatch":
                            this.endPointPublishBatch = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]",this.taxCode); break;
                        case "viettel_representationFile":
                            this.endPointRepresentationFile = RS.Fields["sysvalue"].Value.ToString(); break;
                        case "viettel_createExchangeInvoiceFile":
                            this.endPointCreateExchangeInvoiceFile = RS.Fields["sysvalue"].Value.ToString(); break;
                        case "viettel_getListInvoiceDataControl":
                            this.endPointGetListInvoiceDataControl = RS.Fields["sysvalue"].Value.ToString(); break;
                        case "viettel_searchInvoiceByTransactionUuid":
                            this.searchInvoiceByTransactionUuid = RS.Fields["sysvalue"].Value.ToString(); break;
                    }
                    RS.MoveNext();
                }

                RS.Close();

                //lay thong tin POS
                string SQLPOS = @"Select * From POS Where I=" + POS;

                // Only the first row is read. When no POS row matches, posC, posName and posAddr
                // remain null rather than empty.
                RS.Open(SQLPOS, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (RS.EOF == false)
                {
                    this.posC = RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString();
                    this.posName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    this.posAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                }
                RS.Close();

                //lay thong tin COMPANY
                string SQLCOMPANY = @"Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + COMPANY;

                // The self-join supplies the parent company's name as N9, but only N and Address
                // are copied. With no match, CompName and CompAddr stay null.
                RS.Open(SQLCOMPANY, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (RS.EOF == false)
                {
                    this.CompName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    this.CompAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                }
                RS.Close();

                // einv_timeout goes through int.Parse. A value such as 6000.5 or an empty string
                // throws, the catch records it, and the completeness check below is then skipped.
                RS.Open("Select C, N From BNT.einvinfo ", Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                while (RS.EOF == false)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "einv_timeout":
                            this.timeOut = int.Parse(RS.Fields["N"].Value.ToString()); break;
                        case "einv_exseri":
                            this.einvExseri = RS.Fields["N"].Value.ToString(); break;
                        case "einv_service":
                            this.EINVService = RS.Fields["N"].Value.ToString(); break;
                    }
                    RS.MoveNext();
                }

                RS.Close();


                // Credentials must all be non-empty. When they are, each required endpoint is
                // checked in order, and the first missing one becomes the stored error, so only
                // one message is recorded even if several URLs are missing. When credentials are
                // missing, no endpoint is checked and the message names the store by posName.
                if (this.user != null && this.user != "" && this.password != null && this.password != "" && this.taxCode != null && this.taxCode != "")
                {
                    if (endPointPublish == null || endPointPublish == "")
                    {
                        throw new Exception("Chưa khai báo url tạo EInvoice!");
                    }

                    if (endPointCancel == null || endPointCancel == "")
                    {
                        throw new Exception("Chưa khai báo url hủy EInvoice!");
                    }

                    if (endPointPublishBatch == null || endPointPublishBatch == "")
                    {
                        throw new Exception("Chưa khai báo url tạo EInvoice theo lô!");
                    }
                    if (endPointGetListInvoiceDataControl == null || endPointGetListInvoiceDataControl == "")
                    {
                        throw new Exception("Chưa khai báo url endPointGetListInvoiceDataControl!");
                    }
                    if (searchInvoiceByTransactionUuid == null || searchInvoiceByTransactionUuid == "")
                    {
                        throw new Exception("Chưa khai báo url searchInvoiceByTransactionUuid!");
                    }
                    if (endPointCreateExchangeInvoiceFile == null || endPointCreateExchangeInvoiceFile == "")
                    {
                        throw new Exception("Chưa khai báo url endPointCreateExchangeInvoiceFile!");
                    }

                    if (endPointRepresentationFile == null || endPointRepresentationFile == "")
                    {
                        throw new Exception("Chưa khai báo url endPointRepresentationFile!");
                    }
                }
                else
                {
                    throw new Exception("Chưa khai báo chữ ký số cho cửa hàng " + posName);
                }

            }
            catch (Exception ex) {
                 // The failure goes to the console with its stack, but only the message is kept.
                 // Callers see it through exception, which the public create methods test.
                 Console.WriteLine("lần 1" + ex.Message+ " " +ex.StackTrace);
                exception = ex.Message;
            }

        }

            // lay du lieu tra ve
        public List<DataDSInfo> GetZaltalioData(string szsql, string fromdate, string todate)
        {

            // Runs the caller's query and maps each row to a DataDSInfo. The query must return the
            // columns B, searchID, POSN, SeriNo, InvNo, G_S and PR, and a missing column throws
            // inside the try. The list is in query order.
            List<DataDSInfo> res = new List<DataDSInfo>();
            Console.WriteLine(res.Count);
            // Once RS is open, any mapping error closes it in the catch before rethrowing, so the
            // shared Recordset is not left open for the next method.
            RS.Open(szsql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
            try
            {
                while (RS.EOF == false)
                {
                    DataDSInfo dataInfo = new DataDSInfo();
                    dataInfo.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    dataInfo.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    dataInfo.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    dataInfo.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    dataInfo.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    // G_S is converted through its text with long.Parse, so a value with a
                    // fraction such as 12.5 throws and reaches the catch. DBNull maps to 0.
                    dataInfo.g_S = RS.Fields["G_S"].Value is DBNull ? 0 : long.Parse(RS.Fields["G_S"].Value.ToString());
                    dataInfo.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    res.Add(dataInfo);
                    RS.MoveNext();
                }
                RS.Close();
            }
            catch (Exception e){
                Console.WriteLine(e);
                // State 0 is adStateClosed. Closing only when RS is open avoids a second error
                // during cleanup, and the bare throw keeps the original stack trace.
                if (RS.State != 0) RS.Close();
                throw;
            }
            return res;
        }

        //lay danh sach
        public ResponseGetListData GetListInvoiceDataControl(string fromdate, string todate)
        {
            // Asks the remote service for this supplier's invoices between fromdate and todate,
            // and returns the parsed reply. Every failure yields the empty ResponseGetListData
            // created here: response text containing ERR, a non-JSON body, or a request that
            // throws. Callers must inspect the returned fields rather than wait for an exception.
            ResponseGetListData res = new ResponseGetListData();
            string httpCode = "";
            string responText = "";
            long ercode = -1;


            // Credentials are joined as user:password and Base64-encoded once per call.
            string auth = CreateRequest.Base64Encode(user+":"+password);
          
            string contentType = "application/json";

            try
            {
                // tao request

                GetListInvoiceDataControIInfo resInfo = new GetListInvoiceDataControIInfo();
                resInfo.supplierTaxCode = this.taxCode;
                resInfo.fromDate = fromdate;
                resInfo.toDate = todate;
                Console.WriteLine(JsonConvert.SerializeObject(resInfo));

                // The return value is treated as the response body and is what gets checked and
                // parsed. responText only receives the method's ref output.
                httpCode = CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(resInfo), auth, "POST", contentType, timeOut, ref responText, VIETTEL_SERVICE_VERSION.V1);

                // Any response containing ERR counts as a transport failure, even a JSON body
                // whose text merely includes it.
                if (httpCode.Contains("ERR"))
                {
                    ercode = 1;
                    return res;
                }

                // A body that is not valid JSON throws here, and the catch again returns the empty
                // response.
                res = JsonConvert.DeserializeObject<ResponseGetListData>(httpCode);

                CheckError(res.errorCode, ref ercode);

                if (res.errorCode == "SUCCESS")
                {
                    return res;
                }
            
                return res;
            }catch (Exception ex)
            {
             return res;
            }
            
        }
        /// <summary>
        /// Sends the same list request as GetListInvoiceDataControl but returns the raw response
        /// text instead of a model. The console line deserializes the text only to display it. If
        /// the body is not JSON, that line throws, and the catch still returns the text already
        /// received. If the request itself throws, an empty string is returned.
        /// </summary>
        public string GetListInvoiceDataControlLog(string fromdate, string todate)
        {
            ResponseGetListData res = new ResponseGetListData();
            string httpCode = "";
            string responText = "";
            long ercode = -1;


            string auth = CreateRequest.Base64Encode(user + ":" + password);

            string contentType = "application/json";

            try
            {
                // tao request

                GetListInvoiceDataControIInfo resInfo = new GetListInvoiceDataControIInfo();
                resInfo.supplierTaxCode = this.taxCode;
                resInfo.fromDate = fromdate;
                resInfo.toDate = todate;
                Console.WriteLine(JsonConvert.SerializeObject(resInfo));

                httpCode = CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(resInfo), auth, "POST", contentType, timeOut, ref responText, VIETTEL_SERVICE_VERSION.V1);

                Console.WriteLine(JsonConvert.DeserializeObject(httpCode));
                return httpCode;

            }
            catch (Exception ex)
            {
                return httpCode;
            }

        }

        // hoa don

        public string CreateInvoiceSQL(string sqlCommand, string TrType , string batch ,string TrTab, string Template, string Seri,StringBuilder Log)
        {

            // Creates invoices from a query the caller has already prepared. It skips the
            // MD.rptSQL lookup and the EINVService check done by CreateInvoice, and always uses
            // the B-keyed variant that writes to Log. A stored configuration error, or any
            // exception from the create path, becomes ||||||false||99|| followed by the message
            // and stack trace, so this method returns a string instead of throwing.
            string CreateInvoiceMess = "";
            try
            {
                if (this.exception != null && this.exception != "")
                {
                    CreateInvoiceMess = this.exception;
                    // Throwing here sends the stored configuration message through the same catch,
                    // so callers see it in the failure format rather than as a bare message.
                    throw new Exception(this.exception);
                }

                string datastr = CreateInvoiceViettelLog(sqlCommand, TrTab, Template, Seri,Log);

                CreateInvoiceMess = datastr;
            }
            catch (Exception ex)
            {
              
                string httpCode = "false"; // der
                string ercode = "99"; //d ercode
                // Example: a stored message M gives ||||||false||99||M followed by the stack.
                // Split on ||, that is an empty reservation code, number and third field, then
                // false, 99 and the text, matching the six-field layout of the success string.
                CreateInvoiceMess = "||||||" + httpCode + "||" + ercode + "||" + ex.Message + ex.StackTrace;
            }

            return CreateInvoiceMess;
        }

        // Create theo Trantype
        public string CreateInvoice(string TrType, string batch, string TrTab, string Template, string Seri)
        {
            // Looks up the EINV statement in MD.rptSQL whose N contains TrType, fills its
            // placeholders, and passes it to the create path chosen by EINVService. Only one
            // backend is wired. For any other EINVService value the statement is prepared but
            // nothing is sent, and an empty string comes back. Errors use the same
            // ||||||false||99|| form as CreateInvoiceSQL.
            string CreateInvoiceMess = "";
            try
            {
                if (this.exception != null && this.exception != "")
                {
                    CreateInvoiceMess = this.exception;
                    throw new Exception(this.exception);
                }

                string sqlCommand = "";

                // Single quotes in TrType are doubled so that it stays inside the literal, and a
                // null TrType becomes an empty string. CHARINDEX matches TrType anywhere in N, so
                // when several rows contain it the first returned row is used.
                string SQL = @"Select * From MD.rptSQL Where Grp= 'EINV' And CHARINDEX('" + (TrType ?? "").Replace("'", "''") + "', N) > 0";
                Console.WriteLine(SQL);

                RS.Open(SQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (RS.EOF == false)
                {
                    string ST = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    // The containment is checked again with the ordinal, case-sensitive string
                    // Contains. If that check fails, the method returns a plain message rather
                    // than the pipe-separated form.
                    if (ST.Contains(TrType))
                    {
                        sqlCommand = RS.Fields["Stmt"].Value is DBNull ? "" : RS.Fields["Stmt"].Value.ToString();
                        // Placeholders are replaced as plain text: [=TRTAB] with the table name,
                        // [=BATCH] with batch, and [=POS] with this instance's POS. The values
                        // must already be valid SQL at those positions.
                        sqlCommand = sqlCommand.Replace("[=TRTAB]", TrTab);
                        sqlCommand = sqlCommand.Replace("[=BATCH]", batch);
                        sqlCommand = sqlCommand.Replace("[=POS]", POS);
                        Console.WriteLine(sqlCommand);
                    }
                    else
                    {
                        return "Chưa cấu hình SQL and Expression Store";
                    }
                }
                // When no rptSQL row matched, sqlCommand is still empty when it is passed on
                // below.
                RS.Close();

                // The literal compared here must equal the einv_service value from BNT.einvinfo
                // exactly, including case.
                if(EINVService == "VIETTEL")
                {
                    CreateInvoiceMess = CreateInvoiceViettelWithB(sqlCommand, TrTab, Template, Seri);
                }
            }
            catch(Exception ex)
            {
                string httpCode = "false"; // der
                string ercode = "99"; //d ercode
                CreateInvoiceMess = "||||||" + httpCode + "||" + ercode + "||" + ex.Message + ex.StackTrace;
            }
            
             return CreateInvoiceMess;
        }


        // tạo một hóa đơn và update
        private string CreateInvoiceViettelWithB(string sqlCommand,string TrTab, string Template, string Seri)
        {
            // Builds invoice payloads from the line query, posts the first one to the publish
            // endpoint, and records the outcome. Rows must arrive ordered by B. Consecutive rows
            // with the same B form one invoice with items numbered from 1, and a change of B
            // closes it and starts the next. The result has six ||-separated fields: reservation
            // code, number, an empty field, true or false, ercode, message.
            string datastr = "";
            string chid_trackid = "";
            String ress = "";
            string httpResult = "";
            int Ustatus = -100;
            
            CreateInvoiceOutput outPutResult = new CreateInvoiceOutput();


            Model.Response EinvResult = new Response();

            CommonInvoiceInput jsonInput = new CommonInvoiceInput();
            Console.WriteLine(sqlCommand);
            long ercode = -1;
            // RS stays open for the whole grouping loop, so any other query made during the loop
            // needs its own Recordset.
            RS.Open(sqlCommand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

            string TrID = "0";
            decimal VatPerc = 0;

            // An empty result throws "document does not exist" below, and the public caller turns
            // that into the ercode 99 string.
            if (RS.EOF == false)
            {

                //nếu  newBatch != oldBatch sẽ tạo lại cái mới
                string oldBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                Console.WriteLine("oldBatch: " + oldBatch);


                // Running totals for the invoice being built. total_refund and sum_refund add the
                // same PAmount values and differ only in which summary field they feed. All four
                // reset when B changes.
                decimal sum_refund = 0;
                decimal total_refund = 0;
                decimal taxAmount = 0;
                decimal total_amount_refund = 0;

                PaymentMethodName paymentMethod = new PaymentMethodName();
                int count = 0;
                List<ItemInfo> itemInfoList = new List<ItemInfo>();
                InvoiceInfo curInvoiceInfo = new InvoiceInfo();

                List<InvoiceInfo> invoiceInfoList = new List<InvoiceInfo>();


                while (RS.EOF == false)
                {
                    // count numbers the lines within one invoice and restarts from 1 after each
                    // change of B.
                    count++;
                    ItemInfo itemInfo = new ItemInfo();
                    itemInfo.lineNumber = count;
                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    // Only unitPrice is rounded per line, to 4 decimals. The other amounts stay
                    // unrounded until the summary. The direct (decimal) casts require these
                    // columns to arrive as decimal values; another boxed numeric type throws
                    // InvalidCastException.
                    itemInfo.unitPrice = Math.Round(RS.Fields["PPrice"].Value is DBNull ? 0 : (decimal)RS.Fields["PPrice"].Value, 4);
                    itemInfo.quantity = RS.Fields["PQty"].Value is DBNull ? 0 : (decimal)RS.Fields["PQty"].Value;
                    itemInfo.taxPercentage = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    itemInfo.taxAmount = RS.Fields["PVat"].Value is DBNull ? 0 : (decimal)RS.Fields["PVat"].Value;
                    itemInfo.itemTotalAmountWithoutTax = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    itemInfo.itemTotalAmountWithTax = RS.Fields["PTotal"].Value is DBNull ? 0 : (decimal)RS.Fields["PTotal"].Value;

                    // Example: two lines with PAmount 100.4 and 200.3, PVat 10.04 and 20.03, and
                    // PTotal 110.44 and 220.33 give sums of 300.7, 30.07 and 330.77. The summary
                    // then shows 301, 30 and 331, while the tax breakdown keeps 300.7 and 30.07.
                    total_refund = total_refund + itemInfo.itemTotalAmountWithoutTax;
                    sum_refund = sum_refund + itemInfo.itemTotalAmountWithoutTax;
                    taxAmount = taxAmount + itemInfo.taxAmount;
                    total_amount_refund = total_amount_refund + itemInfo.itemTotalAmountWithTax;
                    itemInfoList.Add(itemInfo);
                    TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();

                    // set du lieu chung
                    curInvoiceInfo.generalInvoiceInfo.templateCode = Template;
                   
                    // invoiceType gets the first six characters of Template only when Template is
                    // longer than six. A shorter template, or one of exactly six characters,
                    // leaves invoiceType unset.
                    if (curInvoiceInfo.generalInvoiceInfo.templateCode != null && curInvoiceInfo.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        curInvoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6);
                    }
                    // GenerateUUID zero-pads B to ten characters. The padded text is reused later
                    // in WHERE B In (...) and as B in EINVLog, where the leading zeros still read
                    // as a number.
                    curInvoiceInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["B"].Value.ToString()); // Mã PBH hoặc phiếu hoàn trả
                    curInvoiceInfo.generalInvoiceInfo.invoiceSeries = Seri;
                    // The issue date comes from DocDate through DateTimeStrVN, as text with a
                    // fixed +07:00 offset. invoiceNote receives the raw DocDate number, which the
                    // success UPDATE later writes unquoted into i2.
                    curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate = DateTimeStrVN(RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value);
                    curInvoiceInfo.generalInvoiceInfo.currencyCode = "VND";
                    curInvoiceInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    // Adjustment type, payment status, currency and the buyer-invoice flag are
                    // fixed for every invoice. The PAYMETHOD text fills both the payment type and
                    // its name.
                    curInvoiceInfo.generalInvoiceInfo.adjustmentType = "1";
                    curInvoiceInfo.generalInvoiceInfo.paymentStatus = true;
                    curInvoiceInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                    curInvoiceInfo.generalInvoiceInfo.userName = "";

                    curInvoiceInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    // Dots are removed from the phone text before sending, so 12.34.56 becomes
                    // 123456. Other separators pass through unchanged.
                    curInvoiceInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    // tạm bãi bỏ do bị lỗi sai format
                    if (curInvoiceInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                        curInvoiceInfo.buyerInfo.buyerPhoneNumber = curInvoiceInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    curInvoiceInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();


                    // A non-empty email must match this pattern; an empty one skips the check. A
                    // mismatch ends the whole method at the current row, and nothing is posted,
                    // not even invoices already completed for earlier B values.
                    if (curInvoiceInfo.buyerInfo.buyerEmail != "" && !Regex.IsMatch(curInvoiceInfo.buyerInfo.buyerEmail, "^(?(\")(\".+?(?<!\\\\)\"@)|(([0-9a-z]((\\.(?!\\.))|[-!#\\$%&'\\*\\+/=\\?\\^`\\{\\}\\|~\\w])*)(?<=[0-9a-z])@))(?(\\[)(\\[(\\d{1,3}\\.){3}\\d{1,3}\\])|(([0-9a-z][-0-9a-z]*[0-9a-z]*\\.)+[a-z0-9][\\-a-z0-9]{0,22}[a-z0-9]))$"))
                    {
                        // A separate Recordset on the same connection is needed because RS is
                        // still open on the line query.
                        Recordset pp = new Recordset();
                        pp.ActiveConnection = connect;

                        string httpCode = "false"; // der
                        // 1010 is also the code CheckError gives when the service rejects an
                        // email, so both rejections are logged alike.
                        ercode = 1010;
                        datastr = "Sai định dạng Email, Vui lòng thử lại";
                        Ustatus = 3;
                        string curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        // Marks the batch's ET = 3 rows with status 3, the series in i11 and the
                        // template in i17. curBatch is the zero-padded B placed inside the IN
                        // list.
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + Seri + "', i17 = '" + curSeriNo + "' Where B In (" + curBatch + ") And ET = 3";

                        string action_U_I = "U";
                        long RecordID_U_I = 0;
                        bool isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref pp, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                        }
                        // Create-path log rows use T = 2 and Op 'I'. invno is the text null
                        // because no number was issued. This insert targets unqualified EINVLog,
                        // while the later inserts in this method name BNT.EINVLog.
                        chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + curInvoiceInfo.generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        string action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref pp, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        // Example result: ||||||false||1010|| followed by the message, so the
                        // reservation code and number fields are empty.
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr;
                    }

                    // payments always holds a single entry built from PAYMETHOD, rebuilt on every
                    // row.
                    paymentMethod = new PaymentMethodName();
                    paymentMethod.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();

                   
                    List<PaymentMethodName> payments = new List<PaymentMethodName>();
                    payments.Add(paymentMethod);
  
                    curInvoiceInfo.payments = payments;

            
                    // The tax breakdown takes VatPerc from the latest row only. An invoice with
                    // mixed rates is therefore sent as one breakdown, at the last line's rate,
                    // with the combined amounts.
                    VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;

                    // Summaries are recomputed on every row from the running totals, so only the
                    // values set on a group's last row remain. Math.Round without a mode rounds
                    // halves to even: 300.5 becomes 300 and 301.5 becomes 302.
                    curInvoiceInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sum_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(total_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalTaxAmount = Math.Round(taxAmount, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTax = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(total_amount_refund, 0);
                    // The amount in words is built from the already rounded total with tax, so it
                    // always agrees with totalAmountWithTax.
                    curInvoiceInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(curInvoiceInfo.summarizeInfo.totalAmountWithTax.ToString());

                    List<TaxBreakdowns> taxBreakdown = new List<TaxBreakdowns>();
                    TaxBreakdowns curTaxBreakdown = new TaxBreakdowns();

                    curTaxBreakdown.taxPercentage = VatPerc;
                    curTaxBreakdown.taxableAmount = sum_refund;
                    curTaxBreakdown.taxAmount = taxAmount;

                    taxBreakdown.Add(curTaxBreakdown);
                    curInvoiceInfo.taxBreakdowns = taxBreakdown;

                    //Thêm text
                    List<Metadata> metadatas = new List<Metadata>();
                    // Custom field 963 sends SOHD as text under the contractNo tag; DBNull becomes
                    // an empty string.
                    Metadata SoHD = new Metadata();
                    SoHD.invoiceCustomFieldId = 963;
                    SoHD.keyTag = "contractNo";
                    SoHD.keyLabel = "Số hợp đồng";
                    SoHD.valueType = "text";
                    SoHD.isRequired = false;
                    SoHD.isSeller = false;
                    SoHD.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                    metadatas.Add(SoHD);

                    //thêm date
                    Metadata NGAYHD = new Metadata();
                    // Field 964 is declared with valueType text, so the date is sent in
                    // stringValue as dd/MM/yyyy.
                    NGAYHD.invoiceCustomFieldId = 964;
                    NGAYHD.keyTag = "contractDate";
                    NGAYHD.keyLabel = "Ngày hợp đồng";
                    NGAYHD.valueType = "text";
                    NGAYHD.isRequired = false;
                    NGAYHD.isSeller = false;
                    try
                    {
                        string a = "0";
                        // Anything after the first dot is dropped, so 1234567.0 becomes 1234567.
                        // DBNull keeps the text 0.
                        if (!(RS.Fields["NGAYHD"].Value is DBNull))
                            a = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];

                        // DateTimeStrVN yields text with +07:00, and DateTime.Parse converts that
                        // offset to the machine's local time before dd/MM/yyyy is applied. For 0,
                        // the text has month and day 00, which DateTime.Parse rejects, so the
                        // catch runs.
                        NGAYHD.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(a))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        // On any conversion failure the field is still added, with dateValue 0 and
                        // stringValue left unset.
                        NGAYHD.dateValue = 0;
                    }
                    metadatas.Add(NGAYHD);

                    curInvoiceInfo.metadata = metadatas;

                    Console.WriteLine("Set dữ liệu thành công");
                    // The cursor moves first, and the next row's B is then read to decide whether
                    // the current invoice is complete.
                    RS.MoveNext();
                    if (RS.EOF == false)
                    {
                        string newBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                        Console.WriteLine("newBatch: " + newBatch);
                        // A changed B closes the current invoice, and an equal B keeps adding to
                        // it. Example with B values 5, 5, 7: rows one and two form one invoice
                        // with two items, and row three starts a second invoice.
                        if (oldBatch != newBatch)
                        {
                            curInvoiceInfo.itemInfo = itemInfoList;
                            invoiceInfoList.Add(curInvoiceInfo);
                            oldBatch = newBatch;

                            // New objects are created so the closed invoice keeps its own item
                            // list and header. Reusing them would change the invoice already
                            // added.
                            curInvoiceInfo = new InvoiceInfo();
                            sum_refund = 0;
                            total_refund = 0;
                            taxAmount = 0;
                            total_amount_refund = 0;
                            count = 0;
                            itemInfoList = new List<ItemInfo>();
                        }
                    }
                    else
                    {
                        // At the end of the data the open invoice is closed. This and the B-change
                        // branch are the only two places an invoice is added.
                        curInvoiceInfo.itemInfo = itemInfoList;
                        invoiceInfoList.Add(curInvoiceInfo);
                    }

                }
                jsonInput.commonInvoiceInputs = invoiceInfoList;
                RS.Close();

                Console.WriteLine(JsonConvert.SerializeObject(jsonInput, Formatting.Indented));
                // Only commonInvoiceInputs[0] is posted and recorded. Invoices built for later B
                // values are printed to the console but not posted by this method.
                if (jsonInput.commonInvoiceInputs.Count > 0)
                {
                    curInvoiceInfo = jsonInput.commonInvoiceInputs[0];
                    
                    string auth = CreateRequest.Base64Encode(user + ":" + password);
                    string contentType = "application/json";

                    Console.WriteLine("result " + JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]));

                    // The body is the single invoice object, not the commonInvoiceInputs wrapper.
                    // The return value is treated as the response body.
                    datastr = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]), auth, "POST", contentType, timeOut, ref httpResult, VIETTEL_SERVICE_VERSION.V1);
                    Console.WriteLine("result " + datastr);

                    string curSeriNo;
                    string action_U_I;
                    long RecordID_U_I;
                    bool isError;
                    string action_U_I1;

                    // Text containing ERR: or error: counts as a transport failure before any JSON
                    // parsing. The other create variants test different markers.
                    if (datastr.Contains("ERR:") || datastr.Contains("error:"))
                    {
                        string httpCode = "false";
                        ercode = 11;
                        string invSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;
                        curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        Ustatus = 3;
                        Console.WriteLine("transactionUuid " + curBatch);
                        // Status 3, the series and the template are written to every ET = 3 row of
                        // the padded batch.
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + invSeri + "', i17 = '" + curSeriNo + "' Where B In (" + curBatch + ") And ET = 3";

                        action_U_I = "U";
                        RecordID_U_I = 0;
                        isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);

                        }
                        // Quotes in the response are doubled before the text goes into the N''
                        // remark literal.
                        chid_trackid = "Insert Into BNT.EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr;
                    }
                    // A body without those markers must parse as a Response. Non-JSON text throws
                    // here, and an empty or JSON null body yields null, so reading errorCode then
                    // throws. Either way the public caller reports ercode 99.
                    EinvResult = JsonConvert.DeserializeObject<Response>(datastr);
                    // datastr is cleared so that the result string is rebuilt from the parsed
                    // reply, not from the raw body.
                    datastr = "";
                    // This call sets ercode from the reply's errorCode before the branches below
                    // test it. The composed text only goes to the console.
                    ress = jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + this.CheckError(EinvResult.errorCode, ref ercode);

                    Console.WriteLine("resultEX " + ress);

                    string curEinvDate = curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate;
                    string curInvNote = curInvoiceInfo.generalInvoiceInfo.invoiceNote;
                    curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                    string curEinvSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;

                    // currentDate comes from localsetting.AyDate passed through DateParse, and is
                    // written into i5 on success.
                    string currentDateLog = localsetting.AyDate();

                    long currentDate = localsetting.DateParse(ref currentDateLog);

                    string InvNumber = "";

                    // A null errorCode means success. The invoice number is invoiceNo with every
                    // occurrence of the series text removed: series AB and invoiceNo AB123 give
                    // 123.
                    if (EinvResult.errorCode == null) // tạo hóa đơn thành công
                    {

                        string httpCode = "true";
                        InvNumber = EinvResult.result.invoiceNo.Replace(curInvoiceInfo.generalInvoiceInfo.invoiceSeries, "");
                        Console.WriteLine("InvNumber " + InvNumber);
                        Console.WriteLine("invoiceSeries " + curInvoiceInfo.generalInvoiceInfo.invoiceSeries);
                        string reservationCode = EinvResult.result.reservationCode;
                        int paymethod = 0;
                        // Maps the payment text TM, CK, TM/CK, PHIEU and KHAC to 1, 2, 3, 4 and 9,
                        // and anything else to 0.
                        switch (curInvoiceInfo.payments[0].paymentMethodName)
                        {
                            case "TM":
                                paymethod = 1;
                                break;
                            case "CK":
                                paymethod = 2;
                                break;
                            case "TM/CK":
                                paymethod = 3;
                                break;
                            case "PHIEU":
                                paymethod = 4;
                                break;
                            case "KHAC":
                                paymethod = 9;
                                break;
                            default:
                                paymethod = 0;
                                break;
                        }

                        // Status 0, together with the note, current date, series, number, template
                        // and reservation code, is written to every ET = 3 row of the batch.
                        Ustatus = 0;
                        chid_trackid = "Update " + TrTab + " Set U4 = " + Ustatus.ToString() + ", i2 =" + curInvNote + ", i5 =" + currentDate.ToString() + ", i11 ='" + curEinvSeri + "', i12 ='" + InvNumber + "', i17 ='" + curSeriNo + "', i19 = '" + reservationCode + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";

                        // Example: reservation code R and number 123 give R||123||||true||0||
                        // followed by CheckError's success text.
                        datastr = datastr + reservationCode + "||" + InvNumber + "||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);

                        EinvResult.errorCode = "OK";
                    }
                    else // tạo thất bại
                    {
                        string httpCode = "false";
                        // Codes 4 and 5 come from the two issue-date errors in CheckError. For
                        // them U4 goes back to -100 and Ustatus keeps its initial -100 in the log,
                        // instead of the status 3 used for every other failure.
                        if (ercode == 4 || ercode == 5) // ngay hoa don khong hop le de lai
                        {
                            chid_trackid = "Update " + TrTab + " Set U4 = -100 Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";
                            datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);
                        }
                        else
                        {
                            Ustatus = 3;
                            EinvResult.result = new Result();
                            chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + curEinvSeri + "', i17 = '" + curSeriNo + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";
                            datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);
                        }

                    }
                    // Both outcomes share this tail: the chosen UPDATE, then the log insert
                    // carrying the number (empty on failure) and the same result string the caller
                    // receives as its remark.
                    action_U_I = "U";
                    RecordID_U_I = 0;
                    isError = true;
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                    }
                    chid_trackid = "Insert Into BNT.EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + InvNumber + "'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                }
            }
            else
            {
                throw new Exception("Chứng từ không tồn tại");
            }
            
            return datastr;
        }

        // tạo một hóa đơn và update
        private string CreateInvoiceViettelWithInv(string sqlCommand, string TrTab, string Template, string Seri)
        {
            // Builds and posts invoices like CreateInvoiceViettelWithB: rows grouped on
            // consecutive B values, the same email check, and the same status columns, including
            // i19 for the reservation code. It differs in treating any response containing ERROR
            // as a transport failure, and in writing every log row to unqualified EINVLog. The
            // six-field result format is the same.
            string datastr = "";
            string chid_trackid = "";
            String ress = "";
            string httpResult = "";
            int Ustatus = -100;

            CreateInvoiceOutput outPutResult = new CreateInvoiceOutput();


            Model.Response EinvResult = new Response();

            CommonInvoiceInput jsonInput = new CommonInvoiceInput();
            Console.WriteLine(sqlCommand);
            long ercode = -1;
            // As in the B variant, RS stays open during grouping, and rows must be ordered by B
            // for grouping to work.
            RS.Open(sqlCommand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

            string TrID = "0";
            decimal VatPerc = 0;

            if (RS.EOF == false)
            {

                //nếu  newBatch != oldBatch sẽ tạo lại cái mới
                string oldBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                Console.WriteLine("oldBatch: " + oldBatch);


                decimal sum_refund = 0;
                decimal total_refund = 0;
                decimal taxAmount = 0;
                decimal total_amount_refund = 0;

                PaymentMethodName paymentMethod = new PaymentMethodName();
                int count = 0;
                List<ItemInfo> itemInfoList = new List<ItemInfo>();
                InvoiceInfo curInvoiceInfo = new InvoiceInfo();

                List<InvoiceInfo> invoiceInfoList = new List<InvoiceInfo>();


                while (RS.EOF == false)
                {
                    count++;
                    ItemInfo itemInfo = new ItemInfo();
                    itemInfo.lineNumber = count;
                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    itemInfo.unitPrice = Math.Round(RS.Fields["PPrice"].Value is DBNull ? 0 : (decimal)RS.Fields["PPrice"].Value, 4);
                    itemInfo.quantity = RS.Fields["PQty"].Value is DBNull ? 0 : (decimal)RS.Fields["PQty"].Value;
                    itemInfo.taxPercentage = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    itemInfo.taxAmount = RS.Fields["PVat"].Value is DBNull ? 0 : (decimal)RS.Fields["PVat"].Value;
                    itemInfo.itemTotalAmountWithoutTax = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    itemInfo.itemTotalAmountWithTax = RS.Fields["PTotal"].Value is DBNull ? 0 : (decimal)RS.Fields["PTotal"].Value;

                    total_refund = total_refund + itemInfo.itemTotalAmountWithoutTax;
                    sum_refund = sum_refund + itemInfo.itemTotalAmountWithoutTax;
                    taxAmount = taxAmount + itemInfo.taxAmount;
                    total_amount_refund = total_amount_refund + itemInfo.itemTotalAmountWithTax;
                    itemInfoList.Add(itemInfo);
                    TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();

                    // set du lieu chung
                    curInvoiceInfo.generalInvoiceInfo.templateCode = Template;

                    if (curInvoiceInfo.generalInvoiceInfo.templateCode != null && curInvoiceInfo.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        curInvoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6);
                    }
                    curInvoiceInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["B"].Value.ToString()); // Mã PBH hoặc phiếu hoàn trả
                    curInvoiceInfo.generalInvoiceInfo.invoiceSeries = Seri;
                    curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate = DateTimeStrVN(RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value);
                    curInvoiceInfo.generalInvoiceInfo.currencyCode = "VND";
                    curInvoiceInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.adjustmentType = "1";
                    curInvoiceInfo.generalInvoiceInfo.paymentStatus = true;
                    curInvoiceInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                    curInvoiceInfo.generalInvoiceInfo.userName = "";

                    curInvoiceInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    // tạm bãi bỏ do bị lỗi sai format
                    if (curInvoiceInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                        curInvoiceInfo.buyerInfo.buyerPhoneNumber = curInvoiceInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    curInvoiceInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();

                    // The email rule and the early return match the B variant, including the
                    // separate Recordset and the rejection code 1010.
                    if (curInvoiceInfo.buyerInfo.buyerEmail != "" && !Regex.IsMatch(curInvoiceInfo.buyerInfo.buyerEmail, "^(?(\")(\".+?(?<!\\\\)\"@)|(([0-9a-z]((\\.(?!\\.))|[-!#\\$%&'\\*\\+/=\\?\\^`\\{\\}\\|~\\w])*)(?<=[0-9a-z])@))(?(\\[)(\\[(\\d{1,3}\\.){3}\\d{1,3}\\])|(([0-9a-z][-0-9a-z]*[0-9a-z]*\\.)+[a-z0-9][\\-a-z0-9]{0,22}[a-z0-9]))$"))
                    {
                        Recordset pp = new Recordset();
                        pp.ActiveConnection = connect;

                        string httpCode = "false";
                        ercode = 1010;
                        datastr = "Sai định dạng Email, Vui lòng thử lại";
                        Ustatus = 3;
                        string curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + Seri + "', i17 = '" + curSeriNo + "' Where B In (" + curBatch + ") And ET = 3";

                        string action_U_I = "U";
                        long RecordID_U_I = 0;
                        bool isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref pp, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                        }
                        chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + curInvoiceInfo.generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        string action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref pp, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr;
                    }
                   
                    paymentMethod = new PaymentMethodName();
                    paymentMethod.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();


                    List<PaymentMethodName> payments = new List<PaymentMethodName>();
                    payments.Add(paymentMethod);

                    curInvoiceInfo.payments = payments;

                    VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;

                    curInvoiceInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sum_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(total_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalTaxAmount = Math.Round(taxAmount, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTax = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(curInvoiceInfo.summarizeInfo.totalAmountWithTax.ToString());

                    List<TaxBreakdowns> taxBreakdown = new List<TaxBreakdowns>();
                    TaxBreakdowns curTaxBreakdown = new TaxBreakdowns();

                    curTaxBreakdown.taxPercentage = VatPerc;
                    curTaxBreakdown.taxableAmount = sum_refund;
                    curTaxBreakdown.taxAmount = taxAmount;

                    taxBreakdown.Add(curTaxBreakdown);
                    curInvoiceInfo.taxBreakdowns = taxBreakdown;

                    //Thêm text
                    List<Metadata> metadatas = new List<Metadata>();
                    Metadata SoHD = new Metadata();
                    SoHD.invoiceCustomFieldId = 963;
                    SoHD.keyTag = "contractNo";
                    SoHD.keyLabel = "Số hợp đồng";
                    SoHD.valueType = "text";
                    SoHD.isRequired = false;
                    SoHD.isSeller = false;
                    SoHD.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                    metadatas.Add(SoHD);

                    //thêm date
                    Metadata NGAYHD = new Metadata();
                    NGAYHD.invoiceCustomFieldId = 964;
                    NGAYHD.keyTag = "contractDate";
                    NGAYHD.keyLabel = "Ngày hợp đồng";
                    NGAYHD.valueType = "text";
                    NGAYHD.isRequired = false;
                    NGAYHD.isSeller = false;
                    try
                    {
                        string a = "0";
                        if (!(RS.Fields["NGAYHD"].Value is DBNull))
                            a = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];

                        NGAYHD.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(a))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        NGAYHD.dateValue = 0;
                    }
                    metadatas.Add(NGAYHD);

                    curInvoiceInfo.metadata = metadatas;

                    Console.WriteLine("Set dữ liệu thành công");
                    RS.MoveNext();
                    if (RS.EOF == false)
                    {
                        string newBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                        Console.WriteLine("newBatch: " + newBatch);
                        if (oldBatch != newBatch)
                        {
                            curInvoiceInfo.itemInfo = itemInfoList;
                            invoiceInfoList.Add(curInvoiceInfo);
                            oldBatch = newBatch;

                            curInvoiceInfo = new InvoiceInfo();
                            sum_refund = 0;
                            total_refund = 0;
                            taxAmount = 0;
                            total_amount_refund = 0;
                            count = 0;
                            itemInfoList = new List<ItemInfo>();
                        }
                    }
                    else
                    {
                        curInvoiceInfo.itemInfo = itemInfoList;
                        invoiceInfoList.Add(curInvoiceInfo);
                    }

                }
                jsonInput.commonInvoiceInputs = invoiceInfoList;
                RS.Close();

                Console.WriteLine(JsonConvert.SerializeObject(jsonInput, Formatting.Indented));
                if (jsonInput.commonInvoiceInputs.Count > 0)
                {
                    curInvoiceInfo = jsonInput.commonInvoiceInputs[0];

                    string auth = CreateRequest.Base64Encode(user + ":" + password);
                    string contentType = "application/json";

                    Console.WriteLine("result " + JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]));

                    datastr = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]), auth, "POST", contentType, timeOut, ref httpResult, VIETTEL_SERVICE_VERSION.V1);
                    Console.WriteLine("result " + datastr);

                    string curSeriNo;
                    string action_U_I;
                    long RecordID_U_I;
                    bool isError;
                    string action_U_I1;

                    // Only the exact text ERROR marks a transport failure here. ERR: or error:
                    // without it falls through to JSON parsing, which throws on non-JSON text and
                    // ends in the caller's ercode 99 string.
                    if (datastr.Contains("ERROR") ) // loi trae ve
                    {
                        string httpCode = "false";
                        ercode = 11;
                        string invSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;
                        curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        Ustatus = 3;
                        Console.WriteLine("transactionUuid " + curBatch);
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + invSeri + "', i17 = '" + curSeriNo + "' Where B In (" + curBatch + ") And ET = 3";

                        action_U_I = "U";
                        RecordID_U_I = 0;
                        isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);

                        }
                        // Failure rows in this variant go to unqualified EINVLog, with the
                        // quote-doubled response as remark.
                        chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr;
                    }
                    EinvResult = JsonConvert.DeserializeObject<Response>(datastr);
                    datastr = "";
                    ress = jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + this.CheckError(EinvResult.errorCode, ref ercode);

                    Console.WriteLine("resultEX " + ress);

                    string curEinvDate = curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate;
                    string curInvNote = curInvoiceInfo.generalInvoiceInfo.invoiceNote;
                    curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                    string curEinvSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;

                    string currentDateLog = localsetting.AyDate();

                    long currentDate = localsetting.DateParse(ref currentDateLog);

                    string InvNumber = "";

                    if (EinvResult.errorCode == null) // tạo hóa đơn thành công
                    {

                        string httpCode = "true";
                        InvNumber = EinvResult.result.invoiceNo.Replace(curInvoiceInfo.generalInvoiceInfo.invoiceSeries, "");
                        Console.WriteLine("InvNumber " + InvNumber);
                        Console.WriteLine("invoiceSeries " + curInvoiceInfo.generalInvoiceInfo.invoiceSeries);
                        string reservationCode = EinvResult.result.reservationCode;
                        int paymethod = 0;
                        switch (curInvoiceInfo.payments[0].paymentMethodName)
                        {
                            case "TM":
                                paymethod = 1;
                                break;
                            case "CK":
                                paymethod = 2;
                                break;
                            case "TM/CK":
                                paymethod = 3;
                                break;
                            case "PHIEU":
                                paymethod = 4;
                                break;
                            case "KHAC":
                                paymethod = 9;
                                break;
                            default:
                                paymethod = 0;
                                break;
                        }

                        Ustatus = 0;
                        // Success writes the template into i17 and the reservation code into i19,
                        // the same columns as the B variant.
                        chid_trackid = "Update " + TrTab + " Set U4 = " + Ustatus.ToString() + ", i2 =" + curInvNote + ", i5 =" + currentDate.ToString() + ", i11 ='" + curEinvSeri + "', i12 ='" + InvNumber + "', i17 ='" + curSeriNo + "', i19 = '" + reservationCode + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";

                        datastr = datastr + reservationCode + "||" + InvNumber + "||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);

                        EinvResult.errorCode = "OK";
                    }
                    else // tạo thất bại
                    {
                        string httpCode = "false";
                        // Date errors 4 and 5 reset U4 to -100 here too, and every other failure
                        // sets status 3.
                        if (ercode == 4 || ercode == 5) // ngay hoa don khong hop le de lai
                        {
                            chid_trackid = "Update " + TrTab + " Set U4 = -100 Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";
                            datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);
                        }
                        else
                        {
                            Ustatus = 3;
                            EinvResult.result = new Result();
                            chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + curEinvSeri + "', i17 = '" + curSeriNo + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";
                            datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);
                        }

                    }
                    action_U_I = "U";
                    RecordID_U_I = 0;
                    isError = true;
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                    }
                    // The shared tail logs the issued number on success and an empty invno on
                    // failure.
                    chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + InvNumber + "'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                }
            }
            else
            {
                throw new Exception("Chứng từ không tồn tại");
            }

            return datastr;
        }
        /// <summary>
        /// Groups and posts like CreateInvoiceViettelWithB, with three differences. There is no
        /// email check, so any address reaches the service. Log receives a marker, the request JSON
        /// and the serialized response. The status update writes the template into i18, stores no
        /// reservation code, and has no special case for date errors, so every failure gets status
        /// 3.
        /// </summary>
        private string CreateInvoiceViettelLog(string sqlCommand, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            string datastr = "";
            string chid_trackid = "";
            String ress = "";
            string httpResult = "";
            int Ustatus = -100;
            CreateInvoiceOutput outPutResult = new CreateInvoiceOutput();


            Model.Response EinvResult = new Response();

            CommonInvoiceInput jsonInput = new CommonInvoiceInput();

            long ercode = -1;
            // RS is opened without a local try, so an invalid statement throws straight back to
            // CreateInvoiceSQL, which formats it with ercode 99.
            RS.Open(sqlCommand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
          
            string TrID = "0";
            decimal VatPerc = 0;

            if (RS.EOF == false)
            {

                //nếu  newBatch != oldBatch sẽ tạo lại cái mới
                string oldBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                decimal sum_refund = 0;
                decimal total_refund = 0;
                decimal taxAmount = 0;
                decimal total_amount_refund = 0;
   
                PaymentMethodName paymentMethod = new PaymentMethodName();
                int count = 0;
                List<ItemInfo> itemInfoList = new List<ItemInfo>();
                InvoiceInfo curInvoiceInfo = new InvoiceInfo();

                List<InvoiceInfo> invoiceInfoList = new List<InvoiceInfo>();


                while (RS.EOF == false)
                {
                    count++;
                    ItemInfo itemInfo = new ItemInfo();
                    itemInfo.lineNumber = count;
                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    itemInfo.unitPrice = Math.Round(RS.Fields["PPrice"].Value is DBNull ? 0 : (decimal)RS.Fields["PPrice"].Value, 4);
                    itemInfo.quantity = RS.Fields["PQty"].Value is DBNull ? 0 : (decimal)RS.Fields["PQty"].Value;
                    itemInfo.taxPercentage = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    itemInfo.taxAmount = RS.Fields["PVat"].Value is DBNull ? 0 : (decimal)RS.Fields["PVat"].Value;
                    itemInfo.itemTotalAmountWithoutTax = RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value;
                    itemInfo.itemTotalAmountWithTax = RS.Fields["PTotal"].Value is DBNull ? 0 : (decimal)RS.Fields["PTotal"].Value;

                    total_refund = total_refund + itemInfo.itemTotalAmountWithoutTax;
                    sum_refund = sum_refund + itemInfo.itemTotalAmountWithoutTax;
                    taxAmount = taxAmount + itemInfo.taxAmount;
                    total_amount_refund = total_amount_refund + itemInfo.itemTotalAmountWithTax;
                    itemInfoList.Add(itemInfo);
                    TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();

                    // set du lieu chung
                    curInvoiceInfo.generalInvoiceInfo.templateCode = Template;

                    if (curInvoiceInfo.generalInvoiceInfo.templateCode != null && curInvoiceInfo.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        curInvoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6);
                    }
                    // Example: B 4711 becomes transactionUuid 0000004711, which is later used in
                    // the IN list and in the log row.
                    curInvoiceInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["B"].Value.ToString()); // Mã PBH hoặc phiếu hoàn trả
                    curInvoiceInfo.generalInvoiceInfo.invoiceSeries = Seri;
                    curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate = DateTimeStrVN(RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value);
                    curInvoiceInfo.generalInvoiceInfo.currencyCode = "VND";
                    curInvoiceInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.adjustmentType = "1";
                    curInvoiceInfo.generalInvoiceInfo.paymentStatus = true;
                    curInvoiceInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                    curInvoiceInfo.generalInvoiceInfo.userName = "";

                    curInvoiceInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    // tạm bãi bỏ do bị lỗi sai format
                    if (curInvoiceInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                        curInvoiceInfo.buyerInfo.buyerPhoneNumber = curInvoiceInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    curInvoiceInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();


                    paymentMethod = new PaymentMethodName();
                    paymentMethod.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();


                    List<PaymentMethodName> payments = new List<PaymentMethodName>();
                    payments.Add(paymentMethod);

                    curInvoiceInfo.payments = payments;


                    VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;

                    curInvoiceInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sum_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(total_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalTaxAmount = Math.Round(taxAmount, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTax = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(curInvoiceInfo.summarizeInfo.totalAmountWithTax.ToString());

                    List<TaxBreakdowns> taxBreakdown = new List<TaxBreakdowns>();
                    TaxBreakdowns curTaxBreakdown = new TaxBreakdowns();

                    curTaxBreakdown.taxPercentage = VatPerc;
                    curTaxBreakdown.taxableAmount = sum_refund;
                    curTaxBreakdown.taxAmount = taxAmount;

                    taxBreakdown.Add(curTaxBreakdown);
                    curInvoiceInfo.taxBreakdowns = taxBreakdown;

                    //Thêm text
                    List<Metadata> metadatas = new List<Metadata>();
                    Metadata SoHD = new Metadata();
                    SoHD.invoiceCustomFieldId = 963;
                    SoHD.keyTag = "contractNo";
                    SoHD.keyLabel = "Số hợp đồng";
                    SoHD.valueType = "text";
                    SoHD.isRequired = false;
                    SoHD.isSeller = false;
                    SoHD.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                    metadatas.Add(SoHD);

                    //thêm date
                    Metadata NGAYHD = new Metadata();
                    NGAYHD.invoiceCustomFieldId = 964;
                    NGAYHD.keyTag = "contractDate";
                    NGAYHD.keyLabel = "Ngày hợp đồng";
                    NGAYHD.valueType = "text";
                    NGAYHD.isRequired = false;
                    NGAYHD.isSeller = false;
                    try
                    {
                        string a = "0";
                        if (!(RS.Fields["NGAYHD"].Value is DBNull))
                            a = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];

                        NGAYHD.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(a))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        NGAYHD.dateValue = 0;
                    }
                    metadatas.Add(NGAYHD);

                    curInvoiceInfo.metadata = metadatas;

                    // Grouping works as in the other B-keyed paths: consecutive equal B values
                    // share one invoice, and a change starts the next.
                    RS.MoveNext();
                    if (RS.EOF == false)
                    {
                        string newBatch = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();

                        if (oldBatch != newBatch)
                        {
                            curInvoiceInfo.itemInfo = itemInfoList;
                            invoiceInfoList.Add(curInvoiceInfo);
                            oldBatch = newBatch;

                            curInvoiceInfo = new InvoiceInfo();
                            sum_refund = 0;
                            total_refund = 0;
                            taxAmount = 0;
                            total_amount_refund = 0;
                            count = 0;
                            itemInfoList = new List<ItemInfo>();
                        }
                    }
                    else
                    {
                        curInvoiceInfo.itemInfo = itemInfoList;
                        invoiceInfoList.Add(curInvoiceInfo);
                    }

                }
                jsonInput.commonInvoiceInputs = invoiceInfoList;
                RS.Close();

                Console.WriteLine(JsonConvert.SerializeObject(jsonInput, Formatting.Indented));
                // Log gets a fixed marker first, then the request JSON and the response. A null
                // Log throws at this point, before anything is sent.
                Log.Append("ahihihi");
                if (jsonInput.commonInvoiceInputs.Count > 0)
                {
                    curInvoiceInfo = jsonInput.commonInvoiceInputs[0];

                    string auth = CreateRequest.Base64Encode(user + ":" + password);
                    string contentType = "application/json";
                    Log.Append(JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]));
                    datastr = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]), auth, "POST", contentType, timeOut, ref httpResult, VIETTEL_SERVICE_VERSION.V1);
                    // The response is appended JSON-serialized, so it appears in Log as a quoted,
                    // escaped string.
                    Log.Append(JsonConvert.SerializeObject(datastr));
                    Console.WriteLine("result " + datastr);

                    string curSeriNo;
                    string action_U_I;
                    long RecordID_U_I;
                    bool isError;
                    string action_U_I1;

                    // The case-sensitive ERR test matches both ERR: and ERROR, but not lower-case
                    // error:.
                    if (datastr.Contains("ERR"))
                    {
                      
                        string httpCode = "false";
                        ercode = 11;
                        string invSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;
                        curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        Ustatus = 3;
                        Console.WriteLine("transactionUuid " + curBatch);
                        // Failure writes status 3, the series, and the template into i18 rather
                        // than i17.
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + invSeri + "', i18 = '" + curSeriNo + "' Where B In (" + curBatch + ") And ET = 3";

                        action_U_I = "U";
                        RecordID_U_I = 0;
                        isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);

                        }
                        // Failure rows go to unqualified EINVLog, with invno set to the text null.
                        chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr;
                    }
                    EinvResult = JsonConvert.DeserializeObject<Response>(datastr);
                    datastr = "";
                    ress = jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + this.CheckError(EinvResult.errorCode, ref ercode);

                    Console.WriteLine("resultEX " + ress);

                    string curEinvDate = curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate;
                    string curInvNote = curInvoiceInfo.generalInvoiceInfo.invoiceNote;
                    curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                    string curEinvSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;

                    string currentDateLog = localsetting.AyDate();

                    long currentDate = localsetting.DateParse(ref currentDateLog);

                    string InvNumber = "";

                    if (EinvResult.errorCode == null) // tạo hóa đơn thành công
                    {

                        string httpCode = "true";
                        InvNumber = EinvResult.result.invoiceNo.Replace(curInvoiceInfo.generalInvoiceInfo.invoiceSeries, "");
                        Console.WriteLine("InvNumber " + InvNumber);
                        Console.WriteLine("invoiceSeries " + curInvoiceInfo.generalInvoiceInfo.invoiceSeries);
                        string reservationCode = EinvResult.result.reservationCode;
                        int paymethod = 0;
                        switch (curInvoiceInfo.payments[0].paymentMethodName)
                        {
                            case "TM":
                                paymethod = 1;
                                break;
                            case "CK":
                                paymethod = 2;
                                break;
                            case "TM/CK":
                                paymethod = 3;
                                break;
                            case "PHIEU":
                                paymethod = 4;
                                break;
                            case "KHAC":
                                paymethod = 9;
                                break;
                            default:
                                paymethod = 0;
                                break;
                        }

                        Ustatus = 0;
                        // Success stores the number and the template (i18) but no reservation
                        // code. The code is still returned as the first field of the result.
                        chid_trackid = "Update " + TrTab + " Set U4 = " + Ustatus.ToString() + ", i2 =" + curInvNote + ", i5 =" + currentDate.ToString() + ", i11 ='" + curEinvSeri + "', i12 ='" + InvNumber + "', i18 ='" + curSeriNo + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";

                        datastr = datastr + reservationCode + "||" + InvNumber + "||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);

                        EinvResult.errorCode = "OK";
                    }
                    else // tạo thất bại
                    {
                        string httpCode = "false";
                        Ustatus = 3;
                        EinvResult.result = new Result();
                        // Every non-null errorCode, including the two date errors, sets status 3
                        // in this variant.
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + curEinvSeri + "', i18 = '" + curSeriNo + "' Where B In (" + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + ") And ET = 3";
                        datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode);
                    }
                    action_U_I = "U";
                    RecordID_U_I = 0;
                    isError = true;
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                    }
                    // The log row records the issued number on success and an empty invno on
                    // failure.
                    chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + InvNumber + "'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                }
            }
            else
            {
                throw new Exception("Chứng từ không tồn tại");
            }

            return datastr;
        }

        /// <summary>
        /// Left-pads the text with zeros to ten characters: 12345 becomes 0000012345. Text of ten
        /// or more characters is returned unchanged, since indexMax is then zero or negative. A
        /// null argument throws on Length.
        /// </summary>
        private string GenerateUUID(string batch)
        {
            int indexMax = 10 - batch.Length;

            for (int i = 0; i < indexMax; i++)
            {
                batch = "0" + batch;
            }

            return batch;
        }

        /// <summary>
        /// Translates a service error code into a message, and sets a numeric ercode through ref.
        /// Callers test that ercode (4, 5 and 20) or write it into EINVLog. Null and SUCCESS both
        /// mean success with 0. Several numeric service codes keep their own number as ercode,
        /// others map to small codes. Any unlisted code is returned as the message with ercode
        /// 9999.
        /// </summary>
        private string CheckError(string err, ref long ercode)
        {
            
            string senderr = string.Empty;
            switch (err)
            {
                // Null is handled together with SUCCESS because the create, print and cancel paths
                // in this class treat a null errorCode as success.
                case null:
                case "SUCCESS":
                    senderr = "Thành công! "; ercode = 0; break;
                case "DONOT_HAVE_PERMISSION":
                    senderr = "Tài khoản đăng nhập sai hoặc không có quyền! "; ercode = 1; break;
                case "TEMPLATE_NOT_FOUND":
                    senderr = "Mẫu hóa đơn không đúng! "; ercode = 2; break;
                case "OUT_OF_INVOICE_NO":
                    senderr = "Hết số hóa đơn, chuyển sang seri hóa đơn dự phòng! "; ercode = 3; break;
                case "INVOICE_ISSUED_DATE_OVER_CURRENT_TIME":
                    senderr = "Ngày lập hóa đơn không được vượt quá ngày hiện tại! "; ercode = 4; break;
                case "INVOICE_ISSUED_DATE_INVALID":
                    senderr = "Ngày lập hóa đơn không hợp lệ! "; ercode = 5; break;
                case "PAYMENT_TYPE_NAME_NULL":
                    senderr = "Loại thanh toán không được để trống! "; ercode = 6; break;
                case "SUM_OF_TOTAL_LINE_AMOUNT_WITHOUT_TAX_NULL":
                    senderr = "Tổng tiền trước thuế không được bỏ trống! "; ercode = 7; break;
                case "TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL":
                    senderr = "Tổng tiền sau thuế bằng chữ không được để trống! "; ercode = 8; break;
                case "TOTAL_AMOUNT_WITHOUT_TAX_NULL":
                    senderr = "Tổng tiền sau thuế không được để trống! "; ercode = 9; break;
                case "TOTAL_TAX_AMOUNT_NULL":
                    senderr = "Tổng tiền thuế không được để trống! "; ercode = 10; break;
                case "NO_RECORD_FOUND":
                    senderr = "Không tìm thấy hóa đơn điện tử trên EInvoice! "; ercode = 20; break;
                case "1002":
                    senderr = "Mã số thuế không hợp lệ! "; ercode = 21; break;
                case "0001":
                    senderr = "Số hóa đơn không được bỏ trống! "; ercode = 22; break;
                case "0002":
                    senderr = "Số hóa đơn không hợp lệ! "; ercode = 23; break;
                case "0003":
                    senderr = "Không có thông tin loại tiền tệ của hóa đơn trong bản tin lập hóa đơn! "; ercode = 24; break;
                case "1520":
                    senderr = "Mã số thuế của chi nhánh không hợp lệ! "; ercode = 25; break;
                case "0060":
                    senderr = "Ngày phát hành không hợp lệ! "; ercode = 26; break;
                case "0500":
                    senderr = "Có lỗi xảy ra với server! "; ercode = 500; break;
                case "0422":
                    senderr = "Dữ liệu không thể xử lý! "; ercode = 422; break;
                case "0400":
                    senderr = "Dữ liệu đầu vào sai! "; ercode = 400; break;
                case "0503":
                    senderr = "Dịch vụ gián đoạn! "; ercode = 503; break;
                case "0405":
                    senderr = "Định dạng ngày lập hóa đơn không hợp lệ! "; ercode = 405; break;
                case "PASSWORD_NOT_FOUND":
                    senderr = "Tên đăng nhập hoặc mật khẩu sai! "; ercode = 600; break;
                case "1513":
                    senderr = "Mã mẫu hóa đơn không hợp lệ! "; ercode = 1513; break;
                case "1516":
                    senderr = "Dải hóa đơn không tồn tại! "; ercode = 1516; break;
                case "1066":
                    senderr = "Mã số thuế không hoạt động! "; ercode = 1066; break;
                case "BUYER_PHONE_NUMBER_INVALID":
                     senderr = "Số điện thoại người mua không hợp lệ!"; ercode = 1067; break;
                case "INVOICE_INVALID":
                    senderr = "INVOICE_INVALID!"; ercode = 1068; break;
                case "TRANSACTION_IS_BEING_PROCESSED":
                    senderr = "Máy chủ Viettel đang bảo trì nâng cấp hệ thống. Vui lòng thử lại sau!"; ercode = 1069; break;
                // The service's 1010 and BUYER_EMAIL_INVALID share ercode 1010 with the local
                // email rejection in the create methods.
                case "1010":
                case "BUYER_EMAIL_INVALID":
                    senderr = "Địa chỉ email không hợp lệ!"; ercode = 1010; break;
                default:
                    // Example: an unlisted code XYZ returns XYZ itself, with ercode 9999.
                    senderr = err; ercode = 9999; break;
                    
            }

            return senderr;

        }

        /// <summary>
        /// Requests the PDF rendering of an issued invoice by tax code, invoice number, template
        /// and transaction id. Success returns 00|| followed by the reply's fileToBytes text;
        /// failure returns 01|| followed by a message. Request and parsing errors produce the same
        /// 01 form, so this method returns a string rather than throwing.
        /// </summary>
        public string  RepresentationFile(string invoiceNo, string templateCode,string batch) {

            long  ercode = -1;
            string httpCode = "";
            string responText = "";
            string dataToByes = "";

            string auth = CreateRequest.Base64Encode(user + ":" + password);
            string contentType = "application/json";

            try
            {
                // tao request

                RepresentationFile resInfo = new RepresentationFile();
                resInfo.supplierTaxCode = this.taxCode;
                resInfo.invoiceNo = invoiceNo;
                resInfo.templateCode = templateCode;
                // batch is sent exactly as given, without the GenerateUUID padding applied when
                // invoices are created.
                resInfo.transactionUuid = batch;

                resInfo.fileType = "PDF";
               
                string senddata = JsonConvert.SerializeObject(resInfo);

                httpCode = CreateRequest.webRequest(endPointRepresentationFile, senddata,auth, "POST", contentType, timeOut, ref responText, VIETTEL_SERVICE_VERSION.V1);

                // An empty or JSON null reply deserializes to null. Reading errorCode then throws,
                // and the catch returns the 01 form.
                Model.Response EinvResult = JsonConvert.DeserializeObject<Response>(httpCode);
                responText = CheckError(EinvResult.errorCode, ref ercode);
                if(EinvResult.errorCode == null)
                {
                    dataToByes = "00" + "||" + EinvResult.fileToBytes;
                }
                else
                {
                    // The failure text carries the raw errorCode, not CheckError's translated
                    // message.
                    dataToByes = "01" + "||" + "In hóa đơn lỗi: " + EinvResult.errorCode;
                }

            }catch (Exception ex)
            {
                dataToByes = dataToByes = "01" + "||" + "In hóa đơn lỗi: " + ex.Message;
            
            }
            
            return dataToByes;
        }
        /// <summary>
        /// Cancels the invoices of a comma-separated list of batch numbers, one token at a time,
        /// and returns one ercode||message&lt;/br&gt; segment per token. For each token it reads
        /// the latest eligible T_HIST row, confirms the invoice remotely by transaction id, then
        /// posts a form-encoded cancel. The outcome is written to U4 and to EINVLog with Op 'D'. An
        /// exception for one token becomes that token's message, and the loop continues.
        /// </summary>
        public string CancelInvoice(string delBatch, string ReferenceDesc)
        {
            long ercode = -1;
            String ress = "";
            string senddata = "";
            string httpResult = "";
            string httpSend = "";
            string chid_trackid = "";
            // Split keeps empty tokens, so a trailing comma yields an empty token. long.Parse
            // rejects it, and that token gets an error segment.
            string[] tokens = delBatch.Split(',');

            foreach (string _transactionUuid in tokens)
            {
                string Log = "";
                try { 

                // Parsing normalises the token for SQL (0012 becomes 12) and rejects non-numeric
                // text before any query runs. The transaction id sent later is built from the raw
                // token instead.
                string batchNo = long.Parse(_transactionUuid, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                // The inner query finds the highest SysV for the batch, and the join keeps the row
                // carrying that version. The outer filters then require ET 3, U4 of -3, 0 or 3
                // (null counts as -1 and is excluded), Fin 1 and a non-null i14. If the latest
                // version fails them, nothing is returned, even when older versions would pass.
                string SQL = @"Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T_HIST TR
                                                Inner Join (select B, max(sysV)sysv from T_Hist where B = " + batchNo + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where ET = 3 And Coalesce(U4,-1) in (-3,0,3) And Fin = 1 And i14 is not null And TR.B =" + batchNo + "";
                Console.WriteLine(SQL);
                RS.Open(SQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                string TrID = "0";
                string ea = "";
                string invSeri = "";
                string invNumber = "";
                string invdate = "";
                string issuedate = "";
                string TrType = "";
                
                // These ref variables are shared by every SQLExec call in the iteration.
                // action_U_I1 names T_HIST for the status updates, and is switched to EINVLog for
                // the log insert.
                string action_U_I = "U";
                long RecordID_U_I = 0;
                bool isError = true;
                string action_U_I1 = "T_HIST";
          

                    // Only the first returned row is used.
                    if (RS.EOF == false)
                {
                    TrType = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                    invSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                    invSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                    invNumber = RS.Fields["InvNumber"].Value is DBNull ? "" : RS.Fields["InvNumber"].Value.ToString();
                    // The remote invoice number is the series followed by the number: series AB
                    // and number 123 give AB123.
                    ea = invSeri + invNumber;
                    // Both dates come from column D. DateStrVN must produce d/M/yyyy text for
                    // ViettelDateTime; any other shape makes ParseExact throw, and this token ends
                    // in the catch.
                    invdate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString()));
                    issuedate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["IssueDate"].Value is DBNull ? "" : RS.Fields["IssueDate"].Value.ToString()));

                    // Search and cancel use form encoding, unlike the JSON bodies sent by the
                    // create, list and print calls.
                    string contentType = "application/x-www-form-urlencoded";
                    string auth = CreateRequest.Base64Encode(user+":"+password);


                        string s_transactionUuid = "";
                        // Tokens of 3 to 9 characters are padded to ten, which gives the same
                        // result as GenerateUUID for those lengths. Tokens of 1 or 2 characters,
                        // and of ten or more, are sent unchanged. Example: 12345 becomes
                        // 0000012345.
                        if (_transactionUuid.Length == 3)
                            s_transactionUuid = "0000000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 4)
                            s_transactionUuid = "000000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 5)
                            s_transactionUuid = "00000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 6)
                            s_transactionUuid = "0000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 7)
                            s_transactionUuid = "000" + _transactionUuid;
                        else if (_transactionUuid.Length == 8)
                            s_transactionUuid = "00" + _transactionUuid;
                        else if (_transactionUuid.Length == 9)
                            s_transactionUuid = "0" + _transactionUuid;
                        else 
                            s_transactionUuid = _transactionUuid;
                    Console.WriteLine(s_transactionUuid);

                    // Values are URL-encoded because the body is form-encoded.
                    httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                               + "&transactionUuid=" + HttpUtility.UrlEncode(s_transactionUuid);

                    // ress receives the method's ref output and is later overwritten by
                    // CheckError's message.
                    httpResult = CreateRequest.webRequest(searchInvoiceByTransactionUuid, httpSend,auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                    Console.WriteLine("Resultbytransactionid " +httpResult);
                    ResponseSearchbytransactionUid resultSearchInvoicebytransactionid = new ResponseSearchbytransactionUid();
                    try
                        {
                            // A reply that cannot be parsed marks the row U4 = -3 and throws. RS
                            // is closed first because the throw skips the normal close further
                            // down, and no EINVLog row is written for this token.
                            resultSearchInvoicebytransactionid = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(httpResult);
                            // A JSON null reply deserializes to null. Reading description then
                            // throws, and that is handled like any other parse failure.
                            Console.WriteLine(resultSearchInvoicebytransactionid + "_" + resultSearchInvoicebytransactionid.description);
                        }
                        catch (Exception ex)
                        {
                            RS.Close();
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                            throw new Exception("Không giải mã được kết quả EINV trả về transactionid ! (kiểm tra lại input request) ");
                        }

                    // A null errorCode from the search means the invoice was found, so the cancel
                    // is attempted. ERROR marks the row -3. Any other code counts as not found
                    // remotely.
                    if (resultSearchInvoicebytransactionid.errorCode == null)
                    {
                        // The cancel carries the invoice number, both dates as yyyyMMddHHmmss, and
                        // the caller's description prefixed with Desc:.
                        httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                               + "&invoiceNo=" + HttpUtility.UrlEncode(ea)
                               + "&strIssueDate=" + HttpUtility.UrlEncode(issuedate)
                               + "&additionalReferenceDesc=" + HttpUtility.UrlEncode("Desc: " + ReferenceDesc)
                               + "&additionalReferenceDate=" + HttpUtility.UrlEncode(invdate);

                        httpResult = CreateRequest.webRequest(endPointCancel, httpSend,auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                        Console.WriteLine("httpResult " + httpResult);
                        Model.Response cancelResult = new Response();

                        try
                        {

                            // A cancel reply that is not JSON marks U4 = -3 and throws, again
                            // skipping the EINVLog insert for this token.
                            cancelResult = JsonConvert.DeserializeObject<Response>(httpResult);

                            Console.WriteLine(cancelResult);
                        }
                        catch (Exception ex)
                        {
                            RS.Close();
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                            throw new Exception("Không giải mã được kết quả EINV trả về! (kiểm tra lại input request) ");
                        }

                        // CheckError sets ercode. Success writes U4 0, ercode 20 (no record found
                        // remotely) writes U4 null, and any other failure writes -3.
                        ress = CheckError(cancelResult.errorCode, ref ercode);
                        if (cancelResult.errorCode == null) //Xóa thành công
                        {
                            ercode = 0;
                            Log = TrType + ": Hủy hóa đơn điện tử " + ea + " thành công. ";
                            string currentDateLog = BOSL.localsetting.AyDate();
                            long currentDate = BOSL.localsetting.DateParse(ref currentDateLog);
                            // A U4 of 0 keeps the row inside the cancel query's filter (-3, 0, 3).
                            chid_trackid = "Update T_HIST Set U4 = 0  Where I In (" + TrID + ") And ET = 3";
                        }
                        else // xóa thất bại
                        {
                            Log = TrType + ": Hủy hóa đơn điện tử lỗi: " + ress +  cancelResult.errorCode;
                            if(ercode == 20)
                            {
                                chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                            }
                            else
                                chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                        }
                        
                    }
                    else if(resultSearchInvoicebytransactionid.errorCode == "ERROR")
                    {
                        // The log text is the search's errorCode and description joined by an
                        // underscore.
                        Log = resultSearchInvoicebytransactionid.errorCode +"_"+ resultSearchInvoicebytransactionid.description;
                        chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                    }
                        else
                    {
                        // Any other search code is treated as no remote invoice: ercode 0 and U4
                        // null. A null U4 counts as -1 in the query above, so the row no longer
                        // qualifies for cancelling.
                        ercode = 0;
                        Log = TrType +": không tìm thấy hóa đơn trên EINV" + resultSearchInvoicebytransactionid.errorCode + "_" + resultSearchInvoicebytransactionid.description;
                        chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                    }

                }
                else
                {
                    
                    // No eligible history row gives ercode 99 and U4 null. TrID is still 0 here,
                    // so the UPDATE targets I In (0).
                    ercode = 99;
                    Log = "Lỗi hủy: Không tìm thấy chứng từ cần hủy Trong Zaltalio!  " + SQL ;
                        chid_trackid = "Update T_HIST Set U4 = Null Where I In (" + TrID + ") And ET = 3";
                }
                    // RS is closed here, ahead of the SQLExec calls that are handed the same
                    // Recordset.
                    RS.Close();
                    if (chid_trackid != "")
                    {
                        // Every branch that reaches this point has set chid_trackid, so the status
                        // UPDATE always runs.
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                    }
               
                
                // The log insert runs for every token that gets this far, whatever the outcome. It
                // uses the normalised batchNo and the quote-doubled message.
                string chid_trackid1 = "Insert Into EINVLog(B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                            + " Values(" + batchNo +"," + ercode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ",N'" + Log.Replace("'", "''") + "', 2," + this.COMPANY + "," + this.POS + ",'D'," + this.U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
               action_U_I = "I";
                RecordID_U_I = 0;
                isError = true;
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid1, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);

            
                }
                catch (Exception ex)
                {
                    // A failure before the log insert, such as a bad token or an unparsable date,
                    // writes no EINVLog row. Only the returned segment records it.
                    Log = "Hủy hóa đơn điện tử lỗi: " + ex.Message;
                }
                // Segments are appended in token order, each ended by </br>.
                senddata = senddata + ercode.ToString() + "||" + Log + "</br>";
            }
            return senddata;
        }


        /// <summary>
        /// Runs the same per-token cancel flow as CancelInvoice, with the same query, padding,
        /// status values and result segments. In addition, each search body and raw search reply is
        /// appended to Sb. The search-error and not-found messages are shorter, and a null Log is
        /// replaced by an empty string before its quotes are doubled.
        /// </summary>
        public string CancelInvoiceLog(string delBatch, string ReferenceDesc, StringBuilder Sb)
        {
            long ercode = -1;
            String ress = "";
            string senddata = "";
            string httpResult = "";
            string httpSend = "";
            string chid_trackid = "";
            string[] tokens = delBatch.Split(',');

            foreach (string _transactionUuid in tokens)
            {
                string Log = "";
                try
                {

                    string batchNo = long.Parse(_transactionUuid, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                    string SQL = @"Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T_HIST TR
                                                Inner Join (select B, max(sysV)sysv from T_Hist where B = " + batchNo + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where ET = 3 And Coalesce(U4,-1) in (-3,0,3) And Fin = 1 And i14 is not null And TR.B =" + batchNo + "";
                    Console.WriteLine(SQL);
                    // Query and row selection are identical to CancelInvoice.
                    RS.Open(SQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    string TrID = "0";
                    string ea = "";
                    string invSeri = "";
                    string invNumber = "";
                    string invdate = "";
                    string issuedate = "";
                    string TrType = "";
            


                    string action_U_I = "U";
                    long RecordID_U_I = 0;
                    bool isError = true;
                    string action_U_I1 = "T_HIST";
                    if (RS.EOF == false)
                    {
                        TrType = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                        invSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                        invSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                        invNumber = RS.Fields["InvNumber"].Value is DBNull ? "" : RS.Fields["InvNumber"].Value.ToString();
                        ea = invSeri + invNumber;
                        invdate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString()));
                        issuedate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["IssueDate"].Value is DBNull ? "" : RS.Fields["IssueDate"].Value.ToString()));

                        string contentType = "application/x-www-form-urlencoded";
                        string auth = CreateRequest.Base64Encode(user + ":" + password);


                        string s_transactionUuid = "";
                        // The raw token is padded for lengths 3 to 9, as in CancelInvoice.
                        if (_transactionUuid.Length == 3)
                            s_transactionUuid = "0000000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 4)
                            s_transactionUuid = "000000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 5)
                            s_transactionUuid = "00000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 6)
                            s_transactionUuid = "0000" + _transactionUuid;
                        else
                        if (_transactionUuid.Length == 7)
                            s_transactionUuid = "000" + _transactionUuid;
                        else if (_transactionUuid.Length == 8)
                            s_transactionUuid = "00" + _transactionUuid;
                        else if (_transactionUuid.Length == 9)
                            s_transactionUuid = "0" + _transactionUuid;
                        else
                            s_transactionUuid = _transactionUuid;
                        Console.WriteLine(s_transactionUuid);

                        httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                                   + "&transactionUuid=" + HttpUtility.UrlEncode(s_transactionUuid);

                        // Sb receives the search's form body and raw reply, but not the cancel
                        // request or the cancel reply.
                        Sb.Append("\n"+ httpSend);
                        httpResult = CreateRequest.webRequest(searchInvoiceByTransactionUuid, httpSend, auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                        Console.WriteLine("Resultbytransactionid " + httpResult);
                        ResponseSearchbytransactionUid resultSearchInvoicebytransactionid = new ResponseSearchbytransactionUid();
                        // The raw reply is appended before parsing, so it is in Sb even when
                        // parsing fails.
                        Sb.Append(httpResult);
                        try
                        {
                            resultSearchInvoicebytransactionid = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(httpResult);
                            Console.WriteLine(resultSearchInvoicebytransactionid + "_" + resultSearchInvoicebytransactionid.description);
                        }
                        catch (Exception ex)
                        {
                            RS.Close();
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                            throw new Exception("Không giải mã được kết quả EINV trả về transactionid ! (kiểm tra lại input request) ");
                        }

                        if (resultSearchInvoicebytransactionid.errorCode == null)
                        {
                            httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                                   + "&invoiceNo=" + HttpUtility.UrlEncode(ea)
                                   + "&strIssueDate=" + HttpUtility.UrlEncode(issuedate)
                                   + "&additionalReferenceDesc=" + HttpUtility.UrlEncode("Desc: " + ReferenceDesc)
                                   + "&additionalReferenceDate=" + HttpUtility.UrlEncode(invdate);

                            httpResult = CreateRequest.webRequest(endPointCancel, httpSend, auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                            Console.WriteLine("httpResult " + httpResult);
                            Model.Response cancelResult = new Response();

                            try
                            {

                                cancelResult = JsonConvert.DeserializeObject<Response>(httpResult);

                                Console.WriteLine(cancelResult);
                            }
                            catch (Exception ex)
                            {
                                RS.Close();
                                chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                                databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                                throw new Exception("Không giải mã được kết quả EINV trả về! (kiểm tra lại input request) ");
                            }

                            ress = CheckError(cancelResult.errorCode, ref ercode);
                            if (cancelResult.errorCode == null) //Xóa thành công
                            {
                                ercode = 0;
                                Log = TrType + ": Hủy hóa đơn điện tử " + ea + " thành công. ";
                                string currentDateLog = BOSL.localsetting.AyDate();
                                long currentDate = BOSL.localsetting.DateParse(ref currentDateLog);
                                chid_trackid = "Update T_HIST Set U4 = 0  Where I In (" + TrID + ") And ET = 3";
                            }
                            else // xóa thất bại
                            {
                                Log = TrType + ": Hủy hóa đơn điện tử lỗi: " + ress + cancelResult.errorCode;
                                if (ercode == 20)
                                {
                                    chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                                }
                                else
                                    chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            }

                        }
                        else if (resultSearchInvoicebytransactionid.errorCode == "ERROR")
                        {
                            // Only the description is kept, without the errorCode prefix used in
                            // CancelInvoice.
                            Log = resultSearchInvoicebytransactionid.description;
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                        }
                        else
                        {
                            ercode = 0;
                            // This not-found message leaves out the search's errorCode and
                            // description.
                            Log = TrType + ": không tìm thấy hóa đơn trên EINV" ;
                            chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                        }

                    }
                    else
                    {

                        ercode = 99;
                        Log = "Lỗi hủy: Không tìm thấy chứng từ cần hủy Trong Zaltalio!" ;
                        chid_trackid = "Update T_HIST Set U4 = Null Where I In (" + TrID + ") And ET = 3";
                    }
                    RS.Close();
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                    }


                    string chid_trackid1 = "Insert Into EINVLog(B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                                + " Values(" + batchNo + "," + ercode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ",N'" + (Log ?? "").Replace("'", "''") + "', 2," + this.COMPANY + "," + this.POS + ",'D'," + this.U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
                    action_U_I = "I";
                    RecordID_U_I = 0;
                    isError = true;
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid1, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);


                }
                catch (Exception ex)
                {
                    Log = "Hủy hóa đơn điện tử lỗi: " + ex.Message;
                }
                senddata = senddata + ercode.ToString() + "||" + Log + "</br>";
            }
            return senddata;
        }

        /// <summary>
        /// Converts d/M/yyyy text (single-digit day and month allowed) into yyyyMMddHHmmss with the
        /// time set to 000000. The null provider makes the current culture supply the calendar, and
        /// text in any other shape throws FormatException.
        /// </summary>
        public string ViettelDateTime(string AYDate)
        {
            DateTime _AYDate = DateTime.ParseExact(AYDate, "d/M/yyyy", null);
            return (string.Format("{0:yyyyMMddHHmmss}", _AYDate));
        }

        /// <summary>
        /// Splits a count of seconds into year, month, day, hour and minute by repeated division by
        /// fixed unit sizes. It formats them as yyyy-MM-ddTHH:mm:00+07:00, so seconds are dropped
        /// and the offset is always +07:00. DBNull gives an empty string. Other values go through
        /// VB late-bound arithmetic, which accepts numeric strings as well as numbers.
        /// </summary>
        public static string DateTimeStrVN(object tmp)
        {
            if (tmp is System.DBNull) return "";
            // Conversion.Int floors each quotient. Example: 35942400 + 2×2764800 + 5×86400 +
            // 3×3600 + 7×60 gives parts 1, 2, 5, 3 and 7, which become year 1977, month 02, day
            // 05, hour 03 and minute 07.
            int x_nam = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 35942400L)));
            // The checked multiplication makes an overflow throw instead of wrapping.
            tmp = Operators.SubtractObject(tmp, checked(x_nam * 35942400L));
            int x_thang = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 2764800)));
            tmp = Operators.SubtractObject(tmp, checked(x_thang * 2764800));
            int x_ngay = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 86400)));
            tmp = Operators.SubtractObject(tmp, checked(x_ngay * 86400));
            int x_gio = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 3600)));
            tmp = Operators.SubtractObject(tmp, checked(x_gio * 3600));
            int x_phut = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 60)));
            int nam = checked(x_nam + 1976);
            // Month, day and hour get a leading zero below 10, the minute gets one through
            // Right(..., 2), and the year is not padded.
            return Conversions.ToString(nam) + "-" + ((x_thang < 10) ? ("0"+Conversions.ToString(x_thang)) : (Conversions.ToString(x_thang))) +
           "-" + ((x_ngay < 10) ? ("0" + Conversions.ToString(x_ngay)) : (Conversions.ToString(x_ngay))) + "T" + ((x_gio < 10) ? ("0" + Conversions.ToString(x_gio)) : (Conversions.ToString(x_gio))) + ":" + Strings.Right("0" + Conversions.ToString(x_phut), 2) + ":" + "00" +"+07:00";
            
         
        }

        /// <summary>
        /// Performs the same decomposition as DateTimeStrVN with plain long arithmetic, and lays
        /// the result out as yyyy/MM/dd HH:mm:00 with no offset. Null gives an empty string, while
        /// DBNull (whose text is empty) or non-numeric text throws in long.Parse.
        /// </summary>
        public static string DateTimeStr(object longDate)
        {

            //  Đổi 1976/01/01/00:00:00 = 0 )
            if (longDate == null)
                return "";
            long tmp = long.Parse(longDate.ToString());
            int nam = (int)(tmp / 35942400L);
            tmp = tmp - (nam * 35942400);

            int thang = (int)(tmp / 2764800L);
            tmp = tmp - (thang * 2764800);

            int ngay = (int)(tmp / (60 * 60 * 24));

            tmp = tmp - (ngay * 60 * 60 * 24);
            int gio = (int)(tmp / (60 * 60));
            tmp = tmp - (gio * 60 * 60);
            int phut = (int)(tmp / 60);

            nam = nam + 1976;
            // Values below 10 get a leading zero for month, day, hour and minute. Parts 1, 2, 5, 3
            // and 7 produce 1977/02/05 03:07:00.
            string mindate = nam + "/" + ((thang >= 10) ? (thang.ToString() ?? "") : ("0" + thang)) + "/" + ((ngay >= 10) ? (ngay.ToString() ?? "") : ("0" + ngay)) +
             " " + ((gio >= 10) ? (gio.ToString() ?? "") : ("0" + gio)) + ":" + ((phut >= 10) ? (phut.ToString() ?? "") : ("0" + phut)) + ":00";
            return mindate;
        }

        // ------------------ LOG-----------------------

        /*
         *  Xử lý luan create từ ID record 
         */
        public string CreateInvoiceSQLUseID(string sqlCommand, string TrType,string Inv, string TrTab, string Template, string Seri, StringBuilder Log)
        {

            // Entry point for the id-keyed create path. It has the same configuration check and
            // the same ||||||false||99|| error form as CreateInvoiceSQL, but calls
            // CreateInvoiceViettelLogUseID, whose results carry a seventh field.
            string CreateInvoiceMess = "";
            try
            {
                if (this.exception != null && this.exception != "")
                {
                    CreateInvoiceMess = this.exception;
                    throw new Exception(this.exception);
                }

                string datastr = CreateInvoiceViettelLogUseID(sqlCommand, TrTab, Template, Seri, Log);

                CreateInvoiceMess = datastr;
            }
            catch (Exception ex)
            {

                string httpCode = "false"; // der
                string ercode = "99"; //d ercode
                CreateInvoiceMess = "||||||" + httpCode + "||" + ercode + "||" + ex.Message + ex.StackTrace;
            }

            return CreateInvoiceMess;
        }

        // tạo một hóa đơn và update
        private string CreateInvoiceViettelLogUseID(string sqlCommand, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            string datastr = "";
            string chid_trackid = "";
            String ress = "";
            string httpResult = "";
            int Ustatus = -100;
            
            CreateInvoiceOutput outPutResult = new CreateInvoiceOutput();


            Model.Response EinvResult = new Response();

            CommonInvoiceInput jsonInput = new CommonInvoiceInput();

            long ercode = -1;
            RS.Open(sqlCommand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

            string TrID = "0";
            decimal VatPerc = 0;

            if (RS.EOF == false)
            {

                //nếu  newBatch != oldBatch sẽ tạo lại cái mới
                string oldBatch = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                decimal sum_refund = 0;
                decimal total_refund = 0;
                decimal taxAmount = 0;
                decimal total_amount_refund = 0;
           
                PaymentMethodName paymentMethod = new PaymentMethodName();
                int count = 0;
                List<ItemInfo> itemInfoList = new List<ItemInfo>();
                InvoiceInfo curInvoiceInfo = new InvoiceInfo();

                List<InvoiceInfo> invoiceInfoList = new List<InvoiceInfo>();


                while (RS.EOF == false)
                {
                    count++;
                    ItemInfo itemInfo = new ItemInfo();
                    itemInfo.lineNumber = count;
                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    itemInfo.unitPrice = Math.Round(RS.Fields["PPrice"].Value is DBNull ? 0 : (decimal)RS.Fields["PPrice"].Value, 4);
                    itemInfo.quantity = RS.Fields["PQty"].Value is DBNull ? 0 : (decimal)RS.Fields["PQty"].Value;
                    itemInfo.taxPercentage = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    itemInfo.taxAmount = RS.Fields["PVat"].Value is DBNull ? 0 : (decimal)RS.Fields["PVat"].Value;
                    // Only PAmount is made non-negative; PVat and PTotal keep their sign. A row
                    // with PAmount -100, PVat -10 and PTotal -110 adds 100, -10 and -110 to the
                    // three totals.
                    itemInfo.itemTotalAmountWithoutTax = Math.Abs(RS.Fields["PAmount"].Value is DBNull ? 0 : (decimal)RS.Fields["PAmount"].Value);
                    itemInfo.itemTotalAmountWithTax = RS.Fields["PTotal"].Value is DBNull ? 0 : (decimal)RS.Fields["PTotal"].Value;

                    total_refund = total_refund + itemInfo.itemTotalAmountWithoutTax;
                    sum_refund = sum_refund + itemInfo.itemTotalAmountWithoutTax;
                    taxAmount = taxAmount + itemInfo.taxAmount;
                    total_amount_refund = total_amount_refund + itemInfo.itemTotalAmountWithTax;
                    itemInfoList.Add(itemInfo);
                    TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();

                    // set du lieu chung
                    curInvoiceInfo.generalInvoiceInfo.templateCode = Template;

                    if (curInvoiceInfo.generalInvoiceInfo.templateCode != null && curInvoiceInfo.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        curInvoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6);
                    }
                    // RefKey is padded to ten characters and later compared in WHERE I = ..., so
                    // it must be numeric for that comparison to match.
                    curInvoiceInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["RefKey"].Value.ToString()); // Mã PBH hoặc phiếu hoàn trả
                    curInvoiceInfo.generalInvoiceInfo.invoiceSeries = Seri;
                    curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate = DateTimeStrVN(RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value);
                    curInvoiceInfo.generalInvoiceInfo.currencyCode = "VND";
                    curInvoiceInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.adjustmentType = "1";
                    curInvoiceInfo.generalInvoiceInfo.paymentStatus = true;
                    curInvoiceInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    curInvoiceInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                    curInvoiceInfo.generalInvoiceInfo.userName = "";

                    curInvoiceInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    curInvoiceInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    // tạm bãi bỏ do bị lỗi sai format
                    if (curInvoiceInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                        curInvoiceInfo.buyerInfo.buyerPhoneNumber = curInvoiceInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    curInvoiceInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();


                    paymentMethod = new PaymentMethodName();
                    paymentMethod.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();


                    List<PaymentMethodName> payments = new List<PaymentMethodName>();
                    payments.Add(paymentMethod);

                    curInvoiceInfo.payments = payments;


                    VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;

                    curInvoiceInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sum_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(total_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalTaxAmount = Math.Round(taxAmount, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTax = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(total_amount_refund, 0);
                    curInvoiceInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(curInvoiceInfo.summarizeInfo.totalAmountWithTax.ToString());

                    List<TaxBreakdowns> taxBreakdown = new List<TaxBreakdowns>();
                    TaxBreakdowns curTaxBreakdown = new TaxBreakdowns();

                    curTaxBreakdown.taxPercentage = VatPerc;
                    curTaxBreakdown.taxableAmount = sum_refund;
                    curTaxBreakdown.taxAmount = taxAmount;

                    taxBreakdown.Add(curTaxBreakdown);
                    curInvoiceInfo.taxBreakdowns = taxBreakdown;

                    // add metadata
                    List<Metadata> metadatas = new List<Metadata>();
                    Metadata SoHD = new Metadata();
                    SoHD.invoiceCustomFieldId = 963;
                    SoHD.keyTag = "contractNo";
                    SoHD.keyLabel = "Số hợp đồng";
                    SoHD.valueType = "text";
                    SoHD.isRequired = false;
                    SoHD.isSeller = false;
                    SoHD.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                    metadatas.Add(SoHD);

                    //thêm date
                    Metadata NGAYHD = new Metadata();
                    NGAYHD.invoiceCustomFieldId = 964;
                    NGAYHD.keyTag = "contractDate";
                    NGAYHD.keyLabel = "Ngày hợp đồng";
                    NGAYHD.valueType = "text";
                    NGAYHD.isRequired = false;
                    NGAYHD.isSeller = false;
                    try
                    {
                        string a = "0";
                        if (!(RS.Fields["NGAYHD"].Value is DBNull))
                            a = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];

                        NGAYHD.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(a))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        NGAYHD.dateValue = 0;
                    }
                    metadatas.Add(NGAYHD);

                    curInvoiceInfo.metadata = metadatas;

                    RS.MoveNext();
                    if (RS.EOF == false)
                    {
                        string newBatch = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();

                        if (oldBatch != newBatch)
                        {
                            curInvoiceInfo.itemInfo = itemInfoList;
                            invoiceInfoList.Add(curInvoiceInfo);
                            oldBatch = newBatch;

                            curInvoiceInfo = new InvoiceInfo();
                            sum_refund = 0;
                            total_refund = 0;
                            taxAmount = 0;
                            total_amount_refund = 0;
                            count = 0;
                            itemInfoList = new List<ItemInfo>();
                        }
                    }
                    else
                    {
                        curInvoiceInfo.itemInfo = itemInfoList;
                        invoiceInfoList.Add(curInvoiceInfo);
                    }

                }
                jsonInput.commonInvoiceInputs = invoiceInfoList;
                RS.Close();

                Console.WriteLine(JsonConvert.SerializeObject(jsonInput, Formatting.Indented));
                Log.Append("ahihihi");

                if (jsonInput.commonInvoiceInputs.Count > 0)
                {
                    curInvoiceInfo = jsonInput.commonInvoiceInputs[0];

                    string auth = CreateRequest.Base64Encode(user + ":" + password);
                    string contentType = "application/json";
                    Log.Append(JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]));
                    datastr = CreateRequest.webRequest(endPointPublish, JsonConvert.SerializeObject(jsonInput.commonInvoiceInputs[0]), auth, "POST", contentType, timeOut, ref httpResult, VIETTEL_SERVICE_VERSION.V1);
                    Log.Append(JsonConvert.SerializeObject(datastr));
                    Console.WriteLine("result " + datastr);

                    string curSeriNo;
                    string action_U_I;
                    long RecordID_U_I;
                    bool isError;
                    string action_U_I1;

                    if (datastr.Contains("ERR"))
                    {
                        string httpCode = "false";
                        ercode = 11;
                        string invSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;
                        curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                        string curBatch = curInvoiceInfo.generalInvoiceInfo.transactionUuid;
                        Ustatus = 3;
                        Console.WriteLine("transactionUuid " + curBatch);
                        // Failure sets status 3 and the series, and resets U5 to null. This
                        // variant writes no template code.
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + invSeri + "',U5 = null Where I = " + curBatch;

                        action_U_I = "U";
                        RecordID_U_I = 0;
                        isError = true;
                        if (chid_trackid != "")
                        {
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);

                        }
                        chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('null'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                        action_U_I1 = "EINVLog";
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                        // The trailing || gives failure results a seventh, empty field, for
                        // example ||||||false||11||text||.
                        return "||||||" + httpCode + "||" + ercode.ToString() + "||" + datastr + "||";
                    }
                    EinvResult = JsonConvert.DeserializeObject<Response>(datastr);
                    datastr = "";
                    ress = jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + this.CheckError(EinvResult.errorCode, ref ercode);

                    Console.WriteLine("resultEX " + ress);

                    string curEinvDate = curInvoiceInfo.generalInvoiceInfo.invoiceIssuedDate;
                    string curInvNote = curInvoiceInfo.generalInvoiceInfo.invoiceNote;
                    curSeriNo = curInvoiceInfo.generalInvoiceInfo.templateCode;
                    string curEinvSeri = curInvoiceInfo.generalInvoiceInfo.invoiceSeries;

                    // Takes the current value from AyDateTime through DateTimeParse, unlike the
                    // date-only pair used in the B-keyed paths, and writes it into i5 on success.
                    string currentDateLog = localsetting.AyDateTime();

                    long currentDate = localsetting.DateTimeParse(ref currentDateLog);

                    string InvNumber = "";

                    if (EinvResult.errorCode == null) // tạo hóa đơn thành công
                    {

                        string httpCode = "true";
                        InvNumber = EinvResult.result.invoiceNo.Replace(curInvoiceInfo.generalInvoiceInfo.invoiceSeries, "");
                        Console.WriteLine("InvNumber " + InvNumber);
                        Console.WriteLine("invoiceSeries " + curInvoiceInfo.generalInvoiceInfo.invoiceSeries);
                        string reservationCode = EinvResult.result.reservationCode;
                        int paymethod = 0;
                        switch (curInvoiceInfo.payments[0].paymentMethodName)
                        {
                            case "TM":
                                paymethod = 1;
                                break;
                            case "CK":
                                paymethod = 2;
                                break;
                            case "TM/CK":
                                paymethod = 3;
                                break;
                            case "PHIEU":
                                paymethod = 4;
                                break;
                            case "KHAC":
                                paymethod = 9;
                                break;
                            default:
                                paymethod = 0;
                                break;
                        }

                        Ustatus = 0;
                        chid_trackid = "Update " + TrTab + " Set U4 = " + Ustatus.ToString() + ", i2 =" + curInvNote + ", i5 =" + currentDate.ToString() + ", i11 ='" + curEinvSeri + "', i12 ='" + InvNumber + "', U5 ='" + reservationCode + "' Where I = " + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;

                        // Success repeats the reservation code as a seventh field:
                        // R||123||||true||0||text||R.
                        datastr = datastr + reservationCode + "||" + InvNumber + "||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode) + "||" + reservationCode;

                        EinvResult.errorCode = "OK";
                    }
                    else // tạo thất bại
                    {
                        string httpCode = "false";
                        Ustatus = 3;
                        EinvResult.result = new Result();
                        chid_trackid = "Update " + TrTab + " Set U4 =" + Ustatus.ToString() + ", i11 = '" + curEinvSeri + "', U5 = null Where I = " + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                        datastr = datastr + "||||||" + httpCode + "||" + ercode.ToString() + "||" + CheckError(EinvResult.errorCode, ref ercode) + "||";
                    }
                    action_U_I = "U";
                    RecordID_U_I = 0;
                    isError = true;
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TrTab, ref RecordID_U_I, ref action_U_I);
                    }
                    chid_trackid = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + InvNumber + "'," + Ustatus.ToString() + "," + jsonInput.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode.ToString() + "," + localsetting.SQLgetDate().ToString() + ",N'" + datastr.Replace("'", "''") + "',2," + this.COMPANY + "," + this.POS + ",'I'," + this.U + "," + localsetting.SQLgetDate().ToString() + ")";
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                }
            }
            else
            {
                throw new Exception("Chứng từ không tồn tại");
            }

            return datastr;
        }

        public string CancelInvoiceLogUseID(string delBatch, string ReferenceDesc, StringBuilder Sb)
        {
            long ercode = -1;
            String ress = "";
            string senddata = "";
            string httpResult = "";
            string httpSend = "";
            string chid_trackid = "";
            string[] tokens = delBatch.Split(',');

            foreach (string _transactionUuid in tokens)
            {
                string Log = "";
                try
                {

                    // batchNo still selects the history row by B; only the id sent to the service
                    // comes from I.
                    string batchNo = long.Parse(_transactionUuid, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                    string SQL = @"Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T_HIST TR
                                                Inner Join (select B, max(sysV)sysv from T_Hist where B = " + batchNo + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where ET = 3 And Coalesce(U4,-1) in (-3,0,3) And Fin = 1 And i14 is not null And TR.B =" + batchNo + "";
                    Console.WriteLine(SQL);
                    RS.Open(SQL, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    string TrID = "0";
                    string ea = "";
                    string invSeri = "";
                    string invNumber = "";
                    string invdate = "";
                    string issuedate = "";
                    string TrType = "";



                    string action_U_I = "U";
                    long RecordID_U_I = 0;
                    bool isError = true;
                    string action_U_I1 = "T_HIST";
                    if (RS.EOF == false)
                    {
                        TrType = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        TrID = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                        invSeri = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                        invNumber = RS.Fields["InvNumber"].Value is DBNull ? "" : RS.Fields["InvNumber"].Value.ToString();
                        ea = invSeri + invNumber;
                        invdate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString()));
                        issuedate = ViettelDateTime(BOSL.localsetting.DateStrVN(RS.Fields["IssueDate"].Value is DBNull ? "" : RS.Fields["IssueDate"].Value.ToString()));

                        string contentType = "application/x-www-form-urlencoded";
                        string auth = CreateRequest.Base64Encode(user + ":" + password);


                        string s_transactionUuid = "";
                        // TrID of 1 to 9 characters is padded to ten, so 42 becomes 0000000042.
                        // TrID comes from the found row, so this branch always has a real id.
                        if (TrID.Length == 1)
                            s_transactionUuid = "000000000" + TrID;
                        else if (TrID.Length == 2)
                            s_transactionUuid = "00000000" + TrID;
                        else if (TrID.Length == 3)
                            s_transactionUuid = "0000000" + TrID;
                        else
                        if (TrID.Length == 4)
                            s_transactionUuid = "000000" + TrID;
                        else
                        if (TrID.Length == 5)
                            s_transactionUuid = "00000" + TrID;
                        else
                        if (TrID.Length == 6)
                            s_transactionUuid = "0000" + TrID;
                        else
                        if (TrID.Length == 7)
                            s_transactionUuid = "000" + TrID;
                        else if(TrID.Length == 8)
                            s_transactionUuid = "00" + TrID;
                        else if (TrID.Length == 9)
                            s_transactionUuid = "0" + TrID;
                        else
                            s_transactionUuid = TrID;
                        Console.WriteLine(s_transactionUuid);

                        httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                                   + "&transactionUuid=" + HttpUtility.UrlEncode(s_transactionUuid);

                        // As in CancelInvoiceLog, Sb receives the search body and the raw reply.
                        Sb.Append("\n" + httpSend);
                        httpResult = CreateRequest.webRequest(searchInvoiceByTransactionUuid, httpSend, auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                        Console.WriteLine("Resultbytransactionid " + httpResult);
                        ResponseSearchbytransactionUid resultSearchInvoicebytransactionid = new ResponseSearchbytransactionUid();
                        Sb.Append(httpResult);
                        try
                        {
                            resultSearchInvoicebytransactionid = JsonConvert.DeserializeObject<ResponseSearchbytransactionUid>(httpResult);
                            Console.WriteLine(resultSearchInvoicebytransactionid + "_" + resultSearchInvoicebytransactionid.description);
                        }
                        catch (Exception ex)
                        {
                            RS.Close();
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                            throw new Exception("Không giải mã được kết quả EINV trả về transactionid ! (kiểm tra lại input request) ");
                        }

                        if (resultSearchInvoicebytransactionid.errorCode == null)
                        {
                            httpSend = "supplierTaxCode=" + HttpUtility.UrlEncode(taxCode)
                                   + "&invoiceNo=" + HttpUtility.UrlEncode(ea)
                                   + "&strIssueDate=" + HttpUtility.UrlEncode(issuedate)
                                   + "&additionalReferenceDesc=" + HttpUtility.UrlEncode("Desc: " + ReferenceDesc)
                                   + "&additionalReferenceDate=" + HttpUtility.UrlEncode(invdate);

                            httpResult = CreateRequest.webRequest(endPointCancel, httpSend, auth, "POST", contentType, timeOut, ref ress, VIETTEL_SERVICE_VERSION.V1);
                            Console.WriteLine("httpResult " + httpResult);
                            Model.Response cancelResult = new Response();

                            try
                            {

                                cancelResult = JsonConvert.DeserializeObject<Response>(httpResult);

                                Console.WriteLine(cancelResult);
                            }
                            catch (Exception ex)
                            {
                                RS.Close();
                                chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                                databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                                throw new Exception("Không giải mã được kết quả EINV trả về! (kiểm tra lại input request) ");
                            }

                            ress = CheckError(cancelResult.errorCode, ref ercode);
                            if (cancelResult.errorCode == null) //Xóa thành công
                            {
                                ercode = 0;
                                Log = TrType + ": Hủy hóa đơn điện tử " + ea + " thành công. ";
                                string currentDateLog = BOSL.localsetting.AyDate();
                                long currentDate = BOSL.localsetting.DateParse(ref currentDateLog);
                                chid_trackid = "Update T_HIST Set U4 = 0  Where I In (" + TrID + ") And ET = 3";
                            }
                            else // xóa thất bại
                            {
                                Log = TrType + ": Hủy hóa đơn điện tử lỗi: " + ress + cancelResult.errorCode;
                                if (ercode == 20)
                                {
                                    chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                                }
                                else
                                    chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                            }

                        }
                        else if (resultSearchInvoicebytransactionid.errorCode == "ERROR")
                        {
                            Log = resultSearchInvoicebytransactionid.errorCode + "_" + resultSearchInvoicebytransactionid.description;
                            chid_trackid = "Update T_HIST Set U4 = -3 Where I In (" + TrID + ") And ET = 3";
                        }
                        else
                        {
                            ercode = 0;
                            // This not-found message lacks the TrType prefix that the other cancel
                            // methods add.
                            Log = ": không tìm thấy hóa đơn trên EINV" + resultSearchInvoicebytransactionid.errorCode + "_" + resultSearchInvoicebytransactionid.description;
                            chid_trackid = "Update T_HIST Set U4 = null Where I In (" + TrID + ") And ET = 3";
                        }

                    }
                    else
                    {

                        ercode = 99;
                        // The not-found message ends with the full query text, so the filters can
                        // be checked from the log.
                        Log = "Lỗi hủy: Không tìm thấy chứng từ cần hủy Trong Zaltalio!  " + SQL;
                        chid_trackid = "Update T_HIST Set U4 = Null Where I In (" + TrID + ") And ET = 3";
                    }
                    RS.Close();
                    if (chid_trackid != "")
                    {
                        databasesys.SQLExec(ref RS, ref chid_trackid, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);
                    }


                    string chid_trackid1 = "Insert Into EINVLog(B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) "
                                + " Values(" + batchNo + "," + ercode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ",N'" + Log.Replace("'", "''") + "', 2," + this.COMPANY + "," + this.POS + ",'D'," + this.U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
                    action_U_I = "I";
                    RecordID_U_I = 0;
                    isError = true;
                    action_U_I1 = "EINVLog";
                    databasesys.SQLExec(ref RS, ref chid_trackid1, ref isError, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref action_U_I1, ref RecordID_U_I, ref action_U_I);


                }
                catch (Exception ex)
                {
                    Log = "Hủy hóa đơn điện tử lỗi: " + ex.Message;
                }
                senddata = senddata + ercode.ToString() + "||" + Log + "</br>";
            }
            return senddata;
        }

        // lay danh sach
        public ResponseGetListData GetListInvoiceDataControlUseID(string fromdate, string todate)
        {
            // Same request, failure handling and empty-response fallback as
            // GetListInvoiceDataControl.
            ResponseGetListData res = new ResponseGetListData();
            string httpCode = "";
            string responText = "";
            long ercode = -1;


            string auth = CreateRequest.Base64Encode(user + ":" + password);

            string contentType = "application/json";

            try
            {
                // tao request

                GetListInvoiceDataControIInfo resInfo = new GetListInvoiceDataControIInfo();
                resInfo.supplierTaxCode = this.taxCode;
                resInfo.fromDate = fromdate;
                resInfo.toDate = todate;
                Console.WriteLine(JsonConvert.SerializeObject(resInfo));

                httpCode = CreateRequest.webRequest(endPointGetListInvoiceDataControl, JsonConvert.SerializeObject(resInfo), auth, "POST", contentType, timeOut, ref responText, VIETTEL_SERVICE_VERSION.V1);

                if (httpCode.Contains("ERR"))
                {
                    ercode = 1;
                    return res;
                }

                res = JsonConvert.DeserializeObject<ResponseGetListData>(httpCode);

                CheckError(res.errorCode, ref ercode);

                if (res.errorCode == "SUCCESS")
                {
                    return res;
                }

                return res;
            }
            catch (Exception ex)
            {
                return res;
            }

        }
        // lay du lieu tra ve
        public List<DataDSInfo> GetZaltalioDataUseID(string szsql, string fromdate, string todate)
        {

            // Same mapping and cleanup as GetZaltalioData, plus the ID column, which the query
            // must also return.
            List<DataDSInfo> res = new List<DataDSInfo>();
            Console.WriteLine(res.Count);
            RS.Open(szsql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
            try
            {
                while (RS.EOF == false)
                {
                    DataDSInfo dataInfo = new DataDSInfo();
                    dataInfo.id = RS.Fields["ID"].Value is DBNull ? "" : RS.Fields["ID"].Value.ToString();
                    dataInfo.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    dataInfo.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    dataInfo.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    dataInfo.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    dataInfo.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    dataInfo.g_S = RS.Fields["G_S"].Value is DBNull ? 0 : long.Parse(RS.Fields["G_S"].Value.ToString());
                    dataInfo.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    res.Add(dataInfo);
                    RS.MoveNext();
                }
                RS.Close();
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                if (RS.State != 0) RS.Close();
                throw;
            }
            return res;
        }
        // in hoa don
        public string RepresentationFileLog(string invoiceNo, string templateCode, string batch, StringBuilder sb)
        {

            // Same PDF request and 00/01 result format as RepresentationFile. It also appends the
            // JSON request, the raw reply and any exception to sb, each on its own line.
            long ercode = -1;
            string httpCode = "";
            string responText = "";
            string dataToByes = "";

            string auth = CreateRequest.Base64Encode(user + ":" + password);
            string contentType = "application/json";

            try
            {
                // tao request

                RepresentationFile resInfo = new RepresentationFile();
                resInfo.supplierTaxCode = this.taxCode;
                resInfo.invoiceNo = invoiceNo;
                resInfo.templateCode = templateCode;
                resInfo.transactionUuid = batch;

                resInfo.fileType = "PDF";

                string senddata = JsonConvert.SerializeObject(resInfo);

                sb.Append("jsonParam: "+senddata+"\n");

                httpCode = CreateRequest.webRequest(endPointRepresentationFile, senddata, auth, "POST", contentType, timeOut, ref responText, VIETTEL_SERVICE_VERSION.V1);
                
                // The reply is logged before parsing, so it reaches sb even when deserialization
                // throws.
                sb.Append("httpResult: "+httpCode+"\n");
                Model.Response EinvResult = JsonConvert.DeserializeObject<Response>(httpCode);
                responText = CheckError(EinvResult.errorCode, ref ercode);
                if (EinvResult.errorCode == null)
                {
                    dataToByes = "00" + "||" + EinvResult.fileToBytes;
                }
                else
                {
                    dataToByes = "01" + "||" + "In hóa đơn lỗi: " + EinvResult.errorCode;
                }

            }
            catch (Exception ex)
            {
                // sb receives the whole exception, including its stack trace, while the returned
                // text carries only the message.
                sb.Append("Exception: " + ex + "\n");
                dataToByes = dataToByes = "01" + "||" + "In hóa đơn lỗi: " + ex.Message;

            }

            return dataToByes;
        }

    }
}
