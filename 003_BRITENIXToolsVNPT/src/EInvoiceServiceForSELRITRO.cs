/*
 * Issues, checks and cancels electronic invoices for one store and company. It reads transaction
 * rows through ADO, builds request XML, calls an e-invoice web service, and writes the outcome
 * back to the source table and to EINVLog. The constructor loads credentials, endpoints and
 * store/company details into fields. Any failure there is parked in a field that CreateInvoice
 * rethrows, so a configuration error comes back as an ERR result string rather than as a
 * constructor exception. All instance methods share one Recordset, and each closes it in finally
 * before the next query opens it. cancelEinv runs checkEinv first and acts on its pipe-separated
 * status; createInvVNPT is the one-call static entry for creation.
 */
using ADODB;
using BRITENIX.Models.EInvoice.VNPT;
using BRITENIX.Utilities.VNPT;
using BosBase;
using BOSL;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Text;
using System.Web;

namespace BRITENIX.Tools.VNPT
{
    /// <summary>
    /// Class phục vụ việc tạo, kiểm tra, huỷ hoá đơn điện tử
    /// </summary>
    public class EInvoiceServiceForSELRITRO
    {
        /// <summary>
        /// POS, COMPANY and WSHIFT are concatenated unquoted into SQL text (for example "Where I="
        /// + POS), so they must hold values the SQL accepts as bare numbers. WSHIFT may also be ""
        /// (no shift check) or GETFROMSQL (read from the document row).
        /// </summary>
        public string     POS, COMPANY, WSHIFT;
        /// <summary>
        /// The one recordset used by every instance method and handed to the private helpers. Each
        /// query must be closed before the next Open, which is why every block checks State in
        /// finally. Calls on one instance therefore must not overlap.
        /// </summary>
        private Recordset RS;

        /// <summary>
        /// Width passed to WebUtils.EInvNumber when formatting the invoice number returned by the
        /// service. It comes from the einv_len row and is 0 when that row is NULL.
        /// </summary>
        private int einvLength;

        // Các config thông số tạo HD
        public string eSign      = "";
        /// <summary>
        /// acctN/acctP and usrN/usrP are the two credential pairs given to the XML builders. The P
        /// values are stored after BUtils.TBTDecrypt. readConfigEINVVNPT records an error when any
        /// of them, or eSign, ends up empty.
        /// </summary>
        public string acctN      = "";
        public string acctP      = "";
        public string usrN       = "";
        public string usrP       = "";
        /// <summary>
        /// All three endpoints are required; readConfigEINVVNPT records an error for whichever is
        /// empty first, in the order publish, check, cancel.
        /// </summary>
        public string endPointPublish = "";
        public string endPointCheck   = "";
        public string endPointCancel = "";
        public string posC = ""; // Mã cửa hàng
        public string posName = ""; // Tên cửa hàng dùng làm tên cửa hàng
        public string posAddr = ""; // Địa chỉ cửa hàng dùng làm địa chỉ bán
        public string CompName = ""; // Tên công ty dùng cho tên người bán
        public string CompAddr = ""; // Tên công ty dùng cho địa chỉ người bán
        /// <summary>
        /// Filled from the N9 column, which is the parent company's N joined in readConfigEINVVNPT.
        /// It reaches the invoice as sellerLegalName.
        /// </summary>
        public string CompParent = ""; // Mã công ty mẹ dùng cho nhóm nhà cung cấp.
        /// <summary>
        /// einvSeri and einvPattern are set per document from the Seri and INVMaster columns in
        /// createInvoiceVNPT. einvSeri may then be swapped for einvExSeri when the document counts
        /// as belonging to an earlier shift or date.
        /// </summary>
        private string einvSeri, einvTT;
        private string einvPattern;
        /// <summary>
        /// einvExSeri starts from the einv_seri config row. createInvoiceVNPT replaces it with the
        /// document's SeriOp column ("" when NULL) before it is used, so the per-document value
        /// decides the alternate series.
        /// </summary>
        private string einvExPattern = "", einvExSeri = "", einvExTT;

        /// <summary>
        /// Holds the configuration failure caught in readConfigEINVVNPT. Only CreateInvoice looks
        /// at it; checkEinv and cancelEinv proceed with whatever fields were loaded.
        /// </summary>
        private System.Exception exception;

        /// <summary>
        /// timeOut is passed to each web call. timeCnt is the maximum number of attempts in each
        /// retry loop. Both defaults stand when no config row for them exists.
        /// </summary>
        private int timeOut = 3000, timeCnt = 3;

        /// <summary>
        /// Namespace handed to every CallWebService call. An einv_xmlns row replaces it, and a NULL
        /// value in that row keeps the current one.
        /// </summary>
        private string xmlns = "http://tempuri.org/";
      
        /// <summary>
        /// Set true when a later shift exists for the store or the document date falls before
        /// today. Nothing in this class resets it to false, so a second creation on the same
        /// instance starts from true.
        /// </summary>
        private bool isOldWS;
        /// <summary>
        /// CreateInvoice calls createInvoiceVNPT only while this equals the literal shown. Any
        /// other value makes it return an empty string without contacting a service.
        /// </summary>
        public string EINVService = "VNPT";
        /// <summary>
        /// User id inserted unquoted as SysU into every EINVLog row.
        /// </summary>
        public string U = "";
        /// <summary>
        /// Operation names passed by ref to WebUtils.CallWebService for publish, lookup and cancel.
        /// </summary>
        private string createFunc = "ImportAndPublishInv";
        private string checkInvFunc = "listInvByCusFkey";
        private string cancelFunc = "cancelInv";

        /// <summary>
        /// Stores the identifiers, binds the shared recordset to conn and loads configuration at
        /// once, appending progress to sbLog. The object is meant to be constructed once per
        /// request: creation, check and cancel all rely on the fields filled here.
        /// </summary>
        public EInvoiceServiceForSELRITRO(string U, string POS, string COMPANY, string WSHIFT, Connection conn, StringBuilder sbLog)
        {
            this.U = U;
            this.POS = POS;
            this.COMPANY = COMPANY;
            this.WSHIFT = WSHIFT;
            // The recordset is bound before readConfigEINVVNPT runs, since every configuration
            // query opens it.
            RS = new RecordsetClass();
            RS.ActiveConnection = conn;
            readConfigEINVVNPT(sbLog);
        }

        /// <summary>
        /// The finalizer only drops the reference to the recordset; it does not close it or the
        /// connection.
        /// </summary>
        ~EInvoiceServiceForSELRITRO()
        {
            RS = null;
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, and turns
        /// null into "". Example: O'Neil becomes O''Neil.
        /// </summary>
        private static string sqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Turns text into an invariant-culture integer literal, or the word NULL when it does not
        /// parse. Example: "123" gives 123, while "" or "12a" gives NULL, so the update writes a
        /// database NULL instead of failing.
        /// </summary>
        private static string sqlNumber(string value)
        {
            long number;
            return long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number) ? number.ToString(CultureInfo.InvariantCulture) : "NULL";
        }

        /// <summary>
        /// Loads configuration in a fixed order where later sources override earlier ones: EINVInfo
        /// key/value rows, then the EINVSign signing row, then endpoint URLs from sysparams. After
        /// that it loads store and company details, and finally validates. Any exception ends up in
        /// the exception field instead of propagating, and the success line is logged only when
        /// every check passes.
        /// </summary>
        private void readConfigEINVVNPT(StringBuilder sbLog)
        {
            try
            {
                try
                {
                    //Lấy thông số EInvoice từ bảng EINVInfo
                    string sql = "Select C, N From EINVInfo";
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    while (!RS.EOF)
                    {
                        // Dispatches on the key in column C. Unknown keys are ignored, and when a
                        // key appears twice the later row wins.
                        switch (RS.Fields["C"].Value.ToString())
                        {
                            case "einv_user":     usrN     = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            // Secret columns pass through BUtils.TBTDecrypt; a NULL value leaves
                            // the field as "".
                            case "einv_upass":    usrP     = (!(RS.Fields["N"].Value is DBNull) ? BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString()) : ""); break;
                            case "einv_acctn":    acctN    = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            case "einv_acctp":    acctP    = (!(RS.Fields["N"].Value is DBNull) ? BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString()) : ""); break;
                            case "einv_url":      endPointPublish = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            case "einv_url1":     endPointCheck   = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            case "einv_url2":     endPointCancel  = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            // Int32.Parse throws on non-numeric text. The inner catch then
                            // replaces that exception with the generic configuration message, so
                            // the exact bad key is not reported. A row that is present but NULL
                            // gives 5000, while a missing row keeps the 3000 field default.
                            case "einv_timeout":  timeOut  = (!(RS.Fields["N"].Value is DBNull) ? Int32.Parse( RS.Fields["N"].Value.ToString()) : 5000); break;
                            case "einv_len":      einvLength    = (!(RS.Fields["N"].Value is DBNull) ? Int32.Parse(RS.Fields["N"].Value.ToString()) : 0); break;
                            case "einv_xmlns":  xmlns = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : xmlns); break;
                            case "einv_timecnt":   timeCnt  = (!(RS.Fields["N"].Value is DBNull) ? Int32.Parse(RS.Fields["N"].Value.ToString()) : 3); break;
                            case "einv_pattern":  einvExPattern = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            case "einv_seri":     einvExSeri = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            case "einv_tt":       einvExTT   = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                            // eSign first comes from einv_taxcode, but the EINVSign query below
                            // overwrites it whenever that query returns a row.
                            case "einv_taxcode":  eSign = (!(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : ""); break;
                        }

                        RS.MoveNext();
                    }
                    RS.Close();

                    //Lấy thông số cấu hình ký số
                    sql = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP From(Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS + ") S1 Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                    // Pairs the store-specific signing row (pos = POS) with the global row (pos is
                    // null) through a full join on a constant 1, and Coalesce prefers the store
                    // value column by column. With neither row present the loop does not run and
                    // the EINVInfo values stand.
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    while (!RS.EOF)
                    {
                        // All five fields are overwritten for every returned row, so the last row
                        // wins. A store row with an empty column can still blank a value taken
                        // from EINVInfo, because Coalesce falls back to ''.
                        eSign = RS.Fields["C"].Value.ToString(); 
                        acctN = RS.Fields["AcctN"].Value.ToString();
                        acctP = BUtils.TBTDecrypt(RS.Fields["AcctP"].Value.ToString());
                        usrN = RS.Fields["UserN"].Value.ToString();
                        usrP = BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                        
                        RS.MoveNext();
                    }
                    RS.Close();

                    // Lấy url từ sysparam
                    sql = "Select C,sysvalue From MD.sysparams where paramClass=79";
                    // URLs from sysparams class 79 override any einv_url rows read from EINVInfo.
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    while (!RS.EOF)
                    {
                        switch (RS.Fields["C"].Value.ToString())
                        {
                            // The [=SIGN] placeholder is replaced with eSign. This is why this
                            // query runs after the signing row has been read; otherwise the
                            // previous eSign would be substituted.
                            case "einv_url": endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);
                                Console.WriteLine(endPointPublish);
                                break;
                            case "einv_url1":  endPointCheck   = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign); break;
                            case "einv_url2":  endPointCancel  = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign); break;
                        }

                        RS.MoveNext();
                    }
                    RS.Close();
                }
                catch
                {
                    // Any failure in the three queries above is replaced by this single message,
                    // so the underlying database error is not kept.
                    throw new Exception("Lỗi khi lấy thông số chung để tạo HĐĐT");
                }
                finally
                {
                    // Closes the recordset whether the block ended normally or by exception, so
                    // the store query below can open it again.
                    if (RS.State != 0)
                    {
                        RS.Close();
                    }
                }


                try
                {
                    // Lấy thông tin cửa hàng và công ty.
                    string sql = "Select * From POS Where I=" + POS;
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        posC    = !(RS.Fields["C"].Value is DBNull) ?      RS.Fields["C"].Value.ToString() : "";
                        posName = !(RS.Fields["N"].Value is DBNull) ?      RS.Fields["N"].Value.ToString() : "";
                        posAddr = !(RS.Fields["Address"].Value is DBNull) ?RS.Fields["Address"].Value.ToString() : "";
                    }
                    RS.Close();

                    // Lấy thông tin công ty
                    sql = "Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + COMPANY;
                    // Finds the company by code C=COMPANY. The left join to its parent supplies
                    // N9, which is the parent's N, or '' when there is no parent.
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        // The null-conditional and ?? guard a null Value in addition to DBNull.
                        CompName   = !(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value?.ToString() ?? "" : "";
                        CompAddr   = !(RS.Fields["Address"].Value is DBNull) ? RS.Fields["Address"].Value.ToString() : "";
                        CompParent = !(RS.Fields["N9"].Value is DBNull) || RS.Fields["N9"].Value.ToString() != "3" ? RS.Fields["N9"].Value.ToString() : "";
                    }
                    RS.Close();
                }
                catch
                {
                    throw new Exception("Lỗi khi lấy thông tin cửa hàng, công ty");
                }
                finally
                {
                    if (RS.State != 0)
                    {
                        RS.Close();
                    }
                }

                // These checks run only after both query blocks succeeded. The first empty value
                // determines which message is stored, and posName in the message comes from the
                // store row above.
                if (acctN == "" || acctP == "" || usrN == "" || usrP == "" || eSign == "")
                {
                    throw new Exception("Dữ liệu chữ ký số sai hoặc chưa khai báo chữ ký số cho " + posName);
                }

                if (endPointPublish == "")
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }

                if (endPointCheck == "")
                {
                    throw new Exception("Chưa khai báo url kiểm tra EInvoice!");
                }

                if (endPointCancel == "")
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }
                // Reached only when every query and check passed.
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông số cấu hình E-Invoice\r\n");
            }
            catch (System.Exception ex)
            {
                // Not rethrown: CreateInvoice rethrows it later so the caller still receives a
                // formatted ERR string.
                exception = ex;
            }

        }
        #region CreateInvoice


        /// <summary>
        /// Entry point for issuing one batch's invoice; TrType is not read here. Configuration
        /// errors and a document dated after today are turned into an
        /// "ERR|code|message|invKey|upCode|logCode" string. After updating the source rows with
        /// getSqlUpdate and logging to EINVLog, it returns that string. Otherwise the string from
        /// createInvoiceVNPT is returned unchanged.
        /// </summary>
        public string CreateInvoice(string TrType, string batch, string sqlCommand, string TrTab, StringBuilder sbLog)
        {
            string retVal = "";
            // U4 is the status written to the source rows and the code used in the ERR string:
            // "22" for the date check, "3" for everything else.
            string U4 = "3";
            try
            {
                // Bắt lỗi khi lấy url hoã tên phát hành tạo HĐ
                if (exception != null)
                {
                    // Rethrowing sends a configuration failure through the catch below, so it is
                    // recorded on the document like any other creation error.
                    throw exception;
                }

                // checkDay returns true only when the first row's date is a later calendar day
                // than today. Database or parse errors there count as false.
                if (checkDay(TrTab,batch,RS,sbLog))
                {
                    U4 = "22";
                    throw new Exception("Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn");
                }

                if (EINVService == "VNPT")
                {
                    // createInvoiceVNPT catches its own failures and returns its own result
                    // format, so this catch mainly sees errors raised before it runs.
                    retVal = createInvoiceVNPT(sqlCommand,TrTab,batch,sbLog);
                }
            }
            catch(System.Exception ex)
            {
                int upCode = 1; int logCode = 1;
                // The encoded key is looked up again here because the failure may have come before
                // any document data was read.
                string invKey = getInvKey(TrTab, batch, RS);
                // Builds "Update ... Set U4=<U4>, i11='EINVERROR', i12='EINVERROR'" for the
                // batch's first matching row, or "" when no such row is found.
                string sql = getSqlUpdate(TrTab, batch, RS, U4, sbLog);
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "SQL: " + sql + "\r\n");
                if (U4.Equals("22"))
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn ");
                }
                else
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");
                }
                try
                {
                    bool SQLResult = true;
                    string SQLErrs = "";
                    string SQLMsgs = "";
                    string act = "U";
                    // long.Parse(batch) or the SQL call failing is caught below, and the result
                    // then carries upCode 0.
                    long I = long.Parse(batch);
                    databasesys.SQLExec(ref RS, ref sql, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab, ref I, ref act);
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    upCode = 0;
                }
                

                try
                {
                    // Writes the failure to EINVLog with code 22 or 29 and a remark in the form
                    // ERR|code| message. The message goes through sqlText because it can contain
                    // quotes. Op 'I' marks a creation attempt.
                    sql = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values("
                        + batch + "," + ((U4.Equals("22")) ? "22" : "29") + "," + localsetting.SQLgetDate().ToString()
                        + ", N'ERR|" + ((U4.Equals("22")) ? "22" : "29") + "| " + sqlText(ex.Message) + "' ,2," + COMPANY + "," + POS + ",'I',"
                        + U + "," + localsetting.SQLgetDate().ToString() + ")";

                    bool SQLResult = true;
                    string SQLErrs = "";
                    string SQLMsgs = "";
                    string act = "I";
                    string TrTab_einv = "EINVLog";
                    long I = -1;
                    databasesys.SQLExec(ref RS, ref sql, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab_einv, ref I, ref act);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    logCode = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n" + ex + "\r\n");                     
                }
                
                // Example: a missing signing configuration with both writes succeeding returns
                // "ERR|29|<message>|<invKey>|1|1".
                retVal = "ERR|" + ((U4.Equals("22")) ? "22" : "29") + "|" + ex.Message + "|" + invKey + "|" + upCode.ToString() + "|" + logCode.ToString();
            }
            return retVal;
        }

        /// <summary>
        /// Issues one invoice for the batch in stages: read the document rows, pick the invoice
        /// series, build the XML, post it with retries, interpret the reply, update the source
        /// rows, and write EINVLog. Each stage sets errorCode and retM on failure and raises
        /// skipSteps so later stages are skipped, while the update and log still run. It returns
        /// retC|errorCode|retM|einvEnc|upErrCode|insErrCode, where errorCode 999 means the invoice
        /// was issued.
        /// </summary>
        private string createInvoiceVNPT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {

            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Tạo HDDT----------***\r\n");
            string retC = "";
            string retM = "";
            string resp = "";
            string sqlUp = "";
            string einvEnc = "";
            string key = "";
            string invSeri = "";
            xmlCreate xml = null;

            // get du lieu dua vao hoa don
            Invoice invoice = null;

            // Khởi tạo error code
            // = 999 là tạo HĐ thành công.
            int errorCode = -1;

            // upErrCode and insErrCode end up in the last two result fields: 1 when the source
            // update or the EINVLog insert succeeded, 0 when it threw.
            int upErrCode = 1;
            int insErrCode = 1;
            // Stays ERRH unless the service answers OK, in which case it becomes OKH plus pattern,
            // series and number.
            retC = "ERRH";

            // Khởi tạo biến
            string CusCode = "", Buyer = "", CusName = "", CusAddr = "", CusPhone = "", CusTaxCode = ""
                  , PayMethod = "", VatRate = "", Remarks = "", InvDate = "", s17 = "1", docDate = ""
                  , sellerName = "", sellerAddr = "", sellerBusinessCode = "", sellerCity = ""
                  , sellerCustom1 = "", sellerCustom2 = "", sellerCustom3 = "", sellerCustom4 = ""
                  , sellerEmail = "", sellerIbks = "", sellerId = "", sellerLegalName = ""
                  , tax0 = "", tax10 = "", tax5 = "", taxNo0 = "", zeroAmt = "", zeroVat = ""
                  , invDesc = "", invT51 = "";

            // Raw InvDate value from the document as a number. It feeds the key encoding and the
            // start-of-day comparison with the current date.
            long invT52 = 0;

            List<Product> products = new List<Product>();

            // Khi có lỗi thì bỏ qua các bước còn lại, chỉ update chứng từ gốc và ghi log
            bool skipSteps = false;

            try
            {
                try
                {
                    // The caller's sqlCommand must return the header and line columns read below.
                    // This batch's rows must come first and be contiguous, because header values
                    // are taken from the first row and the line loop stops at the first row of
                    // another batch.
                    RS.Open(sqlCommand, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        try
                        {
                            // GETFROMSQL defers the shift id to the document's WShift column. A
                            // missing column is ignored and WSHIFT is then left unchanged.
                            if (WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                            {
                                try
                                {
                                    WSHIFT = !(RS.Fields["WShift"].Value is DBNull) ? RS.Fields["WShift"].Value.ToString() : "";
                                }
                                catch
                                {
                                }

                            }
                            /* Gha giá trị vào thông tin khách hàng và hoá đơn */
                            CusCode = !(RS.Fields["CusCode"].Value is DBNull) ? RS.Fields["CusCode"].Value.ToString() : "";
                            Buyer = !(RS.Fields["Buyer"].Value is DBNull) ? RS.Fields["Buyer"].Value.ToString() : "";
                            CusName = !(RS.Fields["CusName"].Value is DBNull) ? RS.Fields["CusName"].Value.ToString() : "";
                            CusAddr = !(RS.Fields["CusAddr"].Value is DBNull) ? RS.Fields["CusAddr"].Value.ToString() : "";
                            CusPhone = !(RS.Fields["CusPhone"].Value is DBNull) ? RS.Fields["CusPhone"].Value.ToString() : "";
                            CusTaxCode = !(RS.Fields["CusTaxCode"].Value is DBNull) ? RS.Fields["CusTaxCode"].Value.ToString() : "";
                            PayMethod = !(RS.Fields["PAYMETHOD"].Value is DBNull) ? RS.Fields["PAYMETHOD"].Value.ToString() : "";
                            // VatPerc "INVC" maps to -1; any other value is rounded to a whole
                            // rate, and NULL gives "" here and -999 in ivppp. Decimal Math.Round
                            // rounds halves to even, so 10.5 becomes 10 and 5.5 becomes 6.
                            VatRate = !(RS.Fields["VatPerc"].Value is DBNull) ? (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1") : "";
                            decimal ivppp = !(RS.Fields["VatPerc"].Value is DBNull) ? (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1) : -999;

                            Remarks = !(RS.Fields["Remarks"].Value is DBNull) ? RS.Fields["REMARKS"].Value.ToString() : "";
                            InvDate = !(RS.Fields["InvDate"].Value is DBNull) ? WebUtils.DateTimeStrVN(RS.Fields["InvDate"].Value.ToString()) : "";

                            // Gán giá trị sellen info
                            sellerName = CompName;
                            sellerAddr = CompAddr;
                            sellerCity = posName;
                            // Example: COMPANY 12 and DocNo A7 give sellerId "12.A7"; a NULL DocNo
                            // gives "".
                            sellerId = !(RS.Fields["DocNo"].Value is DBNull) ? COMPANY + "." + RS.Fields["DocNo"].Value.ToString() : "";
                            sellerLegalName = CompParent;
                            docDate = !(RS.Fields["DocDate"].Value is DBNull) ? WebUtils.DateTimeStrVN(RS.Fields["DocDate"].Value.ToString()) : "";
                            invT51 = !(RS.Fields["INVType"].Value is DBNull) ? RS.Fields["INVType"].Value.ToString() : "";
                            sellerBusinessCode = "999999";
                            sellerEmail = !(RS.Fields["email"].Value is DBNull) ? RS.Fields["email"].Value.ToString() : "";
                            sellerIbks = posC;

                            /* Tạo thông số cho hoá đơn */
                            invT52 = !(RS.Fields["InvDate"].Value is DBNull) ? long.Parse(RS.Fields["InvDate"].Value.ToString()) : 0;
                            // Encoded from InvKey, the document date and COMPANY. This value is
                            // sent as the invoice key and is also the fourth field of the returned
                            // string.
                            einvEnc = !(RS.Fields["InvKey"].Value is DBNull) ? WebUtils.EINVEncode(long.Parse(RS.Fields["InvKey"].Value.ToString()), invT52, COMPANY) : "";
                            einvPattern = !(RS.Fields["INVMaster"].Value is DBNull) ? RS.Fields["INVMaster"].Value.ToString() : "";
                            einvSeri = !(RS.Fields["Seri"].Value is DBNull) ? RS.Fields["Seri"].Value.ToString() : "";
                            // Overwrites the configured einv_seri value, so the alternate series
                            // chosen below is always the document's own SeriOp.
                            einvExSeri = !(RS.Fields["SeriOp"].Value is DBNull) ? RS.Fields["SeriOp"].Value.ToString() : "";
                            // The raw InvKey text is placed unquoted inside "Where I In (...)", so
                            // it may hold one id or a comma-separated list.
                            key = !(RS.Fields["InvKey"].Value is DBNull) ? RS.Fields["InvKey"].Value.ToString() : "";

                            // Column N is kept to be written into i12 when the service rejects the
                            // invoice.
                            invSeri = !(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : "";

                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");

                            //Duyệt lấy thông tin hàng hóa trong bản ghi
                            double totalAmt = 0;
                            double totalAmtWithoutVat = 0;
                            double vatAmt = 0;
                            // Consumes rows while they belong to this batch, so only the first row
                            // supplies header fields and every matching row contributes to the
                            // totals.
                            while (!RS.EOF && batch == RS.Fields["B"].Value.ToString())
                            {
                                string pCode = !(RS.Fields["PCode"].Value is DBNull) ? RS.Fields["PCode"].Value.ToString() : "";
                                string pName = !(RS.Fields["PName"].Value is DBNull) ? RS.Fields["PName"].Value.ToString() : "";
                                string pUnit = !(RS.Fields["PUnit"].Value is DBNull) ? RS.Fields["PUnit"].Value.ToString() : "";
                                // Commas are turned into dots so quantities and prices are sent
                                // with a dot decimal separator whatever the database culture.
                                string pQty = !(RS.Fields["Qty"].Value is DBNull) ? RS.Fields["Qty"].Value.ToString().Replace(",", ".") : "";
                                string pPrice = !(RS.Fields["Price"].Value is DBNull) ? RS.Fields["Price"].Value.ToString().Replace(",", ".") : "";
                                double pTHHoa = !(RS.Fields["THHOA"].Value is DBNull) ? double.Parse(RS.Fields["THHOA"].Value.ToString()) : 0;
                                double pTVat = !(RS.Fields["TVAT"].Value is DBNull) ? double.Parse(RS.Fields["TVAT"].Value.ToString()) : 0;
                                double pTTien = !(RS.Fields["TTIEN"].Value is DBNull) ? double.Parse(RS.Fields["TTIEN"].Value.ToString()) : 0;
                                string extRow = !(RS.Fields["extRow"].Value is DBNull) ? RS.Fields["extRow"].Value.ToString() : "";
                                string rowType = !(RS.Fields["rowType"].Value is DBNull) ? RS.Fields["rowType"].Value.ToString() : "0";


                                // Rows with a non-empty extRow still add to the totals but are not
                                // listed as invoice lines.
                                if (extRow == "")
                                {
                                    Product prod = new Product(pCode, pName, pUnit, pQty, pPrice, pTHHoa.ToString().Replace(",", "."), rowType, "", "", "");

                                    products.Add(prod);
                                }

                                totalAmt += pTTien;
                                totalAmtWithoutVat += pTHHoa;
                                vatAmt += pTVat;
                                RS.MoveNext();
                            }

                            // Despite the names, tax0 is the pre-VAT total, tax10 the VAT total
                            // and tax5 the grand total. Example: lines with THHOA 100 and 200,
                            // TVAT 10 and 20, TTIEN 110 and 220 give "300", "30" and "330".
                            tax0 = totalAmtWithoutVat.ToString().Replace(",", ".");
                            tax10 = vatAmt.ToString().Replace(",", ".");
                            tax5 = totalAmt.ToString().Replace(",", ".");
                            // The amount in words is generated from the grand total string.
                            invDesc = WebUtils.numberToWord(tax5);

                            // Places the pre-VAT and VAT totals in the slot for the rate: -1 fills
                            // taxNo0, 0 fills zeroAmt/zeroVat, 5 fills sellerCustom1/2, and 10
                            // fills sellerCustom3/4. Any other rate, including -999 for NULL,
                            // fills none of them.
                            if (ivppp == -1)
                            {
                                taxNo0 = tax0;
                            }
                            else if (ivppp == 0)
                            {
                                zeroAmt = tax0;
                                zeroVat = tax10;
                            }
                            else if (ivppp == 5)
                            {
                                sellerCustom1 = tax0;
                                sellerCustom2 = tax10;
                            }
                            else if (ivppp == 10)
                            {
                                sellerCustom3 = tax0;
                                sellerCustom4 = tax10;
                            }
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception ex)
                        {
                            // Code 30 marks bad data in rows that were found. The rethrow carries
                            // the short message to the outer handler, which keeps it.
                            errorCode = 30;
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO\r\n" + ex.StackTrace + "\r\n");
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");
                        }
                    }
                    else
                    {
                        // Code 31 marks a query that returned no rows.
                        errorCode = 31;
                        // Không lấy được dữ liệu
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)\r\n");
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch (Exception ex)
                {
                    // Any other failure in this stage, such as sqlCommand itself failing to open,
                    // is also reported as 31. Since the code is then always 30 or 31, retM takes
                    // the exception message.
                    errorCode = errorCode != 30 ? 31 : errorCode;
                    retM = errorCode == 30 || errorCode == 31 ? ex.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO";
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO\r\n" + ex + "\r\n");
                    // sqlUp is prepared here, but for codes 30 and 31 the source update is skipped
                    // further down and only the log is written.
                    sqlUp = getSqlUpdate(TrTab, batch, RS);
                    // einvEnc is rebuilt from the table because the failure may have happened
                    // before InvKey was read.
                    einvEnc = getInvKey(TrTab, batch, RS);
                    skipSteps = true;
                }
                finally
                {
                    if (RS.State != 0)
                    {
                        RS.Close();
                    }
                }

                if (!skipSteps)
                {
                    // With a shift id, a document counts as old when a later shift exists for the
                    // store or its date is before today. Without one, checkInvDate decides.
                    if (WSHIFT != "")
                    {
                        try
                        {
                            // tạo câu sql để lấy shift ngày trước
                            string sql = "Select WDATE From WShift Where I=" + WSHIFT;

                            // Looks up the date of the document's shift; an unknown shift leaves
                            // curShiftDay "" and skips the later-shift test.
                            RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified,
                                           LockTypeEnum.adLockUnspecified, -1);
                            string curShiftDay = !RS.EOF ? RS.Fields["WDATE"].Value.ToString() : "";
                            RS.Close();

                            if (curShiftDay != "")
                            {
                                // Any later shift at this store marks the document as belonging to
                                // a closed shift.
                                sql = "Select WDATE From WShift Where WDATE>" + curShiftDay + " And POS=" + POS;

                                RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified,
                                               LockTypeEnum.adLockUnspecified, -1);
                                isOldWS = !RS.EOF;
                                RS.Close();
                            }
                        }
                        catch(Exception ex)
                        {
                            // Code 34 aborts issuing when the shift lookup fails.
                            errorCode = 34;
                            retM = "Lỗi khi kiểm tra ca";
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không kiểm tra được ca\r\n" + ex + "\r\n");
                            sqlUp = getSqlUpdate(TrTab, batch, RS);
                            skipSteps = true;
                        }

                        if (!skipSteps)
                        {
                            // Lấy ngày hiện tại
                            string curDateStr = localsetting.AyDate();

                            // Convert datestr thành long
                            long curDate = localsetting.DateParse(ref curDateStr);

                            // So sánh xem lấy ngày hiện tại (chứng từ) và datediff(ngày,' ayday') xem chênh lệch ngày
                            if (curDate > invT52 - (invT52 % 86400 /*24 * 60 * 60*/)) // Chứng từ trước ngày hiện tại
                            {
                                // invT52 - invT52 % 86400 floors the document value to the start
                                // of its day. Example: 100000 gives 100000 - 13600 = 86400, so any
                                // current date above 86400 marks the document as old.
                                isOldWS = true;
                            }

                            // Lấy dải seri phù hợp.
                            if (isOldWS)
                            {
                                // The series is swapped only when the document supplied SeriOp;
                                // otherwise the normal series is kept even for old documents.
                                if (einvExSeri != "")
                                {
                                    einvSeri = einvExSeri;
                                }
                            }
                        }
                    }
                    else
                    {
                        // checkInvDate returns true when an invoice already issued on this series
                        // at this store is dated on or after the bound it derives from this
                        // batch's date. In that case the alternate series is used.
                        if (checkInvDate(TrTab,batch,RS,sbLog))
                        {
                            if (einvExSeri != "")
                            {
                                einvSeri = einvExSeri;
                            }
                        }
                        
                    }
                }

                if (!skipSteps)
                {
                    // Builds the invoice, wraps it with the encoded key, and creates the request
                    // XML with the credentials, pattern and chosen series. Any exception here is
                    // reported as code 32.
                    try
                    {
                        // Khởi tạo invoice object
                        invoice = new Invoice(CusCode, Buyer, CusName, CusAddr, CusPhone, CusTaxCode, PayMethod, products, tax0, VatRate,
                                              tax10, tax5, invDesc, Remarks, InvDate, s17, sellerName, sellerAddr, sellerCity, sellerId,
                                              sellerLegalName, docDate, invT51, sellerBusinessCode, "", sellerEmail, "", sellerIbks, "", "",
                                              taxNo0, zeroVat, zeroAmt, sellerCustom1, sellerCustom2, "", "", sellerCustom3, sellerCustom4, "", "", "", "", "");

                        // Tạo envelop của hoá đơn
                        Invs invEnvelope = new Invs(einvEnc, invoice);

                        // Khởi tạo xmlCreate object
                        xml = new xmlCreate(acctN, acctP, invEnvelope, usrN, usrP, einvPattern, einvSeri, "0", ref sbLog, false);

                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Tạo xml thành công\r\n");
                    }
                    catch (System.Exception ex)
                    {
                        errorCode = 32;
                        retM = "Lỗi tạo dữ liệu xml cho HĐĐT";
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không tạo được xml\r\n" + ex + "\r\n");
                        sqlUp = getSqlUpdate(TrTab, batch, RS);
                        skipSteps = true;
                    }
                }

                if (!skipSteps)
                {
                    try
                    {
                        // The request parameters are built once and reused for every attempt.
                        string pbs = xml.getCreateParams();
                        int loop = timeCnt;
                        // Retries only while the reply is empty. With timeCnt 3 the service is
                        // called at most three times, and a 0 or negative timeCnt means no call is
                        // made. CallWebService can also put error text into retM through its ref
                        // parameter.
                        while ((loop --) > 0 && resp == "")
                        {
                            resp = WebUtils.CallWebService(ref endPointPublish, ref xmlns, ref createFunc, ref pbs, timeOut, ref retM, sbLog);
                        }
                        
                        // This line is logged even when every attempt returned nothing; the empty
                        // reply is handled below as code 38.
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "POST HDDT thành công\r\n");
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi web service trả về: " + resp + "\r\n");
                    }
                    catch(Exception ex)
                    {
                        errorCode = 33;
                        retM = "Lỗi trong quá trình POST HĐĐT";
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không POST được HDDT\r\n" + ex + "\r\n");
                        sqlUp = getSqlUpdate(TrTab, batch, RS);
                        skipSteps = true;
                    }
                }

                if (!skipSteps)
                {
                    if (resp != "")
                    {
                        // The reply is split on ':' and must contain one. A reply without it makes
                        // temp1[1] throw, and that is caught by the outer handler as code 39.
                        string[] temp1 = resp.Split(':');
                        int u4Type = 3;
                        if (temp1[0].Equals("OK"))
                        {
                            // For a reply shaped like OK:P;S-X_N_T, temp3[1] is S and becomes the
                            // series, N is formatted into the invoice number, and T is converted
                            // into the publish date.
                            string[] temp2 = temp1[1].Split('-');
                            string[] temp3 = temp2[0].Split(';');
                            string[] temp4 = temp2[1].Split('_');
                            string temp5 = temp4[2];
                            string temp6 = WebUtils.VNPTDate2AyDate(ref temp5);

                            long temp7 = localsetting.DateParse(ref temp6);
                            string temp8 = temp3[1];
                            string temp9 = WebUtils.EInvNumber(temp4[1], einvLength);

                            // Marks the source rows as issued with U4=0 and stores the series in
                            // i11, the number in i12 and the publish date in i5.
                            sqlUp = "Update " + TrTab + " Set U4=0, i11=N'" + sqlText(temp8) + "', i12=N'" + sqlText(temp9) + "', i5=" + temp7 + " Where I In (" + key + ")";
                            // On success retC itself contains three '|' fields, so the final
                            // returned string has more separators than in the error case.
                            retC = "OKH|" + einvPattern + "|" + temp3[1] + "|" + temp9;
                            
                            errorCode = 999;
                            retM = "";
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update\r\n");
                        }
                        else
                        {
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý khi lỗi trả về\r\n");
                            // The code is the text between ':' and the first space. Example:
                            // "ERR:20 ..." gives 20. Int32.TryParse writes 0 when parsing fails,
                            // so an unreadable code gets the gateway message for 0.
                            Int32.TryParse(temp1[1].Split(' ')[0],out errorCode);
                            switch (errorCode)
                            {
                                case -1: retM = "Lỗi khi gửi yêu cầu tới Web Service. Kiểm tra lại URL service, thông tin xác thực (User/password)"; break;
                                case 0: retM = "Lỗi kết nối gateway."; break;
                                case 1: retM = "Tài khoản đăng nhập sai hoặc không có quyền."; break;
                                case 3: retM = "Lỗi dữ liệu, định dạng xml không đúng."; break;
                                case 5: retM = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)"; break;
                                case 6: retM = "Dải hóa đơn không đủ để phát hành theo lô gửi."; break;
                                case 7: retM = "User name không phù hợp, không tìm thấy company tương ứng cho user."; break;
                                case 10: retM = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn)."; break;
                                case 13: retM = "FKey tạo hóa đơn bị trùng."; break;
                                case 20: retM = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern"; break;
                                // Code 22 is the only reply that changes the U4 written back, from
                                // 3 to 22.
                                case 22: retM = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn."; u4Type = 22; break;
                                // These codes keep whatever retM already holds, which may be text
                                // returned by CallWebService.
                                case 2: break;
                                case 4: break;
                                case 8: break;
                                case 9: break;
                                case 11: break;
                                case 12: break;
                            }

                            // Dải seri hết (chuyển dải)
                            if (errorCode == 21)
                            {
                                // Code 21 triggers switching to a reserve series. Whatever the
                                // outcome, the source rows are still marked as failed below, so
                                // the document has to be issued again.
                                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dải seri hết. Xử lý chuyển dải\r\n");
                                string ermD = "";
                                bool ermDLoaded = true;

                                // Lấy ra dải hoá đơn dự phòng
                                try
                                {
                                    // The reserve series is the VAR2 column of the EINVSign row
                                    // with T=1 whose C equals the current series; no row or a NULL
                                    // value gives "".
                                    string sql1 = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + einvSeri + "'";
                                    RS.Open(sql1, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                                    ermD = !RS.EOF ? (!(RS.Fields["VAR2"].Value is DBNull) ? RS.Fields["VAR2"].Value.ToString() : "") : "";
                                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + (ermD == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                                } catch (System.Exception ex) {
                                    // Code 35 replaces 21 when the reserve lookup fails, and the
                                    // switch is skipped.
                                    errorCode = 35;
                                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy dải seri dự phòng\r\n" + ex + "\r\n");
                                    retM = "Lỗi khi lấy dải seri dự phòng";
                                    ermDLoaded = false;
                                }
                                finally
                                {
                                    if(RS.State != 0) {
                                        RS.Close();
                                    }
                                }

                                if (ermDLoaded)
                                {
                                    // Renames the store's EINVSeri row for this series and pattern
                                    // to the reserve code, so the next creation uses the reserve
                                    // series. On success errorCode stays 21.
                                    if (ermD != "")
                                    {
                                        // Update lại giá trị dải seri vào management
                                        string sql2 = "Update EINVSeri Set C='" + ermD + "' Where C='" + einvSeri + "'" + " And N='" + einvPattern + "'" + " And POS=" + POS;
                                        bool SQLResult = true;
                                        string SQLErrs = ""; string SQLMsgs = ""; string act = "U"; string TrTab_2tmp = "EINVSeri"; long I = -1;
                                        try
                                        {
                                            databasesys.SQLExec(ref RS, ref sql2, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab_2tmp, ref I, ref act);
                                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuyển dải dự phòng thành công\r\n");
                                        }
                                        catch (System.Exception ex)
                                        {
                                            // Code 36: the reserve exists but the rename failed.
                                            errorCode = 36;
                                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi chuyển dải seri dự phòng\r\n" + ex + "\r\n");
                                            retM = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                        }
                                    }
                                    else
                                    {
                                        // Code 37: no reserve series is declared for the current
                                        // series.
                                        errorCode = 37; 
                                        retM = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chưa có khai báo dải dự phòng\r\n");
                                    }
                                }
                            }
                            // Runs for every non-OK reply, including after a reserve switch. It
                            // marks the source rows with U4 3 or 22, i11 EINVERROR and i12 set to
                            // the document's N value.
                            sqlUp = "Update " + TrTab + " Set U4=" + u4Type.ToString() + ",i11='EINVERROR',i12='" + invSeri + "' Where I In (" + key + ")";
                        }
                    }
                    else
                    {
                        // Không nhận được dữ liệu trả về lỗi timeout
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không có dữ liệu truy vấn trả về\r\n");
                        // An empty reply after all retries is treated as a timeout and reported as
                        // code 38.
                        sqlUp = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + invSeri + "' Where I In (" + key + ")";
                        retM = "Không nhận được phản hồi từ E-Invoice server.";
                        errorCode = 38;
                    }
                }

                // For codes 30 and 31 the source rows are left untouched and the message is
                // replaced; the EINVLog row is still written below.
                if (errorCode == 31 || errorCode == 30)
                {
                    retM = "Không đủ dữ liệu tạo HĐĐT. Chuyển về HĐ truyền thống";
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không xử lý do không lấy được dữ liệu\r\n");
                }
                else
                {
                    try
                    {
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                        bool SQLResult = true;
                        string SQLErrs = ""; string SQLMsgs = ""; string act = "U"; string TrTab_1 = TrTab; long I = long.Parse(batch);
                        // Executes whichever sqlUp the earlier stages left, with the batch number
                        // as the record id for SQLExec.
                        databasesys.SQLExec(ref RS, ref sqlUp, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab_1, ref I, ref act);
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                    }
                    catch (System.Exception exUp1)
                    {
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + exUp1 + "\r\n");
                        upErrCode = 0;
                    }
                }

                try
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Tạo bản ghi log vào EInvLog\r\n");
                    // Every path reaching here logs one EINVLog row with ercode equal to
                    // errorCode. The remark is retC, then the code, '|' and retM, for example
                    // ERRH33|<message>.
                    sqlUp = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values("
                        + batch + "," + errorCode + "," + (localsetting.SQLgetDate()).ToString()
                        + ", N'" + sqlText(retC + errorCode + "|" + retM) + "' ,2," + COMPANY + "," + POS + ",'I',"
                        + U + "," + localsetting.SQLgetDate().ToString() + ")";

                    bool SQLResult = true;
                    string SQLErrs = ""; string SQLMsgs = ""; string act = "I"; string TrTab_einv = "EINVLog"; long I = -1;
                    databasesys.SQLExec(ref RS, ref sqlUp, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab_einv, ref I, ref act);
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ghi log thành công vào EInv\r\n");
                } catch (System.Exception ex)
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi ghi log vào EInvLog\r\n" + ex + "\r\n");
                    insErrCode = 0;
                }
            }
            catch (System.Exception ex)
            {
                // Code 39 covers anything escaping the staged handlers, including malformed
                // service replies.
                errorCode = 39;
                retM = "Phát sinh lỗi khác";
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi phát sinh khác trong qua trình xử lý HDDT\r\n" + ex + "\r\n");
                try
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                    bool SQLResult = true;
                    string SQLErrs = ""; string SQLMsgs = ""; string act = "U"; string TrTab_1 = TrTab; long I = long.Parse(batch);
                    // Because key may be unknown here, the fallback update targets the whole batch
                    // using the same row filter as getSqlUpdate, minus the store condition.
                    sqlUp = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + invSeri + "' Where B In (" + batch + ") And ET=3 And Left(WaterClass,3)='333' And i14 is not null";
                    databasesys.SQLExec(ref RS, ref sqlUp, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref TrTab_1, ref I, ref act);
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                }
                catch (System.Exception exUp1)
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + exUp1 + "\r\n");
                    upErrCode = 0;
                }
                
            }
            finally
            {
                // Closes the shared recordset whichever path was taken.
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }

            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Soát lại - ErrCode:" + errorCode + ", ErrMsg:" + retM + "  \r\n");
            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về từ tạo HDDT: " + retC + "|" + errorCode + "|" + retM + "|" + einvEnc + "|" + upErrCode + "|" + insErrCode + "  \r\n");
            // Example of a failed post with both writes succeeding: "ERRH|33|<message>|<key>|1|1".
            return retC + "|" + errorCode + "|" + retM + "|" + einvEnc + "|" + upErrCode + "|" + insErrCode;
        }
        #endregion

        #region Check EInvoice

        /// <summary>
        /// Asks the service about the batch's invoice. It returns
        /// "status|serial|number|publishDate|cancelDate|message", with statuses 1 current, 5
        /// cancelled, 0 not found, 2 other state, 3 no reply, 4 service error, 6 send error, 7
        /// exception and 10 no document. trID and invKey are set from the first matching row before
        /// any service call, so cancelEinv can reuse them.
        /// </summary>
        public string checkEinv(string batch, string trTab, ref Int64 trID, ref string invKey, StringBuilder sbLog)
        {
            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                // Takes the first row of the batch by I; Coalesce(U4,-1)>=0 leaves out rows whose
                // U4 is NULL or negative.
                RS.Open("Select I, D, i11, U4 from " + trTab + " Where ET=3 And Left(WaterClass,3)='333' And Coalesce(U4,-1)>=0 And i14 Is Not Null And B=" + batch + " Order By I"
                                        , Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                Int64 trIDtmp = 0;
                
                if (!RS.EOF)
                {
                    trIDtmp = !(RS.Fields["I"].Value is DBNull) ? Int64.Parse(RS.Fields["I"].Value.ToString()) : 0;
                    Int64 einDtmp = !(RS.Fields["D"].Value is DBNull) ? Int64.Parse(RS.Fields["D"].Value.ToString()) : 0;
                    // The key is encoded from the same inputs getInvKey uses (row I, date D,
                    // COMPANY).
                    invKey = WebUtils.EINVEncode(trIDtmp, einDtmp, COMPANY);
                    trID = trIDtmp;
                } else
                {
                    // An early return still runs the finally block, so the recordset is closed.
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }

                //Khởi tạo xml cho check 
                xmlCheck xml1 = new xmlCheck(invKey, usrN, usrP);
                // The lookup request carries only the key and the usrN/usrP pair.
                string pbs = xml1.getCheckParams();

                string retC = "";
                string retTmp = "";
                int loop = timeCnt;
                // Stops at the first non-empty reply, making at most timeCnt attempts.
                while ((loop--) > 0 && retTmp == "")
                {
                    retTmp = WebUtils.CallWebService(ref endPointCheck, ref xmlns, ref checkInvFunc, ref pbs, timeOut, ref retC, sbLog);
                }

                // CallWebService reports send failures through retC, and any such text wins over a
                // reply, giving status 6.
                if (retC != "")
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi gửi dữ liệu lên web service: \r\n" + retC + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + retC;
                }
                else
                {
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dữ liệu web service trả về: \r\n" + HttpUtility.HtmlDecode(retTmp) + "\r\n");

                    if (retTmp != "")
                    {
                        retTmp = HttpUtility.HtmlDecode(retTmp);
                        // Replies starting with ERR carry a numeric code after ':' that is
                        // translated by WebUtils.GetErrMsg. A reply shorter than three characters
                        // makes Substring throw, giving status 7.
                        if (retTmp.Substring(0, 3) != "ERR")
                        {
                            string TT = "serial";
                            string P1 = "invNum";
                            // An empty invNum token is read as the invoice not existing (status
                            // 0).
                            string serial = WebUtils.ExtractToken(ref retTmp, ref TT);
                            string retD = WebUtils.ExtractToken(ref retTmp, ref P1);

                            if (retD != "")
                            {
                                P1 = "status";
                                // Int32.Parse throws when the status token is not numeric, which
                                // is reported as status 7.
                                Int32 retT = Int32.Parse(WebUtils.ExtractToken(ref retTmp, ref P1));

                                string pbDate   = "publishDate";
                                // Both dates are converted to the numeric form the source table
                                // uses; the cancel date is only reported for status 5.
                                string pbDateStrTmp = WebUtils.ExtractToken(ref retTmp, ref pbDate);
                                string pbDateStr = WebUtils.VNPTDate2AyDate(ref pbDateStrTmp);
                                long pbDt = WebUtils.DateParse(ref pbDateStr);

                                string cDate = "CancelDate";
                                string cDateStrTmp = WebUtils.ExtractToken(ref retTmp, ref cDate);
                                string cDateStr = WebUtils.VNPTDate2AyDate(ref cDateStrTmp);
                                long cDt = WebUtils.DateParse(ref cDateStr);

                                // Only statuses 1 and 5 return here. Any other service status
                                // falls through to the "2" result at the end.
                                switch (retT)
                                {
                                    case 1: //Hoá đơn đang hiện hành.
                                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đang hiện hành.\r\n");
                                        return "1|" + serial + "|" + retD + "|" + pbDt.ToString() + "||" + "Hóa đơn đang hiện hành.";
                                    case 5: //Hoá đơn đã hủy
                                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đã hủy.\r\n");
                                        return "5|" + serial + "|" + retD + "|" + pbDt.ToString() + "|" + cDt.ToString() + "|" + "Hóa đơn đã hủy.";
                                    default:
                                        break;
                                }
                            }
                            else
                            {
                                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn không tồn tại.\r\n");
                                return "0|||||Hóa đơn không tồn tại";
                            }
                        }
                        else
                        {
                            string errMsg = WebUtils.GetErrMsg(Int32.Parse(retTmp.Split(':')[1]));
                            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xảy ra lỗi khi kiểm tra hóa đơn: " + errMsg + "\r\n");
                            return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + errMsg;
                        }
                    }
                    else
                    {
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Quá thời gian xử lý.\r\n");
                        return "3|||||Quá thời gian xử lý.";
                    }
                }
            }
            catch(System.Exception ex)
            {
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + ex + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            // Reached when the service reported a status other than 1 or 5.
            return "2|||||Không kiểm tra được hóa đơn.";
        }
        #endregion

        #region Huy Invoice
        /// <summary>
        /// Cancels the batch's invoice if the service still has it as current, then mirrors the
        /// outcome onto every ET=3 row of the batch and logs it with Op 'D'. It returns
        /// "MsgRet|status|message|updateFlag|logFlag", where MsgRet is OK only after a cancellation
        /// or when the invoice was already cancelled.
        /// </summary>
        public string cancelEinv(string batch, string TrTab, string noteHuy, StringBuilder sbLog)
        {
            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Hủy HDDT----------***\r\n");
            Int64 trID = 0;
            string invKey = "";
            //Call api kiem tra hoa don
            string retStatus = checkEinv(batch, TrTab, ref trID, ref invKey,sbLog);
            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi kiểm tra HĐ: " + retStatus + "\r\n");
            string[] vals = retStatus.Split('|');
            string upSql = "";
            string ermMsg = "";
            string sqlTmp = "";
            string MsgRet = "ERR";
           
            int invStatus = 11;
            // Int32.TryParse writes 0 when parsing fails, so a non-numeric status is handled as
            // "not found". The else branch below runs only when the status text is exactly 11.
            Int32.TryParse(vals[0], out invStatus);

            if (invStatus != 11)
            {
                
                switch(invStatus)
                {
                    
                    case 0: // Hoa don khong ton tai hoac chua he dong bo du lieu
                        // The invoice is unknown to the service, so its status is cleared with
                        // u4=NULL.
                        upSql = "u4=NULL";
                        ermMsg = "Hóa đơn điện tử không tồn tại.";
                        break;
                    case 1: //Hoa don dang hien hanh. //Huỷ hoá đơn
                        string sl1 = vals[1];
                        string sl2 = vals[2];
                        string sl3 = vals[3];

                        // The cancel request carries the invoice key, both credential pairs and
                        // the caller's note.
                        xmlCancel xml = new xmlCancel(acctN, acctP, invKey, usrN, usrP, noteHuy);
                        string pbs = xml.getCancelParams();

                        string retC = "";
                        string retTmp = "";
                        int loop = timeCnt;
                        // Here the roles are reversed compared with checkEinv: retC receives the
                        // reply and retTmp the send error. The loop retries while the reply is
                        // empty.
                        while ((loop--) > 0 && retC == "")
                        {
                            retC = WebUtils.CallWebService(ref endPointCancel, ref xmlns, ref cancelFunc, ref pbs, timeOut, ref retTmp, sbLog);
                        }
                        sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi dữ liệu hủy hóa đơn web service trả về: " + retC + "\r\n" + retTmp + "\r\n");
                        // Send error text takes priority over any reply and gives status 12.
                        if (retTmp != "")
                        {
                            ermMsg = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                            upSql = "u4=-3";
                            invStatus = 12;
                        }
                        else
                        { 
                            if (retC != "")
                            {
                                if (retC.Substring(0, 2) == "OK")
                                {
                                    // The cancel date is the text after ':' in the OK reply.
                                    string dTemp1 = retC.Split(':')[1];
                                    string dTemp2 = WebUtils.VNPTDate2AyDate(ref dTemp1);
                                    long  dTemp3 = WebUtils.DateParse(ref dTemp2);


                                    // Stores the series, number and publish date from the lookup,
                                    // plus the cancel date from this reply. sqlNumber writes NULL
                                    // when the publish date is not numeric.
                                    upSql = "u4=0, i11='" + sqlText(sl1) + "', i12='" + sqlText(sl2) + "', i5=" + sqlNumber(sl3) + ", i6=" + dTemp3.ToString() + "";

                                    ermMsg = "Hủy hóa đơn điện tử thành công.";
                                    MsgRet = "OK";
                                }
                                else
                                {
                                    // A non-OK reply gives status 9, and the reply text is
                                    // included in the message.
                                    ermMsg = "Kiểm tra lại xử lý sự cố. " + retC; 
                                    upSql = "u4=-3";
                                    invStatus = 9;
                                }
                            }
                            else
                            {
                                // No reply after all attempts gives status 3.
                                ermMsg = "Quá thời gian xử lý.";
                                upSql = "u4=-3";
                                invStatus = 3;
                            }
                        }
                        break;
                    case 5: // Hoá đơn đã hủy
                        ermMsg = "Hóa đơn điện tử đã hủy.";
                        string sl5 = vals[1];
                        string sl6 = vals[2];
                        string sl7 = vals[3];
                        string sl8 = vals[4];
                        // The service already shows the invoice as cancelled, so both dates from
                        // the lookup are stored and the result counts as OK.
                        upSql = "u4=0, i11='" + sqlText(sl5) + "', i12='" + sqlText(sl6) + "', i5=" + sqlNumber(sl7) + ", i6=" + sqlNumber(sl8) + "";
                        MsgRet = "OK";
                        break;
                    case 2:// Lỗi không xác định được trạng thái
                    case 3: // Lỗi timeout
                        // These statuses reuse the lookup's own message in field 5 and mark the
                        // rows with u4=-3.
                        ermMsg = vals[5];
                        upSql = "u4=-3";
                        break;
                    case 4:
                        ermMsg = vals[5];
                        upSql = "u4=-3";
                        break;
                    case 6:
                        ermMsg = vals[5];
                        upSql = "u4=-3";
                        break;
                    case 7:
                        ermMsg = vals[5];
                        upSql = "u4=-3";
                        break;
                    case 10:
                        ermMsg = vals[5];
                        upSql = "u4=-3";
                        break;
                    default:
                        break;
                }
            }
            else
            {
                ermMsg = "Lỗi khi check HĐ.";
                upSql = "u4=-3";
            }
            // Lấy update sql, lấy retStatus vào return

            byte U4 = 1;
            // Both flags are returned as the last two fields: 1 when the write succeeded, 0 when
            // it threw.
            byte logUp = 1;

            try
            {
                // The update touches every ET=3 row of the batch, a wider set than the rows
                // checkEinv selects.
                string sql = "Update " + TrTab + " Set " + upSql + " Where ET=3 And B = " + batch;
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL update: " + sql + "\r\n");
                bool SQLResult = true;
                string SQLErrs = ""; string SQLMsgs = ""; string act = "U"; string _TrTab = TrTab; long I = -1;
                databasesys.SQLExec(ref RS, ref sql, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref _TrTab, ref I, ref act);
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thành công.\r\n");

            }
            catch (Exception ex)
            {
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thất bại\r\n" + ex + "\r\n");
                U4 = 0;
            }
            

            try
            {
                // add log cho EInvLog
                string remark = MsgRet + "|" + invStatus.ToString() + "|" + ermMsg ;

                // ercode is the final invStatus, so codes 9, 12 and 3 set during cancellation are
                // logged. Example remark: OK|1|<message>.
                sqlTmp = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) " +
                                    " Values(" + batch + "," + invStatus.ToString() + "," + WebUtils.SQLgetDate().ToString() +
                                    ",'" + sqlText(remark) + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + WebUtils.SQLgetDate().ToString() + ")";
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL insert: " + sqlTmp + "\r\n");
                bool SQLResult = true;
                string SQLErrs = ""; string SQLMsgs = ""; string act = "I"; string _TrTab = "EINVLog"; long I = -1;
                databasesys.SQLExec(ref RS, ref sqlTmp, ref SQLResult, ref SQLErrs, ref SQLMsgs, ref _TrTab, ref I, ref act);
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thành công.\r\n");
            } catch (System.Exception ex)
            {
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thất bại\r\n" + ex + "\r\n");
                logUp = 0;
            }

            sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về khi hủy HĐ: " + MsgRet + "|" + invStatus.ToString() + "|" + ermMsg + "|" + U4.ToString() + "|" + logUp.ToString() + "\r\n");
            // Example of a successful cancellation: "OK|1|<message>|1|1".
            return MsgRet + "|" + invStatus.ToString() + "|" + ermMsg + "|" + U4.ToString() + "|" + logUp.ToString();
        }
        #endregion

        #region Co ban
        //Lấy điều kiện update
        private string getInvKey(string TrTab, string batch, Recordset RS)
        {
            string updSqlInv = "";
            Int64 einvDt = 0;
            try
            {
                // Returns the encoded key of the batch's first qualifying row at this store, or ""
                // when there is no such row or the query fails; the thrown exception is only there
                // to reach the empty result.
                string sql = "Select I INVKEY, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And i14 is not null And B=" + batch + " And Dst=" + POS + " Order By I";
                RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (!RS.EOF)
                {
                    einvDt = !(RS.Fields["INVDATE"].Value is DBNull) ? Int64.Parse(RS.Fields["INVDATE"].Value.ToString()) : 0;
                    updSqlInv = !(RS.Fields["INVKEY"].Value is DBNull) ? WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString()), einvDt, COMPANY) : "";
                }
                else
                {
                    throw new Exception();
                }
            }
            catch
            {
               
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return updSqlInv;
        }


        /// <summary>
        /// Builds the statement that marks the batch's first qualifying row at this store as
        /// failed, with the given U4 and EINVERROR in i11 and i12. It returns "" when no row
        /// matches or the query fails. Example: U4 "22" and row 501 give "Update &lt;table&gt; Set
        /// U4=22, i11='EINVERROR',i12='EINVERROR' Where I In (501)".
        /// </summary>
        private string getSqlUpdate(string TrTab, string batch, Recordset RS, string U4 = "3", StringBuilder sbLog = null)
        {
            // Callers may omit the log; entries then go to a throwaway builder.
            sbLog = sbLog == null ? new StringBuilder() : sbLog;
            string sql = "", key= "";
            try
            {
                string selSql = "Select I, N, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And i14 is not null And B=" + batch + " And Dst=" + POS + " Order By I";
                RS.Open(selSql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (!RS.EOF)
                {
                    string invSeri = !(RS.Fields["N"].Value is DBNull) ? RS.Fields["N"].Value.ToString() : "";
                    Int64 einvDt = !(RS.Fields["INVDATE"].Value is DBNull) ? Int64.Parse(RS.Fields["INVDATE"].Value.ToString()) : 0;
                    key = !(RS.Fields["I"].Value is DBNull) ? RS.Fields["I"].Value.ToString() : "";
                    sql = "Update " + TrTab + " Set U4=" + U4 + ", i11='EINVERROR',i12='EINVERROR' Where I In (" + key + ")";
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "SQL: " + sql + "\r\n");
                }
            }
            catch(Exception ex)
            {
                sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi lấy SQL: " + ex + "\r\n");
            } finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return sql;
        }
        #endregion

        #region STATIC CLASS
        /// <summary>
        /// Static lookup that opens its own recordset on conn and takes the most recent row (by D)
        /// whose I14 equals the given tax code. It returns the I13, I15 and I17 values joined as
        /// "a|b|c", with NULL or the literal text "null" in any case becoming "". With no row or on
        /// error it returns "", which callers cannot tell apart.
        /// </summary>
        public static string getMST(string mst, string TrTab, Connection conn)
        {
            Recordset RS = new RecordsetClass();
            RS.ActiveConnection = conn;
            string kh = "";
            string dchi = "";
            string mail = "";
            // The tax code goes through sqlText because it is placed inside a quoted literal.
            string sql = "SELECT TOP 1 I14 mst, I13 khach, I15 diaChi, I16 ngMua, I17 mail FROM " + TrTab + " Where I14='" + sqlText(mst) + "' Order By D Desc";
            try
            {
                RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                if (!RS.EOF)
                {
                    kh = !(RS.Fields["KHACH"].Value is DBNull) ? (RS.Fields["KHACH"].Value.ToString().ToLower() != "null" ? RS.Fields["KHACH"].Value.ToString() : "") : "";

                    dchi = !(RS.Fields["DIACHI"].Value is DBNull) ? (RS.Fields["DIACHI"].Value.ToString().ToLower() != "null" ? RS.Fields["DIACHI"].Value.ToString() : "") : "";

                    string ngm = !(RS.Fields["NGMUA"].Value is DBNull) ? (RS.Fields["NGMUA"].Value.ToString().ToLower() != "null" ? RS.Fields["NGMUA"].Value.ToString() : "") : "";

                    mail = !(RS.Fields["MAIL"].Value is DBNull) ? (RS.Fields["MAIL"].Value.ToString().ToLower() != "null" ? RS.Fields["MAIL"].Value.ToString() : "") : "";

                    return kh + "|" + dchi + "|" + mail;
                }
                else
                {
                    throw new Exception();
                }
            }
            catch
            {
                return "";
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
        }
        /// <summary>
        /// One-call creation: builds an instance, which loads configuration, runs CreateInvoice and
        /// copies the accumulated log into log. trType and sysU are passed through; sysU becomes
        /// the user id written to EINVLog.
        /// </summary>
        public static string createInvVNPT(string sqlCommand, string trType, string trTab, string batch, string sysU, string posID, string companyID, string wShiftID, Connection conn, ref string log)
        {
            StringBuilder sbLog = new StringBuilder();
            EInvoiceServiceForSELRITRO tmp = new EInvoiceServiceForSELRITRO(sysU, posID, companyID, wShiftID, conn, sbLog);
            string retValue = tmp.CreateInvoice(trType, batch,  sqlCommand, trTab, sbLog);
            log = sbLog.ToString();
            return retValue;
        }
        #endregion

        #region Hoa don khac thang, chung to > 30 ngay

        /// <summary>
        /// Returns true when an invoice already issued (U4 = 0) on this batch's series at this
        /// store carries a date at or after the bound derived from this batch's date. In that case
        /// the batch is issued on the alternate series so invoice dates stay in order. Errors and
        /// empty results return false.
        /// </summary>
        private bool checkInvDate(string TrTab, string batch, Recordset RS, StringBuilder sbLog)
        {
            // Joins the batch rows to EInvSeri on TT and store to find the series currently
            // assigned; only the first row is used.
            string sql = @"
                                    Select D, S.C From " + TrTab + @"  T
                                    Inner Join EInvSeri S On S.TT = T.TT And T.Dst = S.POS
                                    Where B=" + batch;
            sbLog.Append("\n" + sql + "\n");
            try
            {
                RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                if (!RS.EOF)
                {

                    string d    = !(RS.Fields["D"].Value is DBNull) ? RS.Fields["D"].Value.ToString() : "0";
                    string eSeri = !(RS.Fields["C"].Value is DBNull) ? RS.Fields["C"].Value.ToString() : "";

                    // Closed early so the second query can reuse the same recordset.
                    if (RS.State != 0) { RS.Close(); }

                    // The series code is compared with i11, where successful creations store the
                    // series.
                    sql = @"
                                    select I From " + TrTab + @" 
                                    where ET=3 And Left(WaterClass,3)='333' 
                                    And i14 is not null And U4 = 0
                                    And Dst=" + POS + @"
                                    And D>=" + WebUtils.convertToNext0Hour(d).ToString() + @"
                                    And i11='" + eSeri + "'";
                    sbLog.Append("\n" + sql + "\n");
                    RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);
                    if (!RS.EOF)
                    {
                        return true;
                    }

                }
            }
            catch(System.Exception ex )
            {
                sbLog.Append("\n" + ex + "\n");
                return false;
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return false;
        }
        /// <summary>
        /// Returns true when the first row of the batch is dated on a later calendar day than
        /// today. It returns false for today, earlier days, no rows or any error.
        /// </summary>
        private bool checkDay(string TrTab, string batch, Recordset RS, StringBuilder sbLog)
        {

            string sql = "Select Top 1 D From " + TrTab + "  where B=" + batch;
            try
            {

                RS.Open(sql, Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, -1);

                if (!RS.EOF)
                {

                    string d = !(RS.Fields["D"].Value is DBNull) ? RS.Fields["D"].Value.ToString() : "0";

                    // Both dates go through a dd/MM/yyyy string and back, which drops the time of
                    // day so only whole calendar days are compared.
                    DateTime dtmp = DateTime.ParseExact(WebUtils.DateStrVN(long.Parse(d)), "dd/MM/yyyy", CultureInfo.InvariantCulture);
                    
                    DateTime nTmp = DateTime.ParseExact(DateTime.Now.ToString("dd/MM/yyyy"), "dd/MM/yyyy", CultureInfo.InvariantCulture);

                    TimeSpan ts = dtmp - nTmp;
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ngày chứng từ AY: " + d + "\r\n");

                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chênh lệch ngày: " + ts.Days + "\r\n");
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ngày hệ thống: " + nTmp + "\r\n");
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ngày chứng từ: " + WebUtils.DateTimeStrVN(long.Parse(d)) + "\r\n");
                    sbLog.Append(System.DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ngày chứng từ: " + dtmp.Day + "/" + dtmp.Month + "\r\n");

                    // Example: a document dated tomorrow gives ts.Days 1 and returns true; a
                    // document dated today at any hour gives 0 and returns false.
                    if (ts.Days > 0)
                    {
                        return true;
                    }
                    
                }
            }
            catch
            {
                // A parse or query failure is treated as "date is fine", so creation continues.
                return false;
            }
            finally
            {
                if (RS.State != 0)
                {
                    RS.Close();
                }
            }
            return false;


        }
        #endregion
    }
}
