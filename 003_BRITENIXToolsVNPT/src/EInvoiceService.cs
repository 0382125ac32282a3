/*
 * Issues, looks up, cancels and exports electronic invoices for one batch of sales documents
 * through calls to an e-invoice web service made with WebUtils.CallWebService, and writes each
 * outcome back to the source document table and to EINVLog. The constructor reads credentials,
 * endpoint URLs and switches from the database into fields. Any failure there is stored in a
 * field, and CreateInvoice and CreateInvoiceMTT rethrow it later. Each create path first calls its
 * check method for the batch: only a "does not exist" answer leads to building and posting a new
 * invoice, while an invoice that already exists just has its serial, number and date copied back.
 * One shared recordset serves every query and is opened and closed step by step, so calls on one
 * instance must run one at a time; results travel as pipe-separated strings whose first field is a
 * status code.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using System.Web;
using BRITENIX.Utilities.VNPT;
using BRITENIX.Models.EInvoice.VNPT;
using ADODB;

namespace BRITENIX.Tools.VNPT
{
    /// <summary>
    /// Holds configuration loaded once in the constructor plus mutable state (shift, series, flags,
    /// SOAP function names) that the create, check and cancel methods read and change. One instance
    /// therefore serves one POS and company, and its calls must not overlap, because they all share
    /// the same recordset and fields.
    /// </summary>
    public class EInvoiceService
    {
        /// <summary>
        /// Set from einv_onlyDate. When true, the non-MTT create path formats the invoice date with
        /// DateStrVN (date only) instead of DateTimeStrVN; the MTT path always uses the date-only
        /// form.
        /// </summary>
        public bool arisingOnlyDate = false;
        /// <summary>
        /// POS and COMPANY are pasted into SQL text without quotes, so they must already be valid
        /// SQL literals such as numeric ids. WSHIFT may hold the sentinel GETFROMSQL, which the
        /// create paths replace with the WShift column of the document query. WSHIFTCODE is built
        /// from the shift's C and Ca columns and only feeds the sale-log entries.
        /// </summary>
        public string POS, COMPANY, WSHIFT, WSHIFTCODE;
        /// <summary>
        /// Single recordset bound to the caller's connection and reused by every query and SQLExec
        /// call in the class. Each step closes it before the next one opens it, and the finally
        /// blocks close it after a failure, which is why calls on one instance cannot overlap.
        /// </summary>
        ADODB.Recordset RS;
        #region einvoice
        /// <summary>
        /// Any non-empty einv_copyPAmt2PTotal value makes each product's Total the pre-tax line
        /// amount THHOA, replacing whatever the Product constructor set, in both create paths.
        /// </summary>
        public string copyPAmountToPTotal = "";
        /// <summary>
        /// Filled from einv_taxcode and then overridden by column C of EINVSign. Besides being
        /// required by validation, it replaces the [=SIGN] placeholder in every URL read from
        /// sysparams.
        /// </summary>
        public string eSign = "";
        /// <summary>
        /// Account name and decrypted password sent as Account and ACpass in create and cancel
        /// requests; EINVSign values override the EINVInfo ones.
        /// </summary>
        public string acctN = "";
        public string acctP = "";
        /// <summary>
        /// Web-service user name and decrypted password, sent with every create, check, cancel and
        /// export call. These four credentials and eSign must all be non-empty or configuration
        /// fails.
        /// </summary>
        public string usrN = "";
        public string usrP = "";
        public string posC = "";
        public string posName = "";
        public string posAddr = "";
        /// <summary>
        /// Company name and address from MD.Company plus the parent company's name (N9), copied
        /// into each non-MTT invoice and into the sale-log entries.
        /// </summary>
        public string CompName = "";
        public string CompAddr = "";
        public string CompParent = "";
        /// <summary>
        /// User id written as SysU in every EINVLog row; it is inserted into SQL unquoted.
        /// </summary>
        public string U = "";
        /// <summary>
        /// From einv_len and passed to EInvNumber when formatting the invoice number stored in i12;
        /// stays 0 when the setting is absent.
        /// </summary>
        int einvLength;
        /// <summary>
        /// Pattern and series for the current invoice, read from the INVMaster and Seri columns of
        /// the document query on each create call. einvSeri may then be swapped for einvExSeri when
        /// the shift counts as old.
        /// </summary>
        string einvSeri;
        string einvTT;
        string einvPattern;
        /// <summary>
        /// Alternate series, pattern and TT. einvExSeri starts from einv_seri, but each create call
        /// that reads a document overwrites it with that document's SeriOp column.
        /// </summary>
        string einvExSeri;
        string einvExTT;
        string einvExPattern;
        /// <summary>
        /// Per-call timeout handed to CallWebService and the number of attempts in the retry loops.
        /// einv_timeout and einv_timecnt override them; a NULL einv_timeout falls back to 5000
        /// rather than to this initializer.
        /// </summary>
        int timeOut = 3 * 1000;
        int timeCnt = 3;
        /// <summary>
        /// SOAP namespace handed to every CallWebService call; einv_xmlns overrides it only when
        /// the stored value is not NULL.
        /// </summary>
        string xmlns = "http://tempuri.org/";
        /// <summary>
        /// Holds the failure raised while reading configuration. The constructor never throws, so
        /// CreateInvoice and CreateInvoiceMTT rethrow this first and turn it into an error 29
        /// result.
        /// </summary>
        Exception exception;
        /// <summary>
        /// Marks the invoice's shift as closed or past; when true and a SeriOp value exists, that
        /// series replaces einvSeri. The field keeps its value between calls on the same instance.
        /// </summary>
        bool isOldWS = false;
        /// <summary>
        /// Chooses the _nd123 URL keys in configuration, swaps the roles of the Buyer and CusName
        /// columns, and makes each product carry TTIEN plus separate pre-tax, tax and rate values.
        /// </summary>
        bool isDecreeNo123 = false;
        /// <summary>
        /// Decimal places for line quantities; getDigitNumber can override it at the start of each
        /// create call, while prices always use 4 places.
        /// </summary>
        int digitNumber = 2; // Làm tròn hai số sau dấu phẩy
        /// <summary>
        /// Only this default value lets CreateInvoice and CreateInvoiceMTT build a new invoice;
        /// with any other value a status-0 check produces an empty result string.
        /// </summary>
        public string EINVService = "VNPT";
        /// <summary>
        /// Endpoints loaded from sysparams class 79 with [=SIGN] already replaced. The fields with
        /// the MTT suffix are used only by the methods with the MTT suffix.
        /// </summary>
        string urlComCodeCheckData;
        string urlCrossCheckData;
        string urlImportAndPublishInv;
        string urlcancelInv;
        string urlconvertForVerifyFkey;
        string urllistInvByCusFkey;
        string urlgetInvViewFkeyNoPay;
        string urlUpdateCus;
        string urlImportAndPublishInvMTT;
        string urlcancelInvMTT;
        string urllistInvByCusFkeyMTT;
        string urlgetInvViewFkeyNoPayMTT;
        #endregion

        #region xmlCreateParams
        /// <summary>
        /// SOAP function name for the non-MTT create call. It is a field, and createInvoiceVNPTMTT
        /// overwrites it, so after an MTT create the same instance sends the MTT name from
        /// createInvoiceVNPT as well.
        /// </summary>
        string createFunc = "ImportAndPublishInv";
        #endregion xmlCreateParams
        #region xmlCheckParams
        /// <summary>
        /// checkEinvMTT resets this to the same name before each use, so both check paths send
        /// listInvByCusFkey.
        /// </summary>
        string checkInvFunc = "listInvByCusFkey";
        #endregion xmlCheckParams
        #region xmlCancelParams
        /// <summary>
        /// cancelEinvMTT overwrites this with cancelInvNoPay, after which cancelEinv on the same
        /// instance also sends that name.
        /// </summary>
        string cancelFunc = "cancelInv";
        #endregion xmlCancelParams

        // Vì la hàm static nên phải truyền conn vào khi tạo object
        public EInvoiceService(string U, string POS, string COMPANY, string WSHIFT, ADODB.Connection conn, StringBuilder sbLog)
        {
            // The identity values are stored before configuration is read, because
            // readConfigEINVVNPT builds its POS, company and signature queries from them.
            this.U = U;
            this.POS = POS;
            this.COMPANY = COMPANY;
            this.WSHIFT = WSHIFT;

            // The recordset uses the caller's connection and never opens one of its own, so that
            // connection must stay open for as long as the object is used.
            RS = new ADODB.Recordset();
            RS.ActiveConnection = conn;
            // Loads every setting now; failures are captured in the exception field instead of
            // being thrown, so construction always succeeds.
            readConfigEINVVNPT(sbLog);
        }
        /// <summary>
        /// The finalizer only drops the recordset reference; the connection belongs to the caller
        /// and is left alone.
        /// </summary>
        ~EInvoiceService()
        {
            RS = null;
        }

        /// <summary>
        /// Escapes a value for a single-quoted SQL literal by doubling each quote, and maps null to
        /// an empty string, so O'Hara becomes O''Hara. Only text values go through it; ids, dates
        /// and codes are concatenated raw.
        /// </summary>
        private static string SqlText(string value)
        {
            return (value ?? "").Replace("'", "''");
        }

        /// <summary>
        /// Reads configuration in layers: EINVInfo key/value rows, then EINVSign signature rows
        /// that override credentials, then the flag that picks the _nd123 URL keys, then the URLs
        /// themselves, then POS and company details, and finally validation. Any exception,
        /// including its own validation errors, is stored in the exception field, and only success
        /// writes a line to sbLog.
        /// </summary>
        private void readConfigEINVVNPT(StringBuilder sbLog)
        {
            try
            {
                // lấy thông số chung
                try
                {
                    // Each C names a setting and N holds its value. Keys not listed in the switch
                    // are ignored, and a later row with the same key overwrites an earlier one.
                    string qry = "Select C, N From EINVInfo";
                    // Every Open reuses the shared recordset, so each query here must be closed
                    // before the next one opens; the finally blocks close it when an exception
                    // left it open.
                    RS.Open(qry, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    while (!RS.EOF)
                    {
                        switch (RS.Fields["C"].Value.ToString())
                        {
                            case "einv_user":
                                usrN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_upass":
                                // Passwords are stored encrypted and are decrypted here, so usrP
                                // and acctP hold the plain form used in requests.
                                usrP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_acctn":
                                acctN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_acctp":
                                acctP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_timeout":
                                // int.Parse throws on a non-numeric value, which aborts the whole
                                // read and surfaces as the fixed general-settings error.
                                timeOut = RS.Fields["N"].Value is DBNull ? 5000 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_len":
                                einvLength = RS.Fields["N"].Value is DBNull ? 0 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_xmlns":
                                xmlns = RS.Fields["N"].Value is DBNull ? xmlns : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_timecnt":
                                timeCnt = RS.Fields["N"].Value is DBNull ? 3 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_pattern":
                                einvExPattern = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_seri":
                                einvExSeri = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_tt":
                                einvExTT = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_taxcode":
                                eSign = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                                case "einv_copyPAmt2PTotal":
                                copyPAmountToPTotal = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                        case "einv_onlyDate":
                                // Any non-empty N, even 0, turns date-only mode on; only NULL or
                                // empty leaves it off.
                                arisingOnlyDate = string.IsNullOrEmpty(RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString()) ? false : true;
                                break;
                        }
                        RS.MoveNext();
                    }
                    RS.Close();
                    // S1 is the signature row for this POS and S2 the global row with pos NULL.
                    // Both carry the constant TT=1, so the full join pairs them, and each Coalesce
                    // picks the POS value column by column. Example: if the POS row has C set but
                    // VAR1 NULL and the global row has VAR1 set, the result combines the POS's C
                    // with the global AcctP.
                    string qry2 = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP From(Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS + ") S1 Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                    RS.Open(qry2, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    // With no matching row the EINVInfo values stay in place; with several rows
                    // the last one wins. AcctN has no '' fallback, but a DBNull value prints as an
                    // empty string.
                    while (!RS.EOF)
                    {
                        // All five values are taken from the signature row even when they are
                        // empty, so a row whose column is NULL on both sides clears the EINVInfo
                        // value and the validation below fails.
                        eSign = RS.Fields["C"].Value.ToString();
                        acctN = RS.Fields["AcctN"].Value.ToString();
                        // Encrypted in the same way as the EINVInfo passwords.
                        acctP = BosBase.BUtils.TBTDecrypt(RS.Fields["AcctP"].Value.ToString());
                        usrN = RS.Fields["UserN"].Value.ToString();
                        usrP = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                        RS.MoveNext();
                    }
                    RS.Close();

                    string sqlCom = "Select C,sysvalue From MD.sysparams where paramClass=79 and C='einv_nd123_list_Company'";
                    RS.Open(sqlCom, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    // The company list may be separated by commas, semicolons, spaces or bars, and
                    // empty parts are dropped: "01, 05|07" gives 01, 05 and 07, so a COMPANY of
                    // "05 " matches after Trim.
                    if (!RS.EOF && Array.IndexOf(RS.Fields["sysvalue"].Value.ToString().Split(new[] { ',', ';', ' ', '|' }, StringSplitOptions.RemoveEmptyEntries), COMPANY.Trim()) >= 0)
                    {
                        isDecreeNo123 = true;
                    }
                    RS.Close();

                    //check theo POS trong EInvCfg
                    try
                    {
                        // A POS-level row in EinvCfg also switches the flag on. Errors from this
                        // query are swallowed, so a missing table leaves the flag as the company
                        // list set it.
                        string check = "Select * From EinvCfg Where EinvVersion=1 And POS =" + POS;
                        RS.Open(check, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                        if (!RS.EOF)
                        {
                            isDecreeNo123 = true;
                        }
                        RS.Close();
                    }
                    catch { }
                    finally
                    {
                        if (RS.State != 0) RS.Close();
                    }
                    
                    
                    // Reads every class 79 parameter and keeps only those whose key matches the
                    // chosen suffix; other rows are skipped.
                    string qry3 = "Select C,sysvalue From MD.sysparams where paramClass=79";
                    RS.Open(qry3, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    while (!RS.EOF)
                    {
                        string key = RS.Fields["C"].Value.ToString();
                        // With the flag off, both the regular and the MTT branch look for
                        // einv_url_* keys, so the MTT endpoints receive the same URLs as the
                        // regular ones. With it on, they use einv_nd123_url_* and
                        // einv_nd123MTT_url_* respectively.
                        string nd123 = isDecreeNo123 ? "_nd123" : "";
                        // Every value has the signature code substituted for [=SIGN], so eSign
                        // must be known before this loop, which the earlier EINVSign read
                        // provides.
                        string config = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);

                        // Exact, case-sensitive key comparison; a key with any other spelling or
                        // suffix is ignored.
                        if (key == $"einv{nd123}_url_ComCodeCheckData")
                        {
                            urlComCodeCheckData = config;
                        }
                        else if (key == $"einv{nd123}_url_CrossCheckData")
                        {
                            urlCrossCheckData = config;
                        }
                        else if (key == $"einv{nd123}_url_ImportAndPublishInv")
                        {
                            urlImportAndPublishInv = config;
                        }
                        else if (key == $"einv{nd123}_url_cancelInv")
                        {
                            urlcancelInv = config;
                        }
                        else if (key == $"einv{nd123}_url_convertForVerifyFkey")
                        {
                            urlconvertForVerifyFkey = config;
                        }
                        else if (key == $"einv{nd123}_url_listInvByCusFkey")
                        {
                            urllistInvByCusFkey = config;
                        }
                        else if (key == $"einv{nd123}_url_getInvViewFkeyNoPay")
                        {
                            urlgetInvViewFkeyNoPay = config;
                        }
                        else if (key == $"einv{nd123}_url_UpdateCus")
                        {
                            urlUpdateCus = config;
                        }

                        // The suffix is recomputed for the second set of keys, so one row can fill
                        // both a regular and an MTT endpoint when the flag is off.
                        nd123 = isDecreeNo123 ? "_nd123MTT" : "";
                        if (key == $"einv{nd123}_url_ImportAndPublishInv")
                        {
                            urlImportAndPublishInvMTT = config;
                        }
                        else if (key == $"einv{nd123}_url_cancelInv")
                        {
                            urlcancelInvMTT = config;
                        }
                        else if (key == $"einv{nd123}_url_listInvByCusFkey")
                        {
                            urllistInvByCusFkeyMTT = config;
                        }
                        else if (key == $"einv{nd123}_url_getInvViewFkeyNoPay")
                        {
                            urlgetInvViewFkeyNoPayMTT = config;
                        }

                        RS.MoveNext();
                    }
                    RS.Close();

                }
                catch
                {
                    // Replaces the original exception with a fixed message, so the underlying
                    // cause of a general-settings failure does not reach the caller.
                    throw new Exception("Lỗi khi lấy thông số chung để tạo HĐĐT");
                }
                finally
                {
                    // Closes the recordset if a query failed mid-way, so the POS and company reads
                    // below can open it.
                    if (RS.State != 0) RS.Close();
                }
                // Lấy thông tin cửa hàng
                try
                {
                    // POS is used as the row id; a missing row leaves posC, posName and posAddr
                    // empty without raising an error.
                    string qry = "Select * From POS Where I=" + POS;
                    RS.Open(qry, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        // NULL columns become empty strings.
                        posC = RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString();
                        posName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        posAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                    }
                    RS.Close();
                    // Lấy thông tin công ty
                    string qry2 = "Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + COMPANY;
                    // The self-join supplies the parent company's name as N9, with '' when there
                    // is no parent.
                    RS.Open(qry2, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        CompName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        CompAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                        CompParent = !(RS.Fields["N9"].Value is DBNull) || RS.Fields["N9"].Value.ToString() != "3" ? RS.Fields["N9"].Value.ToString() : "";
                    }
                    RS.Close();
                }
                catch
                {
                    // As with the general settings, the original error is replaced by a fixed
                    // message.
                    throw new Exception("Lỗi khi lấy thông tin cửa hàng, công ty");
                }
                finally
                {
                    if (RS.State != 0)
                        RS.Close();
                }
                // The checks run in order, and only the first failure's message is kept; it
                // reaches the exception field through the outer catch.
                if (acctN == "" || acctP == "" || usrN == "" || usrP == "" || eSign == "")
                {
                    throw new Exception("Dữ liệu chữ ký số sai hoặc chưa khai báo chữ ký số cho " + posName);
                }
                else if (this.urlImportAndPublishInv == "")
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }
                else if (this.urllistInvByCusFkey == "")
                {
                    throw new Exception("Chưa khai báo url kiểm tra EInvoice!");
                }
                else if (this.urlcancelInv == "")
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }
                // Reached only when every check passes; a failure writes nothing to sbLog.
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông số cấu hình E-Invoice\r\n");
            }
            catch (Exception x)
            {
                // Caught here rather than thrown so the constructor succeeds. The create methods
                // rethrow it, while the check, cancel and export methods run with whatever fields
                // were set.
                exception = x;
            }
        }
      
        /// <summary>
        /// Entry point for one batch. It asks the service whether an invoice already exists for the
        /// batch's key and acts on the status code: 0 builds a new invoice, 1 copies the existing
        /// serial, number and date onto the document, and lookup failures become an ERR string
        /// whose two trailing flags are 0. Status 5 matches no case and yields an empty string. Any
        /// exception, stored configuration errors included, marks the document failed, logs code 29
        /// and returns ERR|29|message|key|updated|logged.
        /// </summary>
        public string CreateInvoice(string TrType, string batch, string sqlCommand, string TrTab, StringBuilder sbLog)
        {
            string res = "";
            try
            {
                // Configuration errors surface here so they take the same failure path as runtime
                // errors.
                if (exception != null)
                {
                    throw exception;
                }
                long invID = 0;
                string invKey = "";
                string errCheck = checkEinv(batch, TrTab, ref invID, ref invKey, sbLog);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi kiểm tra HĐ: " + errCheck + "\r\n");
                // The check string has at least six fields (code, serial, number, publish date,
                // cancel date, message), so indexes 1 to 5 exist for every code it returns.
                string[] errArr = errCheck.Split('|');
                sbLog.Append(errCheck);
                int errCode;
                // A non-numeric first field leaves errCode at 0, which sends the batch down the
                // create path.
                int.TryParse(errArr[0], out errCode);
                // if not exist then create new einoice
                if (errCode != 11)
                {
                    switch (errCode)
                    {
                        case 0:
                            {
                                if (EINVService == "VNPT")
                                {
                                    // createInvoiceVNPT returns its own pipe-separated result,
                                    // which is passed through unchanged.
                                    res = createInvoiceVNPT(sqlCommand, TrTab, batch, sbLog);
                                }
                                break;
                            }
                        case 1:
                            {
                                // Status 1 means the invoice exists and is current, so nothing is
                                // sent; its serial, number and publish date are copied onto the
                                // document row.
                                string einvTT = errArr[1];
                                string einvKey = errArr[2];
                                string einvDate = errArr[3];
                                // Update thông tin
                                bool checkErr = true;
                                // SQLExec takes every argument by reference, hence the locals
                                // declared for each call.
                                string msgErr = "";
                                string oldRemark = "U";
                                long oldTrID = Int64.Parse(batch);

                                // Placeholders {2} and {3} are inserted unquoted because einvDate
                                // is the numeric date from checkEinv and invID is a long; only the
                                // two text values go through SqlText.
                                string qry = "Update T2011 Set U4 = 0, i12 = '{0}', i11 = '{1}',i5 = {2} Where I In ({3}) And ET = 3";
                                qry = string.Format(qry, SqlText(einvKey), SqlText(einvTT), einvDate, invID);
                                // The statement names table T2011 directly, while TrTab and the
                                // batch are passed to SQLExec as context.
                                BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + qry);
                                // Example: serial S and number N give "CHECKOK| S |N|..." with the
                                // spaces around the serial kept.
                                res = "CHECKOK| " + einvTT + " |" + einvKey + "|Đã cập nhật hóa đơn điện tử ";
                            }
                            break;
                        case 2:
                        case 3:
                        case 4:
                        case 6:
                        case 7:
                        case 10:
                            // These codes are lookup failures. The message is field 5, and the
                            // trailing 0|0 reports that neither the document nor EINVLog was
                            // written.
                            string errMsg = errArr[5];
                            res = "ERR|" + errCode.ToString() + "|" + errMsg + "|" + invKey + "|0|0";
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Both flags start at 1 and drop to 0 when their write throws.
                int txtUpdateError = 1;
                int txtInsertEInvLog = 1;
                // The key and the error update are rebuilt from the database because the try block
                // may have failed before invKey was set.
                string invKey = getInvKey(TrTab, batch, RS);
                string qry = getSqlUpdate(TrTab, batch, RS);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");
                try
                {
                    // cập nhật lỗi
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    // Int64.Parse throws on a non-numeric batch; that exception is caught below
                    // and reported as update flag 0.
                    long oldTrID = Int64.Parse(batch);

                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    txtUpdateError = 0;
                }
                try
                {
                    // Code 29 marks a failure before any invoice was sent; T=2 and Op 'I' match
                    // the rows the create path writes.
                    qry = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + batch + ",29," + BOSL.localsetting.SQLgetDate() + ", N'ERR|29| " + SqlText(ex.Message) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate() + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "I";
                    string tabName = "EINVLog";
                    long oldTrID = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    txtInsertEInvLog = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                // The last two fields are 1 when the document update and the log insert succeeded,
                // and 0 when they threw.
                res = "ERR|29|" + ex.Message + "|" + invKey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString();

            }
            return res;
        }
        /// <summary>
        /// Builds and posts one invoice in stages: read the document rows, check the shift and pick
        /// the series, serialise the pump sale log, build the request with xmlCreate, call the
        /// service and parse its answer. A failed stage sets errCode and qry and raises stop,
        /// skipping the rest, but the document update and the EINVLog insert always run at the end.
        /// Returns createResult|code|message|fkey|updated|logged, where createResult is
        /// OKH|pattern|serial|number on success (code 999) and ERRH otherwise.
        /// </summary>
        string createInvoiceVNPT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Tạo HDDT----------***\r\n");
            #region declareParams
            string createResult = "";
            string errMsg = "";
            string funcResult = "";
            string qry = "";
            string fkey = "";
            string invID = "";
            string invNote = "";
            // Stays null until the XML stage succeeds; the post stage runs only after that stage,
            // so it is never used while null.
            xmlCreate xmlUri = null;
            // -1 means no stage has set a code yet; success sets 999.
            int errCode = -1;
            // Set to 0 when the document update or the log insert throws; returned as the last two
            // fields.
            int txtUpdateError = 1;
            int txtInsertEInvLog = 1;
            // Starts as ERRH and becomes OKH|... only when the service answers OK, so every other
            // path reports failure.
            createResult = "ERRH";
            string cusCode = "";
            string cusName = "";
            string invKHName = "";
            string cusAddr = "";
            string cusPhone = "";
            string cusTaxCode = "";
            string payMethod = "";
            string amountKCT = "";
            string taxVAT0 = "";
            string amountVAT0 = "";
            string amountVAT5 = "";
            string taxVAT5 = "";
            string amountVAT8 = "";
            string taxVAT8 = "";
            string amountVAT10 = "";
            string taxVAT10 = "";
            // Text and numeric forms of the header VAT rate: the text goes into the invoice, and
            // the number chooses which tax bucket receives the totals.
            string vAT = "";
            decimal decVAT = 0;
            string remarks = "";
            string invDateStr = "";
            string email = "";
            string comName = "";
            string comAddr = "";
            string phepchuyenTen = "";
            string refSerial = "";
            string parentCompany = "";
            string docDate = "";
            string phepchuyen = "";
            string refWShift = "";
            string posAddress = "";
            string cusEmail = "";
            string refPosID = "";
            // Carries the Base64-encoded sale log into the last Invoice argument.
            string pAmountStr = "";
            long trID = 0;
            List<Product> ListProduct = new List<Product>();
            string cqtCuc = "";
            string photdonPloai = "";
            string tthai = "";
            string vehicle = "";
            string numberPlate = "";
            string cusBankNumber = "";
            string cusBankName = "";

            // lấy vAT theo từng dòng hàng hóa
            string itemcVAT;
            #endregion

            try
            {
                // Reads the decimal count for quantities through the shared recordset, so it runs
                // before the document query opens it.
                string ds = BRITENIX.Utilities.VNPT.WebUtils.getDigitNumber(RS);
                if (!string.IsNullOrEmpty(ds.Trim()))
                {
                    digitNumber = int.Parse(ds);
                }
                // Decides whether the numberPlate column is read; when false, that column need not
                // exist in sqlCommand's result.
                var isGetNumberPlate = BRITENIX.Utilities.VNPT.WebUtils.isGetNumberPlate(RS);
                // Set by any failed stage; later stages check it and are skipped, while the
                // write-back and log always run.
                bool stop = false;
                try
                {
                    // sqlCommand comes from the caller. Every row it returns is a line item, the
                    // first row also supplies the header columns, and the rows of this batch must
                    // be adjacent.
                    RS.Open(sqlCommand, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        try
                        {
                            // GETFROMSQL asks for the shift id to come from the WShift column. If
                            // that column is missing the error is ignored and WSHIFT keeps the
                            // sentinel, which the shift query below then receives as its id.
                            if (WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                            {
                                try
                                {
                                    WSHIFT = RS.Fields["WShift"].Value is DBNull ? "" : RS.Fields["WShift"].Value.ToString();
                                }
                                catch
                                {

                                }
                            }
                            // Prefixing the company code keeps customer codes distinct across
                            // companies: company 05 and customer 123 give 05.123. A NULL customer
                            // stays empty without a prefix.
                            cusCode = RS.Fields["CusCode"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["CusCode"].Value.ToString();
                            // Buyer and CusName trade places between the two invoice formats.
                            if (isDecreeNo123)
                            {
                                cusName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                                invKHName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                            }
                            else
                            {
                                cusName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                                invKHName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                            }
                            cusAddr = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                            cusPhone = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                            cusTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                            payMethod = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            // VatPerc INVC becomes -1, and any number is rounded to a whole rate
                            // with banker's rounding (8.5 gives 8, 10.00 gives 10). decVAT uses
                            // -999 for NULL, which fills no bucket below.
                            vAT = RS.Fields["VatPerc"].Value is DBNull ? "" : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1";
                            decVAT = RS.Fields["VatPerc"].Value is DBNull ? -999 : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1;
                            remarks = RS.Fields["Remarks"].Value is DBNull ? "" : RS.Fields["REMARKS"].Value.ToString();
                            if (arisingOnlyDate)
                            {
                                invDateStr = RS.Fields["InvDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateStrVN(RS.Fields["InvDate"].Value.ToString());
                            }
                            else
                            {
                                invDateStr = RS.Fields["InvDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN(RS.Fields["InvDate"].Value.ToString());
                            }
                            // Fixed to 1 by the existing convention; the email column itself goes
                            // into cusEmail.
                            email = "1"; // 1 - chỉ lưu database 2 - gửi mail
                            comName = CompName;
                            comAddr = CompAddr;
                            phepchuyenTen = posName;

                            // Document number prefixed with the company code, in the same way as
                            // customer codes.
                            refSerial = RS.Fields["DocNo"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["DocNo"].Value.ToString();
                            parentCompany = CompParent;
                            // The document date keeps its time part through DateTimeStrVN
                            // regardless of arisingOnlyDate.
                            docDate = RS.Fields["DocDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN(RS.Fields["DocDate"].Value.ToString());
                            phepchuyen = RS.Fields["INVType"].Value is DBNull ? "" : RS.Fields["INVType"].Value.ToString();
                            refWShift = WSHIFT;
                            posAddress = posAddr;
                            cusEmail = RS.Fields["email"].Value is DBNull ? "" : RS.Fields["email"].Value.ToString();
                            // Read only when the number-plate setting is on.
                            if (isGetNumberPlate)
                                numberPlate = RS.Fields["numberPlate"].Value is DBNull ? "" : RS.Fields["numberPlate"].Value.ToString();
                            cusBankName = RS.Fields["CusBankName"].Value is DBNull ? "" : RS.Fields["CusBankName"].Value.ToString();
                            cusBankNumber = RS.Fields["CusBankNo"].Value is DBNull ? "" : RS.Fields["CusBankNo"].Value.ToString();
                            refPosID = posC;
                            // trID holds the InvDate value, not an id; it feeds both the fkey and
                            // the start-of-day calculation in the shift check.
                            trID = RS.Fields["InvDate"].Value is DBNull ? 0 : long.Parse(RS.Fields["InvDate"].Value.ToString());
                            fkey = RS.Fields["InvKey"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(Int64.Parse(RS.Fields["InvKey"].Value.ToString()), trID, COMPANY);
                            einvPattern = RS.Fields["INVMaster"].Value is DBNull ? "" : RS.Fields["INVMaster"].Value.ToString();
                            einvSeri = RS.Fields["Seri"].Value is DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                            // The alternate series comes from the document and overwrites the
                            // einv_seri value on this instance.
                            einvExSeri = RS.Fields["SeriOp"].Value is DBNull ? "" : RS.Fields["SeriOp"].Value.ToString();
                            invID = RS.Fields["InvKey"].Value is DBNull ? "" : RS.Fields["InvKey"].Value.ToString();
                            // The row's N text is kept so a failure update can store it in i12.
                            invNote = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");

                            Double TienHang = 0;
                            Double TienThue = 0;
                            Double TongTien = 0;

                            // Consumes rows while B equals the batch and stops at the first row of
                            // another batch or at the end, so rows of other batches after this one
                            // are never read.
                            while (!RS.EOF && batch == RS.Fields["B"].Value.ToString())
                            {
                                string prodCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                                string prodName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                                string prodUnit = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                                // Quantity is rounded half away from zero to digitNumber places
                                // and price to 4; with 2 places 12.345 becomes 12.35. The cast
                                // needs the field to hold a decimal, and a comma decimal separator
                                // is turned into a dot.
                                string prodQty = RS.Fields["Qty"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Qty"].Value, digitNumber, MidpointRounding.AwayFromZero).ToString().Replace(",", ".");
                                string prodPrice = RS.Fields["Price"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Price"].Value, 4, MidpointRounding.AwayFromZero).ToString().Replace(",", ".");
                                // THHOA is the pre-tax amount, TVAT the tax and TTIEN the line
                                // total; NULL counts as 0.
                                Double prodAmountTru = RS.Fields["THHOA"].Value is DBNull ? 0 : Double.Parse(RS.Fields["THHOA"].Value.ToString());
                                Double prodAmountCong = RS.Fields["TVAT"].Value is DBNull ? 0 : Double.Parse(RS.Fields["TVAT"].Value.ToString());
                                Double prodAmount = RS.Fields["TTIEN"].Value is DBNull ? 0 : Double.Parse(RS.Fields["TTIEN"].Value.ToString());
                                itemcVAT = RS.Fields["VatPerc"].Value is DBNull ? "" : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1";
                                // rowType defaults to 0 when NULL and is passed to Product as the
                                // row selection.
                                string itemSelection = RS.Fields["rowType"].Value is DBNull ? "0" : RS.Fields["rowType"].Value.ToString();// add ngày 19/09/2019
                                // By default the product carries the pre-tax amount; with
                                // isDecreeNo123 set it carries the line total plus the pre-tax,
                                // tax and rate values separately.
                                Product product = new Product(prodCode, prodName, prodUnit, prodQty, prodPrice, prodAmountTru.ToString().Replace(",", "."),
                                    itemSelection, "", "", "");
                                if (isDecreeNo123)
                                {
                                    product = new Product(prodCode, prodName, prodUnit, prodQty, prodPrice, prodAmount.ToString().Replace(",", "."),
                                        itemSelection, prodAmountTru.ToString().Replace(",", "."), prodAmountCong.ToString().Replace(",", "."), itemcVAT);
                                }
                                if (!string.IsNullOrEmpty(copyPAmountToPTotal))
                                {
                                    product.Total = prodAmountTru.ToString().Replace(",", ".");
                                }
                                string extKeyValues = "";
                                try
                                {
                                    // Reading extRow is optional; a missing column throws, the
                                    // error is ignored, and the row stays listed.
                                    extKeyValues = RS.Fields["extRow"] != null&&!(RS.Fields["extRow"].Value is DBNull) ? RS.Fields["extRow"].Value.ToString() : "";

                                }
                                catch { }
                                // Rows with extRow set stay out of the product list but still
                                // count in the three totals below. Example: lines of 100 and 50
                                // where the second has extRow give one product but a pre-tax total
                                // of 150.
                                if (extKeyValues == "")
                                {
                                    ListProduct.Add(product);
                                }
                                TongTien = TongTien + prodAmount;
                                TienHang = TienHang + prodAmountTru;
                                TienThue = TienThue + prodAmountCong;
                                RS.MoveNext();

                            }
                            // Totals become strings with any comma replaced by a dot. cqtCuc is
                            // the pre-tax total, photdonPloai the tax total and tthai the grand
                            // total.
                            cqtCuc = TienHang.ToString().Replace(",", ".");
                            photdonPloai = TienThue.ToString().Replace(",", ".");
                            tthai = TongTien.ToString().Replace(",", ".");

                            // Only the whole part is spelled out: a total of 1234.5 passes 1234 to
                            // numberToWord.
                            if (tthai.IndexOf('.') >= 0)
                            {
                                vehicle = BRITENIX.Utilities.VNPT.WebUtils.numberToWord(tthai.Substring(0, tthai.IndexOf('.')));
                            }
                            else
                            {
                                vehicle = BRITENIX.Utilities.VNPT.WebUtils.numberToWord(tthai);
                            }

                            // The header rate picks one bucket that receives the whole pre-tax and
                            // tax totals: -1 fills the KCT amount only, while 0, 5, 8 and 10 fill
                            // their amount and tax pair. Any other rate, and -999, leaves every
                            // bucket empty.
                            if (decVAT == -1)
                            {
                                amountKCT = cqtCuc;
                            }
                            else if (decVAT == 0)
                            {
                                amountVAT0 = cqtCuc;
                                taxVAT0 = photdonPloai;
                            }
                            else if (decVAT == 5)
                            {
                                amountVAT5 = cqtCuc;
                                taxVAT5 = photdonPloai;
                            }
                            else if (decVAT == 8)
                            {
                                amountVAT8 = cqtCuc;
                                taxVAT8 = photdonPloai;
                            }
                            else if (decVAT == 10)
                            {
                                amountVAT10 = cqtCuc;
                                taxVAT10 = photdonPloai;
                            }
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception ex)
                        {
                            errCode = 30;
                            // Only the stack trace is logged here; the message passed on is a
                            // fixed one.
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO\r\n" + ex.StackTrace + "\r\n");
                            // Code 30 is set before rethrowing so the outer catch keeps it rather
                            // than switching to 31.
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");

                        }

                    }
                    else
                    {
                        errCode = 31;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)\r\n");
                        // An empty result means the command returned no document rows.
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch (Exception ex)
                {
                    // Every failure here ends as 30 or 31, so errMsg is always the exception text;
                    // a command that fails to open also lands on 31.
                    errCode = errCode != 30 ? 31 : errCode;
                    errMsg = errCode == 30 || errCode == 31 ? ex.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO\r\n" + ex + "\r\n");
                    // The error update and the key are rebuilt from the document table because
                    // fkey and invID may not have been read yet.
                    qry = getSqlUpdate(TrTab, batch, RS);
                    fkey = getInvKey(TrTab, batch, RS);
                    stop = true;
                }
                finally
                {
                    // Closes the document recordset whether reading finished or not.
                    if (RS.State != 0)
                        RS.Close();
                }
                // The shift check runs only with a shift id; with WSHIFT empty the series stays as
                // read and isOldWS keeps its earlier value.
                if (!stop && WSHIFT != "")
                {
                    try
                    {
                        // WSHIFT is pasted unquoted as the shift row id.
                        string sqlC1 = "Select WDATE, C, Ca From WShift Where I=" + WSHIFT;
                        RS.Open(sqlC1, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                        // A missing shift row gives empty values and skips the later-shift query.
                        string wShiftDate = RS.EOF ? "" : RS.Fields["WDATE"].Value.ToString();
                        string wShiftC = RS.EOF ? "" : RS.Fields["C"].Value.ToString();
                        string wShiftCa = RS.EOF ? "" : RS.Fields["Ca"].Value is DBNull ? "" : RS.Fields["Ca"].Value.ToString();
                        // Shift code C and Ca joined by a dash: CA1 and 2 give CA1-2, and an empty
                        // Ca gives CA1 alone. Only the sale-log entries use it.
                        WSHIFTCODE = wShiftC + (string.IsNullOrEmpty(wShiftCa) ? "" : "-" + wShiftCa);
                        RS.Close();
                        if (wShiftDate != "")
                        {
                            // Any later shift at the same POS means this shift is closed; WDATE is
                            // compared as the raw value taken from the first query.
                            string sql = "Select WDATE From WShift Where WDATE>" + wShiftDate + " And POS=" + POS;
                            RS.Open(sql, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                            isOldWS = !RS.EOF;
                            RS.Close();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Code 34 stops the flow, and the document is marked failed through
                        // getSqlUpdate.
                        errCode = 34;
                        errMsg = "Lỗi khi kiểm tra ca";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không kiểm tra được ca\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                    if (!stop)
                    {
                        // An invoice day in the past also counts as old. trID minus trID mod 86400
                        // is the start of the invoice's day, so 1700000000 gives 1699920000, and
                        // any later value for today sets the flag. DateParse must return the same
                        // seconds-based scale as InvDate for this comparison to hold.
                        string today = BOSL.localsetting.AyDate();
                        if (BOSL.localsetting.DateParse(ref today) > (trID - (trID % 86400)))
                        {
                            isOldWS = true;
                        }
                        // The alternate series is used only when the shift is old and SeriOp is
                        // non-empty.
                        einvSeri = isOldWS && (einvExSeri != "") ? einvExSeri : einvSeri;
                    }
                }
                if (!stop)
                {
                    try
                    {
                        // lấy thông tin listLog
                        List<SaleLog> ListSaleLog = new List<SaleLog>();

                        // Pump sale-log rows linked to this batch, joined to product and pump for
                        // their codes and names.
                        RS.Open("Select TxnID,EndTime,StartTime,SalePrice,P.C As ProductCode,P.N As ProductName,Pump.C As PumpCode,Pump.N As PumpName,PayQty,PayAmt\r\n                                From SaleLog Inner Join MD.P On P.I=SaleLog.P Inner Join Pump On Pump.I=SaleLog.Pump Where ZaltalioRefId=" + batch,
                           Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                        if (!RS.EOF)
                        {
                            while (!RS.EOF)
                            {
                                // Each entry copies company, POS and shift labels from fields, so
                                // WSHIFTCODE must have been set by the shift step; without a shift
                                // id it keeps any earlier value.
                                ListSaleLog.Add(new SaleLog()
                                {
                                    idLog = RS.Fields["TxnID"].Value is DBNull ? "" : RS.Fields["TxnID"].Value.ToString(),
                                    batch = batch,
                                    CC = COMPANY + " - " + CompName,
                                    pos = posC + " - " + posName,
                                    wsId = WSHIFTCODE,
                                    endDate = RS.Fields["EndTime"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN(RS.Fields["EndTime"].Value.ToString()),
                                    startDate = RS.Fields["StartTime"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN(RS.Fields["StartTime"].Value.ToString()),
                                    priceLog = RS.Fields["SalePrice"].Value is DBNull ? 0 : Double.Parse(RS.Fields["SalePrice"].Value.ToString()),
                                    pumpCode = RS.Fields["PumpCode"].Value is DBNull ? "" : RS.Fields["PumpCode"].Value.ToString(),
                                    pumpName = RS.Fields["PumpName"].Value is DBNull ? "" : RS.Fields["PumpName"].Value.ToString(),
                                    productCode = RS.Fields["ProductCode"].Value is DBNull ? "" : RS.Fields["ProductCode"].Value.ToString(),
                                    productName = RS.Fields["ProductName"].Value is DBNull ? "" : RS.Fields["ProductName"].Value.ToString(),
                                    qtyLog = RS.Fields["PayQty"].Value is DBNull ? 0 : Double.Parse(RS.Fields["PayQty"].Value.ToString()),
                                    thanhTienLog = RS.Fields["PayAmt"].Value is DBNull ? 0 : Double.Parse(RS.Fields["PayAmt"].Value.ToString()),
                                });
                                RS.MoveNext();
                            };
                        }
                        // The list is serialised to JSON, UTF-8 encoded and then Base64 encoded
                        // for the last Invoice argument; an empty log serialises to [] and encodes
                        // to W10=.
                        string jsonObjLogEinvoice = Newtonsoft.Json.JsonConvert.SerializeObject(ListSaleLog);
                        pAmountStr = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(jsonObjLogEinvoice));
                    }
                    catch (Exception ex)
                    {
                        // errCode is still -1 at this point on the normal path, so the message is
                        // the generic log-query text.
                        errMsg = errCode == 50 ? ex.Message : "Lỗi truy vấn dữ liệu log bơm";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu log bơm\r\n" + ex + "\r\n");
                        // On failure the document is marked failed and the key recomputed, as in
                        // the read stage.
                        qry = getSqlUpdate(TrTab, batch, RS);
                        fkey = getInvKey(TrTab, batch, RS);
                        stop = true;
                    }
                    finally
                    {
                        if (RS.State != 0) RS.Close();
                    }
                }
                if (!stop)
                {
                    try
                    {
                        // Positional arguments: the order must match the Invoice constructor
                        // exactly, and the four empty strings fill slots this path leaves unused.
                        Invoice invoice = new Invoice(
                                cusCode,
                                cusName,
                                invKHName,
                                cusAddr,
                                cusPhone,
                                cusTaxCode,
                                payMethod,
                                ListProduct,
                                cqtCuc,
                                vAT,
                                photdonPloai,
                                tthai,
                                vehicle,
                                remarks,
                                invDateStr,
                                email,
                                comName,
                                comAddr,
                                phepchuyenTen,
                                refSerial,
                                parentCompany,
                                docDate,
                                phepchuyen,
                                refWShift,
                                posAddress,
                                cusEmail,
                                numberPlate,
                                refPosID,
                                cusBankName,
                                cusBankNumber,
                                amountKCT,
                                taxVAT0,
                                amountVAT0,
                                amountVAT5,
                                taxVAT5,
                                amountVAT8,
                                taxVAT8,
                                amountVAT10,
                                taxVAT10,
                                "",
                                "",
                                "",
                                "",
                                pAmountStr
                                  );

                        // Invs pairs the fkey with the invoice, so the lookup by key in checkEinv
                        // can later find it.
                        Invs invs = new Invs(fkey, invoice);

                        // Credentials, pattern and the series chosen above go into the request;
                        // the series may be the alternate one picked by the shift check.
                        xmlUri = new xmlCreate(acctN, acctP, invs, usrN, usrP, einvPattern, einvSeri, "0",ref sbLog, isDecreeNo123);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Tạo xml thành công\r\n");
                    }
                    catch (Exception ex)
                    {
                        // Any error building the invoice or its XML stops before posting.
                        errCode = 32;
                        errMsg = "Lỗi tạo dữ liệu xml cho HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không tạo được xml\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                }
                if (!stop)
                {
                    try
                    {
                        string createParams = xmlUri.getCreateParams();
                        // A single attempt, unlike the retry loops elsewhere; an empty answer is
                        // handled as code 38 below.
                        funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlImportAndPublishInv, ref xmlns, ref createFunc, ref createParams, timeOut, ref errMsg, sbLog);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "URL" + urlImportAndPublishInv + "\r\n");
                        // Logged as a success even when the answer is empty, since only an
                        // exception reaches the catch.
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "POST HDDT thành công\r\n");
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi web service trả về: " + funcResult + "\r\n");
                    }
                    catch (Exception ex)
                    {
                        // Only an exception from CallWebService lands here; an empty answer
                        // continues to the parsing stage.
                        errCode = 33;
                        errMsg = "Lỗi trong quá trình POST HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không POST được HDDT\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                }
                if (!stop)
                {
                    if (funcResult != "")
                    {
                        // khi gọi tạo hóa đơn xong
                        string[] funcResult_ = funcResult.Split(':');
                        // U4 value written for a rejected invoice: 3 by default and 22 for the
                        // transaction-date error.
                        int updateINVU4 = 3;

                        // A success answer has the shape OK:A;S-B_N_D. After the colon, the part
                        // before "-" split on ";" gives the serial at index 1, and the part after
                        // "-" split on "_" gives the number at index 1 and the date at index 2. A
                        // shorter answer throws and ends in the outer catch as code 39.
                        if (funcResult_[0].Equals("OK"))
                        {
                            // Nếu xử lý xong
                            string[] funcResult_DATA = funcResult_[1].Split('-');
                            string[] funcResult_KEY = funcResult_DATA[0].Split(';');
                            string[] funcResult_INVNO = funcResult_DATA[1].Split('_');
                            // The service date is converted to the local date format and then to
                            // the numeric date stored in i5.
                            string funcResult_DATE = funcResult_INVNO[2];
                            string funcResult_DATEAY = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref funcResult_DATE);
                            long trDate = BOSL.localsetting.DateParse(ref funcResult_DATEAY);
                            //Lay ra key hoa don
                            string einvTT = funcResult_KEY[1];
                            // The stored number is EInvNumber's rendering of the returned number
                            // using the configured einv_len.
                            string einvKey = BRITENIX.Utilities.VNPT.WebUtils.EInvNumber(funcResult_INVNO[1], einvLength);
                            // U4=0 with the serial in i11, the formatted number in i12 and the
                            // publish date in i5 marks the document as invoiced; invID is the
                            // document id taken from InvKey.
                            qry = "Update " + TrTab + " Set U4=0, i11=N'" + SqlText(einvTT) + "', i12=N'" + SqlText(einvKey) + "', i5=" + trDate + " Where I In (" + invID + ")";
                            // Example: pattern P, serial S and number N give OKH|P|S|N, and the
                            // method then returns OKH|P|S|N|999||fkey|1|1.
                            createResult = "OKH|" + einvPattern + "|" + funcResult_KEY[1] + "|" + einvKey;
                            errCode = 999;
                            errMsg = "";
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update\r\n");
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý khi lỗi trả về\r\n");

                            // The code is the first word after the colon, so "ERR:20 ..." gives
                            // 20. If it is not a number errCode becomes 0, which gets the gateway
                            // message.
                            int.TryParse(funcResult_[1].Split(' ')[0], out errCode);
                            switch (errCode)
                            {
                                // Known codes get a fixed message; any other code keeps whatever
                                // errMsg already held, which may be empty.
                                case -1: errMsg = "Zaltalio không nhận được phản hồi từ VNPT, đề nghị đợi 5 phút rồi thử lại"; break;
                                case 0: errMsg = "Lỗi kết nối gateway."; break;
                                case 1: errMsg = "Tài khoản đăng nhập sai hoặc không có quyền."; break;
                                case 3: errMsg = "Lỗi dữ liệu, định dạng xml không đúng."; break;
                                case 5: errMsg = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)"; break;
                                case 6: errMsg = "Dải hóa đơn không đủ để phát hành theo lô gửi."; break;
                                case 7: errMsg = "User name không phù hợp, không tìm thấy company tương ứng cho user."; break;
                                case 10: errMsg = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn)."; break;
                                case 13: errMsg = "FKey tạo hóa đơn bị trùng."; break;
                                case 20: errMsg = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern"; break;
                                case 21: errMsg = "Hết dải hóa đơn"; break;
                                case 22: errMsg = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn."; updateINVU4 = 22; break;
                            }

                            // Kiểm tra và xử lý (nếu cần thiết) cho trường hợp hết dải
                            if (errCode == 20 || errCode == 21)
                            {
                                // Codes 20 and 21 concern the series registration; the code tries
                                // to switch this POS to a backup series for later invoices, while
                                // the current document is still marked failed.
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dải seri hết. Xử lý chuyển dải\r\n");
                                string backupSeri = "";
                                bool seriFailed = false;
                                try
                                {
                                    // The backup series is VAR2 of the EINVSign row with T=1 whose
                                    // C equals the current series.
                                    string sqlSeri = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + SqlText(einvSeri) + "'";
                                    RS.Open(sqlSeri, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                                    // No row, or a NULL VAR2, means no backup is configured.
                                    backupSeri = RS.EOF ? "" : RS.Fields["VAR2"].Value is DBNull ? "" : RS.Fields["VAR2"].Value.ToString();
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + (backupSeri == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                                }
                                catch (Exception ex)
                                {
                                    errCode = 35;
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy dải seri dự phòng\r\n" + ex + "\r\n");
                                    errMsg = "Lỗi khi lấy dải seri dự phòng";
                                    // Stops the switch attempt, and code 35 is reported instead of
                                    // 20 or 21.
                                    seriFailed = true;
                                }
                                finally
                                {
                                    if (RS.State != 0) RS.Close();
                                }
                                if (!seriFailed)
                                {
                                    if (backupSeri != "")
                                    {
                                        // Renames the series row for this POS and pattern to the
                                        // backup value; errCode stays 20 or 21 when this succeeds.
                                        string sql = "Update EINVSeri Set C='" + SqlText(backupSeri) + "' Where C='" + SqlText(einvSeri) + "' And N='" + SqlText(einvPattern) + "' And POS=" + POS;
                                        bool checkErr = true;
                                        string msgErr = "";
                                        string oldRemark = "U";
                                        string tabName = "EINVSeri";
                                        long oldTrID = -1;
                                        try
                                        {
                                            BOSL.databasesys.SQLExec(ref RS, ref sql, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuyển dải dự phòng thành công\r\n");
                                        }
                                        catch (Exception ex)
                                        {
                                            // The rename threw; code 36 tells the caller a backup
                                            // exists but was not applied.
                                            errCode = 36;
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi chuyển dải seri dự phòng\r\n" + ex + "\r\n");
                                            errMsg = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                        }
                                    }
                                    else
                                    {
                                        // Code 37 replaces 20 or 21 to report that no backup
                                        // series is configured.
                                        errCode = 37;
                                        errMsg = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chưa có khai báo dải dự phòng\r\n");
                                    }
                                }
                            }
                            // Marks the document failed with the chosen U4, EINVERROR in i11 and
                            // the document's N text in i12, even when the backup series was
                            // switched.
                            qry = "Update " + TrTab + " Set U4=" + updateINVU4 + ",i11='EINVERROR',i12='" + SqlText(invNote) + "' Where I In (" + invID + ")";
                        }
                    }
                    else
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không có dữ liệu truy vấn trả về\r\n");
                        // No answer at all: the document is marked failed with U4=3 and code 38.
                        qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(invNote) + "' Where I In (" + invID + ")";
                        errMsg = "Không nhận được phản hồi từ E-Invoice server.";
                        errCode = 38;
                    }
                }
                // Runs for every outcome, success or failure; qry is the success update, the
                // rejection update, or the getSqlUpdate statement chosen by a failed stage.
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    // SQLExec receives TrTab and the batch as context alongside the statement.
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                }
                catch (Exception ex_)
                {
                    // If the chosen update throws, a minimal U4=3 update by id is tried; an
                    // exception from this fallback goes to the outer catch, which reports code 39.
                    string sqlErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlErr, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + ex_ + "\r\n[" + qry + "]\r\n");
                    txtUpdateError = 0;
                }
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Tạo bản ghi log vào EInvLog\r\n");
                    // The log remark is createResult followed by the code and message, with the
                    // same code in ercode; T=2 and Op 'I' mark a create.
                    qry = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + batch + "," + errCode.ToString() + "," + BOSL.localsetting.SQLgetDate() + ", N'" + SqlText(createResult + errCode.ToString() + "|" + errMsg) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate() + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "I";
                    string tabName = "EINVLog";
                    long oldTrID = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ghi log thành công vào EInv\r\n");
                }
                catch (Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi ghi log vào EInvLog\r\n" + ex + "\r\n");
                    txtInsertEInvLog = 0;
                }
            }
            catch (Exception ex)
            {
                // Unexpected errors become code 39 and mark every qualifying row of the batch, not
                // only the first.
                errCode = 39;
                errMsg = "Phát sinh lỗi khác";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi phát sinh khác trong qua trình xử lý HDDT\r\n" + ex + "\r\n");
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    // ET=3 and the WaterClass prefix 333 select the same rows checkEinv reads.
                    qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(invNote) + "' Where B In (" + batch + ") And ET=3 And Left(WaterClass,3)='333'";
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                }
                catch (Exception ex_)
                {
                    // Fallback when the batch-wide update throws; an exception here propagates out
                    // of this method, where CreateInvoice's catch turns it into code 29.
                    string sqlErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlErr, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + ex_ + "\r\n");
                    txtUpdateError = 0;
                }
            }
            finally
            {
                // Final guard so the shared recordset is closed for the next call.
                if (RS.State != 0) RS.Close();
            }
            // The summary lines repeat exactly what is returned.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Soát lại - ErrCode:" + errCode.ToString() + ", ErrMsg:" + errMsg + "  \r\n");
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về từ tạo HDDT: " + createResult + "|" + errCode.ToString() + "|" + errMsg + "|" + fkey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString() + "  \r\n");
            return createResult + "|" + errCode.ToString() + "|" + errMsg + "|" + fkey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString();
        }
       
        /// <summary>
        /// Asks the service whether an invoice exists for the batch's first document row and
        /// returns code|serial|number|publishDate|cancelDate|message. Codes: 0 not found, 1
        /// current, 5 cancelled, 2 any other status, 3 no answer, 4 service error, 6 transport
        /// error, 7 exception, 10 no document row. trID and invKey are filled by reference as soon
        /// as the row is found, so callers have them even when the service call fails.
        /// </summary>
        public string checkEinv(string batch, string trTab, ref long trID, ref string invKey, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                RS.Open("Select I, D, i11, U4 from " + trTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " Order By I", Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                string funcResult = "";
                string serial = "";
                string invNum = "";
                string errMsg = "";
                long trDate = 0;
                long trID_long = 0;
                if (!RS.EOF)
                {
                    // A NULL id or date counts as 0 in the key.
                    trID_long = RS.Fields["I"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["I"].Value.ToString());
                    long trDate_ = RS.Fields["D"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["D"].Value.ToString());
                    // The key is encoded from the row id, its date and the company, in the same
                    // way createInvoiceVNPT encodes InvKey and InvDate.
                    invKey = BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(trID_long, trDate_, COMPANY);
                    trID = trID_long;
                }
                else
                {
                    // Returned before any service call; trID and invKey keep the caller's values.
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }

                // The request carries only the key and the user credentials.
                xmlCheck xmlUri = new xmlCheck(invKey, usrN, usrP);
                string checkParams = xmlUri.getCheckParams();
                int cnt = timeCnt;
                // Retries while the answer is empty, up to timeCnt attempts: with 3 it calls at
                // most three times, and with 0 it never calls and reports code 3.
                while (cnt-- > 0 && funcResult == "")
                {
                    funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urllistInvByCusFkey, ref xmlns, ref checkInvFunc, ref checkParams, timeOut, ref errMsg, sbLog);
                }
                // A transport error text takes priority over any data returned.
                if (errMsg != "")
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi gửi dữ liệu lên web service: \r\n" + errMsg + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + errMsg;
                }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dữ liệu web service trả về: \r\n" + System.Web.HttpUtility.HtmlDecode(funcResult) + "\r\n");

                if (funcResult != "")
                {
                    // Entity-decoded before token extraction; the log line above shows the decoded
                    // text as well.
                    funcResult = System.Web.HttpUtility.HtmlDecode(funcResult);
                    // An answer shorter than three characters throws here and is reported as code
                    // 7.
                    if (funcResult.Substring(0, 3) != "ERR")
                    {
                        string camp1 = "serial";
                        string camp2 = "invNum";
                        serial = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp1);
                        invNum = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp2);
                        // An empty invNum means the lookup returned no invoice for this key, which
                        // lets the caller create one.
                        if (invNum != "")
                        {
                            string camp3 = "status";
                            // status must parse as an integer; otherwise the exception leads to
                            // code 7.
                            int status = int.Parse(BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp3));
                            string camp4 = "publishDate";
                            string publishDate = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp4);
                            string localDateEin = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref publishDate);
                            // Both dates become numeric local dates through WebUtils.DateParse, so
                            // they can be written raw into i5 and i6 later.
                            trDate = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localDateEin);

                            string camp5 = "CancelDate";
                            //Ngày hủy
                            string cancelDate = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp5);
                            string localDateEinCancelED = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref cancelDate);
                            long trDateCAncel = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localDateEinCancelED);
                            // Only statuses 1 and 5 return here; any other status leaves the
                            // switch and falls through to code 2 at the end.
                            switch (status)
                            {
                                case 1:
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đang hiện hành.\r\n");
                                    // Example: serial S and number N give 1|S|N|date||..., leaving
                                    // the cancel-date field empty.
                                    return "1|" + serial + "|" + invNum + "|" + trDate + "||Hóa đơn đang hiện hành.";
                                case 5: sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đã hủy.\r\n");
                                    return "5|" + serial + "|" + invNum + "|" + trDate + "|" + trDateCAncel + "|Hóa đơn đã hủy.";
                            }
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn không tồn tại.\r\n");
                            return "0|||||Hóa đơn không tồn tại";
                        }
                    }
                    else
                    {
                        // The part after the colon must be an integer; otherwise int.Parse throws
                        // and the result is code 7.
                        errMsg = BRITENIX.Utilities.VNPT.WebUtils.GetErrMsg(int.Parse(funcResult.Split(':')[1]));
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xảy ra lỗi khi kiểm tra hóa đơn: " + errMsg + "\r\n");
                        return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + errMsg;
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Quá thời gian xử lý.\r\n");
                    return "3|||||Quá thời gian xử lý.";
                }

            }
            catch (Exception ex)
            {
                // Any exception, parse failures of the answer included, becomes code 7.
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + ex + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            // Reached only for a found invoice whose status is neither 1 nor 5.
            return "2|||||Không kiểm tra được hóa đơn.";
        }

        /// <summary>
        /// Cancels the batch's invoice after a fresh check and records the outcome. Status 1 sends
        /// a cancel request with noteHuy as the reason, 5 copies the existing cancel data, 0 clears
        /// U4, and the remaining check failures set U4 to -3. It then updates the document row
        /// found by the check, logs an EINVLog row with Op 'D', and returns
        /// result|code|message|updated|logged, where result is OK or ERR.
        /// </summary>
        public string cancelEinv(string batch, string TrTab, string noteHuy, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Hủy HDDT----------***\r\n");
            long trID = 0;
            string invKey = "";
            // The check supplies the key and trID and also decides what the cancel does.
            string checkResult = checkEinv(batch, TrTab, ref trID, ref invKey, sbLog);
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi kiểm tra HĐ: " + checkResult + "\r\n");
            string[] checkResultArr = checkResult.Split('|');
            string funcResultCancel = "";
            string qry = "";
            string errMsg = "";
            string returnValue = "ERR";
            // On success the code stays the check's status, so a cancel made now returns OK|1|...
            // and one found already done returns OK|5|....
            int errCode = 11;
            int.TryParse(checkResultArr[0], out errCode);
            if (errCode != 11)
            {
                switch (errCode)
                {
                    case 0:
                        // qry holds only the SET clause; the full statement is assembled after the
                        // switch using the row id from the check.
                        qry = "u4=NULL";
                        errMsg = "Hóa đơn điện tử không tồn tại.";
                        break;
                    case 1:
                        {
                            string einvSerial = checkResultArr[1];
                            string einvNo = checkResultArr[2];
                            string einvDate = checkResultArr[3];
                            // do cancel
                            xmlCancel xmlUri = new xmlCancel(acctN, acctP, invKey, usrN, usrP, noteHuy);
                            // noteHuy travels inside the cancel request; the key is the one
                            // checkEinv derived from the first document row.
                            string cancelParams = xmlUri.getCancelParams();
                            string callErr = "";
                            int cnt = timeCnt;
                            // Same retry rule as the check: up to timeCnt attempts while the
                            // answer is empty.
                            while (cnt-- > 0 && funcResultCancel == "")
                            {
                                funcResultCancel = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlcancelInv, ref xmlns, ref cancelFunc, ref cancelParams, timeOut, ref callErr, sbLog);
                            }
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi dữ liệu hủy hóa đơn web service trả về: " + funcResultCancel + "\r\n");

                            // A transport error text takes priority over the answer and gives code
                            // 12.
                            if (callErr != "")
                            {
                                errMsg = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                                qry = "u4=-3";
                                errCode = 12;
                            }
                            else if (funcResultCancel != "")
                            {
                                // An OK answer carries the cancel date after the colon, which
                                // becomes i6 next to the publish date in i5. An answer of a single
                                // character throws at this Substring.
                                if (funcResultCancel.Substring(0, 2) == "OK")
                                {
                                    string cancelDate = funcResultCancel.Split(':')[1];
                                    string localCancelDate = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref cancelDate);
                                    long cancelELDate = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localCancelDate);
                                    qry = "u4=0, i11='" + SqlText(einvSerial) + "', i12='" + SqlText(einvNo) + "', i5=" + einvDate + ", i6=" + cancelELDate;
                                    errMsg = "Hủy hóa đơn điện tử thành công.";
                                    returnValue = "OK";
                                }
                                else
                                {
                                    // A non-OK answer is kept whole in the message.
                                    errMsg = "Kiểm tra lại xử lý sự cố. " + funcResultCancel;
                                    qry = "u4=-3";
                                    errCode = 9;
                                }
                            }
                            else
                            {
                                // Every attempt came back empty.
                                errMsg = "Quá thời gian xử lý.";
                                qry = "u4=-3";
                                errCode = 3;
                            }
                        }
                        break;
                    case 5:
                        errMsg = "Hóa đơn điện tử đã hủy.";
                        // Already cancelled: fields 3 and 4 of the check string are the numeric
                        // publish and cancel dates, written raw into i5 and i6.
                        qry = "u4=0, i11='" + SqlText(checkResultArr[1]) + "', i12='" + SqlText(checkResultArr[2]) + "', i5=" + checkResultArr[3] + ", i6=" + checkResultArr[4];
                        returnValue = "OK";
                        break;
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10:
                        // Lookup failures keep their own code and message; U4=-3 flags the
                        // document.
                        errMsg = checkResultArr[5];
                        qry = "u4=-3";
                        break;
                }
            }
            else
            {
                errMsg = "Lỗi khi check HĐ.";
                qry = "u4=-3";
            }
            #region UpdateLocalDatabase
            // Each flag is 1 when its write succeeded and 0 when it threw.
            byte txtUpdateE = 1;
            byte txtInsertE = 1;
            try
            {
                // trID is 0 when the check found no document, so the update then targets I=0.
                string sqlUpdInvoice = "Update " + TrTab + " Set " + qry + " Where I In (" + trID + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL update: " + sqlUpdInvoice + "\r\n");

                bool checkErr = true;
                string msgErr = "";
                string oldRemark = "U";
                // Passes -1 as the id context here, unlike the create path, which passes the
                // batch.
                long oldTrID = -1;
                BOSL.databasesys.SQLExec(ref RS, ref sqlUpdInvoice, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thành công.\r\n");
            }
            catch (Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thất bại\r\n" + ex + "\r\n");
                txtUpdateE = 0;
            }
            try
            {

                string errRtn2 = returnValue + "|" + errCode.ToString() + "|" + errMsg;
                // Uses WebUtils.SQLgetDate rather than the localsetting version used by the create
                // path; Op 'D' marks a cancel.
                string sqlInsertLog = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD)  Values(" + batch + "," + errCode.ToString() + "," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate() + ",'" + SqlText(errRtn2) + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL insert: " + sqlInsertLog + "\r\n");

                bool checkErr = true;
                string msgErr = "";
                string oldRemark = "I";
                string tabName = "EINVLog";
                long oldTrID = -1;
                BOSL.databasesys.SQLExec(ref RS, ref sqlInsertLog, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thành công.\r\n");
            }
            catch (Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thất bại\r\n" + ex + "\r\n");
                txtInsertE = 0;
            }
            #endregion
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về khi hủy HĐ: " + returnValue + "|" + errCode.ToString() + "|" + errMsg + "|" + txtUpdateE.ToString() + "|" + txtInsertE.ToString() + "\r\n");
            return returnValue + "|" + errCode.ToString() + "|" + errMsg + "|" + txtUpdateE.ToString() + "|" + txtInsertE.ToString();
        }

        /// <summary>
        /// Recomputes the encoded key of the batch's first document row for this POS without
        /// calling the service; returns an empty string when no row exists or any step fails. It
        /// takes the recordset as a parameter, and callers pass the shared field, so it closes that
        /// recordset on the way out.
        /// </summary>
        private string getInvKey(string TrTab, string batch, ADODB.Recordset RS)
        {
            string invKey = "";
            long invDate = 0;
            try
            {
                // DstID=POS narrows the rows to this POS, a filter checkEinv does not apply.
                string qry = "Select I INVKEY, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS + " Order By I";
                RS.Open(qry, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                if (!RS.EOF)
                {
                    invDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    invKey = RS.Fields["INVKEY"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString()), invDate, COMPANY);
                }
                else
                {
                    // The empty result is turned into an exception only to reach the shared
                    // cleanup; the key stays empty.
                    throw new Exception();
                }
            }
            catch
            {
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return invKey;
        }

        /// <summary>
        /// Builds, without running it, the UPDATE that marks the batch as failed: U4=3, i11
        /// EINVERROR and i12 the first row's N text, aimed at that row's I. When no row matches or
        /// the lookup fails, the finally block substitutes an update of every matching row of the
        /// batch with EINVERROR in i12 as well.
        /// </summary>
        private string getSqlUpdate(string TrTab, string batch, ADODB.Recordset RS)
        {
            string qry = "";
            string trID = "";
            string note = "";
            try
            {
                string sql = "Select I, N, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS + " Order By I";
                RS.Open(sql, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                if (!RS.EOF)
                {
                    note = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    long invDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    trID = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                    // The N text is escaped because it is placed inside a quoted literal.
                    qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(note) + "' Where I In (" + trID + ")";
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
                if (RS.State != 0) RS.Close();
                // Sits in finally so the fallback is set for both the empty and the failing
                // lookup.
                if (string.IsNullOrEmpty(qry))
                {
                    // Example: batch 42 and POS 7 update every row with B=42 and DstID=7 that has
                    // ET=3 and the WaterClass prefix 333.
                    qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='EINVERROR' Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS;
                }
            }
            return qry;
        }

        /// <summary>
        /// Looks up the most recent document in TrTab whose I14 equals the given tax code and
        /// returns name|address|email from I13, I15 and I17. It opens its own recordset on conn, so
        /// it needs no instance. Values that are NULL or the literal text null in any letter case
        /// become empty, and no match or any error returns an empty string.
        /// </summary>
        public static string getMST(string mst,string TrTab,ADODB.Connection conn)
        {
            // A private recordset lets this static method run without the shared instance state.
            ADODB.Recordset RS = new ADODB.Recordset();
            RS.ActiveConnection = conn;
            string cusName = "";
            string cusAddr = "";
            string email = "";
            // TOP 1 with Order By D Desc picks the latest document for this tax code; only the tax
            // code is escaped, TrTab is pasted as given.
            string qry = "SELECT TOP 1 I14 mst, I13 khach, I15 diaChi, I16 ngMua, I17 mail FROM "+TrTab+" Where I14='"+SqlText(mst)+ "' Order By D Desc";
            try
            {
                RS.Open(qry, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                if (!RS.EOF)
                {
                    cusName = RS.Fields["KHACH"].Value is DBNull ? "" : RS.Fields["KHACH"].Value.ToString().ToLower() != "null" ? RS.Fields["KHACH"].Value.ToString() : "";
                    cusAddr = RS.Fields["DIACHI"].Value is DBNull ? "" : RS.Fields["DIACHI"].Value.ToString().ToLower() != "null" ? RS.Fields["DIACHI"].Value.ToString() : "";
                    string cusPhone = RS.Fields["NGMUA"].Value is DBNull ? "" : RS.Fields["NGMUA"].Value.ToString().ToLower() != "null" ? RS.Fields["NGMUA"].Value.ToString() : "";
                    email = RS.Fields["MAIL"].Value is DBNull ? "" : RS.Fields["MAIL"].Value.ToString().ToLower() != "null" ? RS.Fields["MAIL"].Value.ToString() : "";
                    // Example: name N, address A and no email give "N|A|".
                    return cusName + "|" + cusAddr + "|" + email;
                }
                else
                {
                    // Thrown only to reach the catch, which returns the empty string.
                    throw new Exception();
                }
            }
            catch
            {
                return "";
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
        }
        #region createOutside
        /// <summary>
        /// Static wrapper for callers without an instance: it builds a service for the POS, company
        /// and shift, runs CreateInvoice on the batch, and hands back the collected log through
        /// log. Configuration errors appear only in the returned ERR|29 string, because the
        /// constructor stores them instead of throwing.
        /// </summary>
        public static string createInvVNPT(string sqlCommand, string trType, string trTab, string batch, string sysU, string posID, string companyID, string wShiftID, ADODB.Connection conn, ref string log)
        {
            // The builder collects log lines from both construction and creation.
            StringBuilder sb = new StringBuilder();
            EInvoiceService einvSVC = new EInvoiceService(sysU, posID, companyID, wShiftID, conn, sb);
            string res = einvSVC.CreateInvoice(trType, batch, sqlCommand, trTab, sb);
            log = sb.ToString();
            return res;
        }
        #endregion

        #region createOutsideLauncher
        /// <summary>
        /// Same flow as CreateInvoice but with checkEinvMTT and createInvoiceVNPTMTT, so it uses
        /// the MTT endpoints and the template-built request. Status 1 likewise copies the existing
        /// serial, number and date into T2011, status 5 yields an empty string, and any exception
        /// becomes ERR|29.
        /// </summary>
        public string CreateInvoiceMTT(string batch, string sqlCommand, string TrTab, StringBuilder sbLog)
        {
            string res = "";
            try
            {
                if (exception != null)
                {
                    throw exception;
                }
                long invID = 0;
                string invKey = "";
                // The status comes from the MTT lookup endpoint.
                string errCheck = checkEinvMTT(batch, TrTab, ref invID, ref invKey, sbLog);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi kiểm tra HĐ: " + errCheck + "\r\n");
                string[] errArr = errCheck.Split('|');
                sbLog.Append(errCheck);
                int errCode;
                int.TryParse(errArr[0], out errCode);
                if (errCode != 11)
                {
                    switch (errCode)
                    {
                        case 0:
                            if (EINVService == "VNPT")
                            {
                                res = createInvoiceVNPTMTT(sqlCommand, TrTab, batch, sbLog);
                            }
                            break;
                        case 1:
                            {
                                string einvTT = errArr[1];
                                string einvKey = errArr[2];
                                string einvDate = errArr[3];
                                bool checkErr = true;
                                string msgErr = "";
                                string oldRemark = "U";
                                long oldTrID = Int64.Parse(batch);
                                // Built by concatenation rather than string.Format, with the same
                                // unquoted date and id as the non-MTT path.
                                string qry = "Update T2011 Set U4 = 0, i12 = '" + SqlText(einvKey) + "', i11 = '" + SqlText(einvTT) + "',i5 = " + einvDate + " Where I In (" + invID + ") And ET = 3";
                                BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + qry);
                                res = "CHECKOK| " + einvTT + " |" + einvKey + "|Đã cập nhật hóa đơn điện tử ";
                            }
                            break;
                        case 2:
                        case 3:
                        case 4:
                        case 6:
                        case 7:
                        case 10:
                            string errMsg = errArr[5];
                            // Same ERR layout as CreateInvoice, with both write flags 0.
                            res = "ERR|" + errCode.ToString() + "|" + errMsg + "|" + invKey + "|0|0";
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                int txtUpdateError = 1;
                int txtInsertEInvLog = 1;
                string invKey = getInvKey(TrTab, batch, RS);
                string qry = getSqlUpdate(TrTab, batch, RS);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");
                try
                {
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    txtUpdateError = 0;
                }
                try
                {
                    // Failures before any request are logged as code 29, exactly as in
                    // CreateInvoice.
                    qry = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + batch + ",29," + BOSL.localsetting.SQLgetDate() + ", N'ERR|29| " + SqlText(ex.Message) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate() + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "I";
                    string tabName = "EINVLog";
                    long oldTrID = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    txtInsertEInvLog = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                res = "ERR|29|" + ex.Message + "|" + invKey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString();
            }
            return res;
        }

        #region createXMLTSuat
        /// <summary>
        /// Fills one LTSuat block with a rate, a pre-tax amount and a tax amount by text
        /// replacement, inserting the values as given. Example: "10", "100000" and "10000" give
        /// TSuat 10, ThTien 100000 and TThue 10000. The result goes into the ref parameter.
        /// </summary>
        internal static void createXMLTSuat(ref string xmlLTSuat, string tsuat, string total, string vATAmount)
        {
            // A verbatim string, so the tabs and line breaks become part of the output.
            string xmlTemplate = @"<LTSuat>
										<TSuat>[TSuat]</TSuat>
										<ThTien>[ThTien]</ThTien>
										<TThue>[TThue]</TThue>
									</LTSuat>";
            xmlLTSuat = xmlTemplate.Replace("[TSuat]", tsuat).Replace("[ThTien]", total).Replace("[TThue]", vATAmount);
        }
        #endregion

        #region createInvoiceVNPT
        /// <summary>
        /// MTT variant of the create flow. It reads the same document columns but builds the
        /// request as text from templates (an HHDVu element per line and one LTSuat summary)
        /// instead of using xmlCreate, retries the post up to timeCnt times, and skips the sale
        /// log. Failure codes, write-back, logging and the returned string follow
        /// createInvoiceVNPT.
        /// </summary>
        private string createInvoiceVNPTMTT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Tạo HDDT----------***\r\n");
            #region declareParams
            // createInvoice return msg
            string createResult = "";
            string errMsg = "";
            string funcResult = "";
            string qry = "";
            string fkey = "";
            string invID = "";
            string invNote = "";

            // create invoice status
            int errCode = -1;
            int txtUpdateError = 1;
            int txtInsertEInvLog = 1;
            createResult = "ERRH";
            // step 1 get info
            string cusName = "";
            string cusAddr = "";
            string cusTaxCode = "";
            string payMethod = "";
            string invDateStr = "";
            string email = "";
            long trID = 0;
            string cusBankName = "";
            string cusBankNumber = "";
            List<Product> ListProduct = new List<Product>();
            string cqtCuc = "";
            string photdonPloai = "";
            string tthai = "";
            string vehicle = "";
            // Accumulates one HHDVu element per document row.
            string HHDVu = "";
            // Receives the single LTSuat block for the header rate.
            string xmlLTSuat = "";

            // lấy vAT theo từng dòng hàng hóa
            string itemcVAT;
            #endregion

            try
            {
                string ds = BRITENIX.Utilities.VNPT.WebUtils.getDigitNumber(RS);
                if (!string.IsNullOrEmpty(ds.Trim()))
                {
                    digitNumber = int.Parse(ds);
                }
                var isGetNumberPlate = BRITENIX.Utilities.VNPT.WebUtils.isGetNumberPlate(RS);
                // The full request body; set only when the XML stage succeeds.
                string mauHDon = "";
                bool stop = false;
                try
                {
                    RS.Open(sqlCommand, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                    if (!RS.EOF)
                    {
                        try
                        {
                            if (WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                            {
                                try
                                {
                                    WSHIFT = RS.Fields["WShift"].Value is DBNull ? "" : RS.Fields["WShift"].Value.ToString();
                                }
                                catch
                                {

                                }
                            }
                            // Customer code prefixed with the company code, as in the non-MTT
                            // path.
                            string cusCode = RS.Fields["CusCode"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["CusCode"].Value.ToString();
                            string invKHName;
                            if (isDecreeNo123)
                            {
                                cusName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                                invKHName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                            }
                            else
                            {
                                cusName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                                invKHName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                            }
                            cusAddr = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                            string cusPhone = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                            cusTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                            payMethod = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            // For INVC the text rate is empty here, but decVAT is still -1, so the
                            // summary block uses rate -1.
                            string vAT = RS.Fields["VatPerc"].Value is DBNull ? "" : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "";
                            decimal decVAT = RS.Fields["VatPerc"].Value is DBNull ? -999 : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1;
                            string remarks = RS.Fields["Remarks"].Value is DBNull ? "" : RS.Fields["REMARKS"].Value.ToString();
                            // The MTT date is always date only, whatever arisingOnlyDate says, and
                            // is converted again by ConvertDateMTT when the template is filled.
                            invDateStr = RS.Fields["InvDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateStrVN(RS.Fields["InvDate"].Value.ToString());

                            string refSerial = RS.Fields["DocNo"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["DocNo"].Value.ToString();
                            string docDate = RS.Fields["DocDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN(RS.Fields["DocDate"].Value.ToString());
                            string phepchuyen = RS.Fields["INVType"].Value is DBNull ? "" : RS.Fields["INVType"].Value.ToString();
                            email = RS.Fields["email"].Value is DBNull ? "" : RS.Fields["email"].Value.ToString();
                            string numberPlate = "";
                            if (isGetNumberPlate)
                                numberPlate = RS.Fields["numberPlate"].Value is DBNull ? "" : RS.Fields["numberPlate"].Value.ToString();
                            cusBankName = RS.Fields["CusBankName"].Value is DBNull ? "" : RS.Fields["CusBankName"].Value.ToString();
                            cusBankNumber = RS.Fields["CusBankNo"].Value is DBNull ? "" : RS.Fields["CusBankNo"].Value.ToString();
                            // As in the non-MTT path, trID holds InvDate and feeds both the key
                            // and the start-of-day check.
                            trID = RS.Fields["InvDate"].Value is DBNull ? 0 : long.Parse(RS.Fields["InvDate"].Value.ToString());
                            fkey = RS.Fields["InvKey"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(Int64.Parse(RS.Fields["InvKey"].Value.ToString()), trID, COMPANY);
                            Console.WriteLine($"FKey =>>>>>>>>>>>>>>>>>>>>>>>>>>>>>{fkey}");
                            einvPattern = RS.Fields["INVMaster"].Value is DBNull ? "" : RS.Fields["INVMaster"].Value.ToString();
                            einvSeri = RS.Fields["Seri"].Value is DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                            einvExSeri = RS.Fields["SeriOp"].Value is DBNull ? "" : RS.Fields["SeriOp"].Value.ToString();
                            invID = RS.Fields["InvKey"].Value is DBNull ? "" : RS.Fields["InvKey"].Value.ToString();
                            invNote = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");

                            double TongTien = 0;
                            double TienHang = 0;
                            double TienThue = 0;

                            // STT numbers the HHDVu elements from 1 in row order.
                            int STT = 1;
                            while (!RS.EOF && batch == RS.Fields["B"].Value.ToString())
                            {
                                string prodCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                                string prodName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                                string prodUnit = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                                // Same rounding as the non-MTT path: quantity to digitNumber
                                // places, price to 4, halves away from zero.
                                string prodQty = RS.Fields["Qty"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Qty"].Value, digitNumber, MidpointRounding.AwayFromZero).ToString().Replace(",", ".");
                                string prodPrice = RS.Fields["Price"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Price"].Value, 4, MidpointRounding.AwayFromZero).ToString().Replace(",", ".");
                                Double prodAmountTru = RS.Fields["THHOA"].Value is DBNull ? 0 : Double.Parse(RS.Fields["THHOA"].Value.ToString());
                                Double prodAmountCong = RS.Fields["TVAT"].Value is DBNull ? 0 : Double.Parse(RS.Fields["TVAT"].Value.ToString());
                                Double prodAmount = RS.Fields["TTIEN"].Value is DBNull ? 0 : Double.Parse(RS.Fields["TTIEN"].Value.ToString());
                                itemcVAT = RS.Fields["VatPerc"].Value is DBNull ? "" : RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(Decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1";
                                string itemSelection = RS.Fields["rowType"].Value is DBNull ? "0" : RS.Fields["rowType"].Value.ToString();// add ngày 19/09/2019
                                Product product = new Product(prodCode, prodName, prodUnit, prodQty, prodPrice, prodAmountTru.ToString().Replace(",", "."),
                                    itemSelection, "", "", "");
                                if (isDecreeNo123)
                                {
                                    product = new Product(prodCode, prodName, prodUnit, prodQty, prodPrice, prodAmount.ToString().Replace(",", "."),
                                        itemSelection, prodAmountTru.ToString().Replace(",", "."), prodAmountCong.ToString().Replace(",", "."), itemcVAT);
                                }
                                // The product list is built as in the non-MTT path, but the
                                // request below is made from the HHDVu text, not from ListProduct.
                                if (!string.IsNullOrEmpty(copyPAmountToPTotal))
                                {
                                    product.Total = prodAmountTru.ToString().Replace(",", ".");
                                }
                                string extKeyValues = "";
                                try
                                {
                                    extKeyValues = RS.Fields["extRow"] != null && !(RS.Fields["extRow"].Value is DBNull) ? RS.Fields["extRow"].Value.ToString() : "";

                                }
                                catch { }
                                if (extKeyValues == "")
                                {
                                    ListProduct.Add(product);
                                }
                                TongTien = TongTien + prodAmount;
                                TienHang = TienHang + prodAmountTru;
                                TienThue = TienThue + prodAmountCong;
                                // Every row gets an HHDVu element, rows with extRow set included;
                                // TChat is fixed to 1 and both discount fields to 0. ThTien is the
                                // pre-tax amount, TThue the tax and TSThue the line total.
                                string itemXml = ("<HHDVu>\r\n\t\t\t<TChat>[HHDVu:TChat]</TChat>\r\n\t\t\t<STT>[HHDVu:STT]</STT>\r\n\t\t\t<MHHDVu>[HHDVu:MHHDVu]</MHHDVu>\r\n\t\t\t<THHDVu>[HHDVu:THHDVu]</THHDVu>" +
                                    "\r\n\t\t\t<DVTinh>[HHDVu:DVTinh]</DVTinh>\r\n\t\t\t<SLuong>[HHDVu:SLuong]</SLuong>\r\n\t\t\t<DGia>[HHDVu:DGia]</DGia>\r\n\t\t\t<TLCKhau>[HHDVu:TLCKhau]</TLCKhau>" +
                                    "\r\n\t\t\t<STCKhau>[HHDVu:STCKhau]</STCKhau>\r\n\t\t\t<ThTien>[HHDVu:ThTien]</ThTien>\r\n\t\t\t<TSuat>[HHDVu:TSuat]</TSuat>\r\n\t\t\t<TThue>[HHDVu:TThue]</TThue>" +
                                    "\r\n\t\t\t<TSThue>[HHDVu:TSThue]</TSThue>\r\n\t\t</HHDVu>")
                                    .Replace("[HHDVu:TChat]", "1")
                                    .Replace("[HHDVu:STT]", STT.ToString())
                                    .Replace("[HHDVu:MHHDVu]", prodCode)
                                    .Replace("[HHDVu:THHDVu]", prodName)
                                    .Replace("[HHDVu:DVTinh]", prodUnit)
                                    .Replace("[HHDVu:SLuong]", prodQty)
                                    .Replace("[HHDVu:DGia]", prodPrice)
                                    .Replace("[HHDVu:TLCKhau]", "0")
                                    .Replace("[HHDVu:STCKhau]", "0")
                                    .Replace("[HHDVu:ThTien]", prodAmountTru.ToString().Replace(",", "."))
                                    .Replace("[HHDVu:TSuat]", itemcVAT)
                                    .Replace("[HHDVu:TThue]", prodAmountCong.ToString().Replace(",", "."))
                                    .Replace("[HHDVu:TSThue]", prodAmount.ToString().Replace(",", "."));
                                // Elements are appended in row order, each followed by a newline,
                                // and placed into DSHHDVu in the template.
                                HHDVu = HHDVu + itemXml + "\n";
                                STT++;
                                RS.MoveNext();

                            }
                            cqtCuc = TienHang.ToString().Replace(",", ".");
                            photdonPloai = TienThue.ToString().Replace(",", ".");
                            tthai = TongTien.ToString().Replace(",", ".");
                            // Only the whole part of the total is spelled out.
                            if (tthai.IndexOf('.') >= 0)
                            {
                                vehicle = BRITENIX.Utilities.VNPT.WebUtils.numberToWord(tthai.Substring(0, tthai.IndexOf('.')));
                            }
                            else
                            {
                                vehicle = BRITENIX.Utilities.VNPT.WebUtils.numberToWord(tthai);
                            }
                            // Only one LTSuat block is produced, for the header rate; any other
                            // rate, and NULL, leave xmlLTSuat empty.
                            if (decVAT == -1)
                            {
                                createXMLTSuat(ref xmlLTSuat, "-1", cqtCuc, photdonPloai);
                            }
                            else if (decVAT == 0)
                            {
                                createXMLTSuat(ref xmlLTSuat, "0", cqtCuc, photdonPloai);
                            }
                            else if (decVAT == 5)
                            {
                                createXMLTSuat(ref xmlLTSuat, "5", cqtCuc, photdonPloai);
                            }
                            else if (decVAT == 8)
                            {
                                createXMLTSuat(ref xmlLTSuat, "8", cqtCuc, photdonPloai);
                            }
                            else if (decVAT == 10)
                            {
                                createXMLTSuat(ref xmlLTSuat, "10", cqtCuc, photdonPloai);
                            }
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception ex)
                        {
                            // Code 30 survives the outer catch.
                            errCode = 30;
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO\r\n" + ex.StackTrace + "\r\n");
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");

                        }

                    }
                    else
                    {
                        errCode = 31;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)\r\n");
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch (Exception ex)
                {
                    errCode = errCode != 30 ? 31 : errCode;
                    errMsg = errCode == 30 || errCode == 31 ? ex.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không lấy được dữ liệu từ chứng từ ZALTALIO\r\n" + ex + "\r\n");
                    qry = getSqlUpdate(TrTab, batch, RS);
                    fkey = getInvKey(TrTab, batch, RS);
                    stop = true;
                }
                finally
                {
                    if (RS.State != 0)
                        RS.Close();
                }
                if (!stop && WSHIFT != "")
                {
                    try
                    {
                        // Unlike the non-MTT path, only WDATE is read and WSHIFTCODE is left
                        // unchanged.
                        string sqlC1 = "Select WDATE From WShift Where I=" + WSHIFT;
                        RS.Open(sqlC1, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                        string wShiftDate = RS.EOF ? "" : RS.Fields["WDATE"].Value.ToString();
                        RS.Close();
                        if (wShiftDate != "")
                        {
                            string sql = "Select WDATE From WShift Where WDATE>" + wShiftDate + " And POS=" + POS;
                            RS.Open(sql, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                            isOldWS = !RS.EOF;
                            RS.Close();
                        }
                    }
                    catch (Exception ex)
                    {
                        errCode = 34;
                        errMsg = "Lỗi khi kiểm tra ca";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không kiểm tra được ca\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                    if (!stop)
                    {
                        // The same start-of-day rule as in the non-MTT path decides whether the
                        // alternate series is used.
                        string today = BOSL.localsetting.AyDate();
                        if (BOSL.localsetting.DateParse(ref today) > (trID - (trID % 86400)))
                        {
                            isOldWS = true;
                        }
                        einvSeri = isOldWS && (einvExSeri != "") ? einvExSeri : einvSeri;
                    }
                }
                if (!stop)
                {
                    try
                    {
                        // The whole invoice sits inside one CDATA section, and CDATA cannot nest
                        // directly. Each "]]]]><![CDATA[>" splits the closing marker across two
                        // sections: once the outer CDATA is parsed,
                        // <Ten><![CDATA[X]]]]><![CDATA[></Ten> reads as <Ten><![CDATA[X]]></Ten>,
                        // so the buyer text keeps its own CDATA inside the invoice data.
                        string mauTemplate = "<Account>[Account]</Account>\r\n\t\t\t\t<ACpass>[ACpass]</ACpass>\r\n\t\t\t\t<xmlInvData>\r\n\t\t\t\t\t<![CDATA[<DSHDon>\r\n\t\t\t\t\t\t<HDon>" +
                            "\r\n\t\t\t\t\t\t\t<key>[FKey]</key>\r\n\t\t\t\t\t\t\t<DLHDon>\r\n\t\t\t\t\t\t\t\t<TTChung>\r\n\t\t\t\t\t\t\t\t\t<NLap>[TTChung:NLap]</NLap>" +
                            "\r\n\t\t\t\t\t\t\t\t\t<DVTTe>[TTChung:DVTTe]</DVTTe>\r\n\t\t\t\t\t\t\t\t\t<TGia>1</TGia>\r\n\t\t\t\t\t\t\t\t\t<HTTToan>[TTChung:HTTToan]</HTTToan>" +
                            "\r\n\t\t\t\t\t\t\t\t</TTChung>\r\n\t\t\t\t\t\t\t\t<NDHDon>\r\n\t\t\t\t\t\t\t\t\t<NMua>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<Ten><![CDATA[[NMua:Ten]]]]]><![CDATA[></Ten>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<MST>[NMua:MST]</MST>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<DChi><![CDATA[[NMua:DChi]]]]]><![CDATA[></DChi>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<STKNHang>[NMua:STKNHang]</STKNHang>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<TNHang><![CDATA[[NMua:TNHang]]]]]><![CDATA[></TNHang>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<DCTDTu><![CDATA[[NMua:DCTDTu]]]]]><![CDATA[></DCTDTu>" +
                            "\r\n\t\t\t\t\t\t\t\t\t</NMua>\r\n\t\t\t\t\t\t\t\t\t<DSHHDVu>\r\n\t\t\t\t\t\t\t\t\t\t[DSHHDVu]\r\n\t\t\t\t\t\t\t\t\t</DSHHDVu>" +
                            "\r\n\t\t\t\t\t\t\t\t\t<TToan>\r\n\t\t\t\t\t\t\t\t\t\t<THTTLTSuat>\r\n\t\t\t\t\t\t\t\t\t\t\t[LTSuat]\r\n\t\t\t\t\t\t\t\t\t\t</THTTLTSuat>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<TgTCThue>[TgTCThue]</TgTCThue>\r\n\t\t\t\t\t\t\t\t\t\t<TgTThue>[TgTThue]</TgTThue>" +
                            "\r\n\t\t\t\t\t\t\t\t\t\t<TgTTTBSo>[TgTTTBSo]</TgTTTBSo>\r\n\t\t\t\t\t\t\t\t\t\t<TgTTTBChu>[TgTTTBChu]</TgTTTBChu>" +
                            "\r\n\t\t\t\t\t\t\t\t\t</TToan>\r\n\t\t\t\t\t\t\t\t</NDHDon>\r\n\t\t\t\t\t\t\t</DLHDon>\r\n\t\t\t\t\t\t</HDon>\r\n\t\t\t\t\t</DSHDon>]]>" +
                            "\r\n\t\t\t\t</xmlInvData>\r\n\t\t\t\t<username>[username]</username>\r\n\t\t\t\t<password>[password]</password>" +
                            "\r\n\t\t\t\t<pattern>[pattern]</pattern>\r\n\t\t\t\t<serial>[serial]</serial>\r\n\t\t\t\t<convert>[convert]</convert>";
                        // tạo xml
                        mauHDon = mauTemplate.Replace("[Account]", acctN)
                                .Replace("[ACpass]", acctP)
                                .Replace("[FKey]", fkey)
                                .Replace("[username]", usrN)
                                .Replace("[password]", usrP)
                                .Replace("[pattern]", einvPattern)
                                .Replace("[serial]", einvSeri)
                                .Replace("[convert]", "0")
                                .Replace("[TTChung:NLap]", BRITENIX.Utilities.VNPT.WebUtils.ConvertDateMTT(invDateStr, false))
                                .Replace("[TTChung:DVTTe]", "VND")
                                .Replace("[TTChung:HTTToan]", payMethod)
                                .Replace("[NMua:Ten]", cusName)
                                .Replace("[NMua:MST]", cusTaxCode)
                                .Replace("[NMua:DChi]", cusAddr)
                                .Replace("[NMua:STKNHang]", cusBankNumber)
                                .Replace("[NMua:TNHang]", cusBankName)
                                .Replace("[NMua:DCTDTu]", email)
                                .Replace("[DSHHDVu]", HHDVu)
                                .Replace("[LTSuat]", xmlLTSuat)
                                .Replace("[TgTCThue]", cqtCuc)
                                .Replace("[TgTThue]", photdonPloai)
                                .Replace("[TgTTTBSo]", tthai)
                                .Replace("[TgTTTBChu]", vehicle);
                    }
                    catch (Exception ex)
                    {
                        // Any error while filling the template stops before posting.
                        errCode = 32;
                        errMsg = "Lỗi tạo dữ liệu xml cho HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không tạo được xml\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                }
                if (!stop)
                {
                    try
                    {
                        // Retries while the answer is empty, up to timeCnt attempts; an empty
                        // answer after every attempt ends as code 38.
                        int cnt = timeCnt;
                        // Sets the shared createFunc field, which stays changed for later calls on
                        // this instance.
                        createFunc = "ImportAndPublishInvMTT";
                        while (cnt-- > 0 && funcResult == "")
                        {
                            // The filled template itself, credentials included, is the parameter
                            // body passed to CallWebService.
                            funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlImportAndPublishInvMTT, ref xmlns, ref createFunc, ref mauHDon, timeOut, ref errMsg, sbLog);
                        }
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "URL" + urlImportAndPublishInvMTT + "\r\n");
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "POST HDDT thành công\r\n");
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi web service trả về: " + funcResult + "\r\n");
                    }
                    catch (Exception ex)
                    {
                        errCode = 33;
                        errMsg = "Lỗi trong quá trình POST HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không POST được HDDT\r\n" + ex + "\r\n");
                        qry = getSqlUpdate(TrTab, batch, RS);
                        stop = true;
                    }
                }
                if (!stop)
                {
                    // Kiểm tra xem có trả về hay không
                    if (funcResult != "")
                    {
                        // The answer is parsed as in createInvoiceVNPT: the serial comes after
                        // ";", and the number and date come after "-" and "_".
                        string[] funcResult_ = funcResult.Split(':');
                        int updateINVU4 = 3;

                        // Chuỗi web service trả về OK
                        if (funcResult_[0].Equals("OK"))
                        {
                            string[] funcResult_DATA = funcResult_[1].Split('-');
                            string[] funcResult_KEY = funcResult_DATA[0].Split(';');
                            string[] funcResult_INVNO = funcResult_DATA[1].Split('_');
                            //Lay ra ngay tao hoa don
                            string funcResult_DATE = funcResult_INVNO[2];
                            string funcResult_DATEAY = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref funcResult_DATE);
                            long trDate = BOSL.localsetting.DateParse(ref funcResult_DATEAY);
                            //Lay ra key hoa don
                            string einvTT = funcResult_KEY[1];
                            string einvKey = BRITENIX.Utilities.VNPT.WebUtils.EInvNumber(funcResult_INVNO[1], einvLength);
                            // Same success update as the non-MTT path.
                            qry = "Update " + TrTab + " Set U4=0, i11=N'" + SqlText(einvTT) + "', i12=N'" + SqlText(einvKey) + "', i5=" + trDate + " Where I In (" + invID + ")";
                            createResult = "OKH|" + einvPattern + "|" + funcResult_KEY[1] + "|" + einvKey;
                            errCode = 999;
                            errMsg = "";
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update\r\n");
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xử lý khi lỗi trả về\r\n");

                            // Same code table as the non-MTT path, except that -1 gets a message
                            // about the URL or the credentials.
                            int.TryParse(funcResult_[1].Split(' ')[0], out errCode);
                            switch (errCode)
                            {
                                case -1:
                                    errMsg = "Lỗi khi gửi yêu cầu tới Web Service. Kiểm tra lại URL service, thông tin xác thực (User/password)"; break;
                                case 0:
                                    errMsg = "Lỗi kết nối gateway."; break;
                                case 1:
                                    errMsg = "Tài khoản đăng nhập sai hoặc không có quyền."; break;
                                case 3:
                                    errMsg = "Lỗi dữ liệu, định dạng xml không đúng."; break;
                                case 5:
                                    errMsg = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)"; break;
                                case 6:
                                    errMsg = "Dải hóa đơn không đủ để phát hành theo lô gửi."; break;
                                case 7:
                                    errMsg = "User name không phù hợp, không tìm thấy company tương ứng cho user."; break;
                                case 10:
                                    errMsg = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn)."; break;
                                case 13:
                                    errMsg = "FKey tạo hóa đơn bị trùng."; break;
                                case 20:
                                    errMsg = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern"; break;
                                case 21:
                                    errMsg = "Hết dải hóa đơn"; break;
                                case 22: errMsg = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn."; updateINVU4 = 22; break;
                            }

                            // Kiểm tra và xử lý (nếu cần thiết) cho trường hợp hết dải
                            if (errCode == 20 || errCode == 21)
                            {
                                // Backup-series switch identical to the non-MTT path; it changes
                                // EINVSeri for later invoices only.
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dải seri hết. Xử lý chuyển dải\r\n");
                                string backupSeri = "";
                                bool seriFailed = false;
                                try
                                {
                                    string sqlSeri = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + SqlText(einvSeri) + "'";
                                    RS.Open(sqlSeri, Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                                    backupSeri = RS.EOF ? "" : RS.Fields["VAR2"].Value is DBNull ? "" : RS.Fields["VAR2"].Value.ToString();
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + (backupSeri == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                                }
                                catch (Exception ex)
                                {
                                    errCode = 35;
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy dải seri dự phòng\r\n" + ex + "\r\n");
                                    errMsg = "Lỗi khi lấy dải seri dự phòng";
                                    seriFailed = true;
                                }
                                finally
                                {
                                    if (RS.State != 0) RS.Close();
                                }
                                if (!seriFailed)
                                {
                                    if (backupSeri != "")
                                    {
                                        string sql = "Update EINVSeri Set C='" + SqlText(backupSeri) + "' Where C='" + SqlText(einvSeri) + "' And N='" + SqlText(einvPattern) + "' And POS=" + POS;
                                        bool checkErr = true;
                                        string msgErr = "";
                                        string oldRemark = "U";
                                        string tabName = "EINVSeri";
                                        long oldTrID = -1;
                                        try
                                        {
                                            BOSL.databasesys.SQLExec(ref RS, ref sql, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuyển dải dự phòng thành công\r\n");
                                        }
                                        catch (Exception ex)
                                        {
                                            errCode = 36;
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi chuyển dải seri dự phòng\r\n" + ex + "\r\n");
                                            errMsg = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                        }
                                    }
                                    else
                                    {
                                        errCode = 37;
                                        errMsg = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chưa có khai báo dải dự phòng\r\n");
                                    }
                                }
                            }
                            // The document is marked failed with the chosen U4, even when the
                            // backup series was switched.
                            qry = "Update " + TrTab + " Set U4=" + updateINVU4 + ",i11='EINVERROR',i12='" + SqlText(invNote) + "' Where I In (" + invID + ")";
                        }
                    }
                    else
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Không có dữ liệu truy vấn trả về\r\n");
                        qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(invNote) + "' Where I In (" + invID + ")";
                        errMsg = "Không nhận được phản hồi từ E-Invoice server.";
                        errCode = 38;
                    }
                }
                // Write-back and logging always run, as in createInvoiceVNPT.
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                }
                catch (Exception ex_)
                {
                    // An exception from this fallback goes to the outer catch as code 39.
                    string sqlErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlErr, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + ex_ + "\r\n");
                    txtUpdateError = 0;
                }
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Tạo bản ghi log vào EInvLog\r\n");
                    qry = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) Values(" + batch + "," + errCode.ToString() + "," + BOSL.localsetting.SQLgetDate() + ", N'" + SqlText(createResult + errCode.ToString() + "|" + errMsg) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate() + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "I";
                    string tabName = "EINVLog";
                    long oldTrID = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Ghi log thành công vào EInv\r\n");
                }
                catch (Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi ghi log vào EInvLog\r\n" + ex + "\r\n");
                    txtInsertEInvLog = 0;
                }
            }
            catch (Exception ex)
            {
                // Unexpected errors mark every qualifying row of the batch, as in the non-MTT
                // path.
                errCode = 39;
                errMsg = "Phát sinh lỗi khác";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi phát sinh khác trong qua trình xử lý HDDT\r\n" + ex + "\r\n");
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update ngược vào chứng từ gốc\r\n");
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    qry = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlText(invNote) + "' Where B In (" + batch + ") And ET=3 And Left(WaterClass,3)='333'";
                    BOSL.databasesys.SQLExec(ref RS, ref qry, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update vào chứng từ gốc thành công\r\n");
                }
                catch (Exception ex_)
                {
                    // An exception from this fallback propagates to CreateInvoiceMTT and becomes
                    // code 29.
                    string sqlErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool checkErr = true;
                    string msgErr = "";
                    string oldRemark = "U";
                    long oldTrID = Int64.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlErr, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi update vào chứng từ gốc\r\n" + ex_ + "\r\n");
                    txtUpdateError = 0;
                }
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Soát lại - ErrCode:" + errCode.ToString() + ", ErrMsg:" + errMsg + "  \r\n");
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về từ tạo HDDT: " + createResult + "|" + errCode.ToString() + "|" + errMsg + "|" + fkey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString() + "  \r\n");
            return createResult + "|" + errCode.ToString() + "|" + errMsg + "|" + fkey + "|" + txtUpdateError.ToString() + "|" + txtInsertEInvLog.ToString();
        }
        #endregion

        #region Multi Library
        /// <summary>
        /// MTT version of checkEinv with the same codes and return layout. It sends the key, an
        /// empty date range and the user credentials to the MTT lookup endpoint.
        /// </summary>
        public string checkEinvMTT(string batch, string trTab, ref long trID, ref string invKey, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                // Reads the same first row as checkEinv, so both check paths derive the same key.
                RS.Open("Select I, D, i11, U4 from " + trTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " Order By I", Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                string funcResult = "";
                string serial = "";
                string invNum = "";
                string errMsg = "";
                long trDate = 0;
                long trID_long = 0;
                if (!RS.EOF)
                {
                    trID_long = RS.Fields["I"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["I"].Value.ToString());
                    long trDate_ = RS.Fields["D"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["D"].Value.ToString());
                    invKey = BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(trID_long, trDate_, COMPANY);
                    trID = trID_long;
                }
                else
                {
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }
                int cnt = timeCnt;
                // Resets the shared function name before use.
                checkInvFunc = "listInvByCusFkey";
                // The date range is left empty, so only the key selects the invoice; the
                // credentials are inserted as given.
                string checkParams = ("<key>[key]</key>\r\n\t\t      <fromDate></fromDate>\r\n\t\t\t  <toDate></toDate>\r\n\t\t\t  <userName>[userName]</userName>\r\n\t\t\t  <userPass>[userPass]</userPass>")
                    .Replace("[key]", invKey).Replace("[userName]", usrN).Replace("[userPass]", usrP);

                // Up to timeCnt attempts while the answer is empty, as in checkEinv.
                while (cnt-- > 0 && funcResult == "")
                {
                    funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urllistInvByCusFkeyMTT, ref xmlns, ref checkInvFunc, ref checkParams, timeOut, ref errMsg, sbLog);
                }
                if (errMsg != "")
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi gửi dữ liệu lên web service: \r\n" + errMsg + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + errMsg;
                }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Dữ liệu web service trả về: \r\n" + System.Web.HttpUtility.HtmlDecode(funcResult) + "\r\n");
                if (funcResult != "")
                {
                    funcResult = System.Web.HttpUtility.HtmlDecode(funcResult);
                    // Short answers and non-numeric error codes throw and give code 7, as in
                    // checkEinv.
                    if (funcResult.Substring(0, 3) != "ERR")
                    {
                        string camp1 = "serial";
                        string camp2 = "invNum";
                        serial = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp1);
                        invNum = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp2);
                        if (invNum != "")
                        {
                            string camp3 = "status";
                            int status = int.Parse(BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp3));
                            string camp4 = "publishDate";
                            string publishDate = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp4);
                            string localDateEin = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref publishDate);
                            trDate = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localDateEin);
                            string camp5 = "CancelDate";
                            //Ngày hủy
                            string cancelDate = BRITENIX.Utilities.VNPT.WebUtils.ExtractToken(ref funcResult, ref camp5);
                            string localDateEinCancelED = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref cancelDate);
                            // Only statuses 1 and 5 return from the switch; any other falls
                            // through to code 2.
                            long trDateCAncel = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localDateEinCancelED); switch (status)
                            {
                                case 1:
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đang hiện hành.\r\n");
                                    return "1|" + serial + "|" + invNum + "|" + trDate + "||Hóa đơn đang hiện hành.";
                                case 5:
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn đã hủy.\r\n");
                                    return "5|" + serial + "|" + invNum + "|" + trDate + "|" + trDateCAncel + "|Hóa đơn đã hủy.";
                            }
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Hóa đơn không tồn tại.\r\n");
                            return "0|||||Hóa đơn không tồn tại";
                        }
                    }
                    else
                    {
                        errMsg = BRITENIX.Utilities.VNPT.WebUtils.GetErrMsg(int.Parse(funcResult.Split(':')[1]));
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Xảy ra lỗi khi kiểm tra hóa đơn: " + errMsg + "\r\n");
                        return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + errMsg;
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Quá thời gian xử lý.\r\n");
                    return "3|||||Quá thời gian xử lý.";
                }

            }
            catch (Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + ex + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
            return "2|||||Không kiểm tra được hóa đơn.";
        }
        /// <summary>
        /// MTT version of cancelEinv. It sends the account, the key and the user credentials to
        /// cancelInvNoPay on the MTT endpoint with no reason text, then updates the document and
        /// logs the outcome the same way.
        /// </summary>
        public string cancelEinvMTT(string batch, string TrTab, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "***----------Hủy HDDT----------***\r\n");
            long trID = 0;
            string invKey = "";
            string checkResult = checkEinvMTT(batch, TrTab, ref trID, ref invKey, sbLog);
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi kiểm tra HĐ: " + checkResult + "\r\n");
            string[] checkResultArr = checkResult.Split('|');
            string funcResult = "";
            string qry = "";
            string errMsg = "";
            string returnValue = "ERR";
            int errCode;
            // A non-numeric first field gives 0 and is treated as "not found".
            int.TryParse(checkResultArr[0], out errCode);
            if (errCode != 11)
            {
                switch (errCode)
                {
                    case 0:
                        qry = "u4=NULL";
                        errMsg = "Hóa đơn điện tử không tồn tại.";
                        break;
                    case 1:
                        {
                            string einvSerial = checkResultArr[1];
                            string einvNo = checkResultArr[2];
                            string einvDate = checkResultArr[3];
                            // Only these five values go into the request.
                            string checkParams = ("<Account>[Account]</Account>\r\n\t\t\t  <ACpass>[ACpass]</ACpass>\r\n\t\t\t  <fkey>[fkey]</fkey>\r\n\t\t\t  <userName>[userName]</userName>\r\n\t\t\t  <userPass>[userPass]</userPass>")
                                .Replace("[Account]", acctN).Replace("[ACpass]", acctP).Replace("[fkey]", invKey).Replace("[userName]", usrN).Replace("[userPass]", usrP);
                            string callErr = "";
                            int cnt = timeCnt;
                            // Changes the shared cancelFunc field, which also affects later
                            // cancelEinv calls on this instance.
                            cancelFunc = "cancelInvNoPay";
                            while (cnt-- > 0 && funcResult == "")
                            {
                                funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlcancelInvMTT, ref xmlns, ref cancelFunc, ref checkParams, timeOut, ref callErr, sbLog);
                            }
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi dữ liệu hủy hóa đơn web service trả về: " + funcResult + "\r\n");
                            if (callErr != "")
                            {
                                errMsg = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                                qry = "u4=-3";
                                errCode = 12;
                            }
                            else if (funcResult != "")
                            {
                                // An OK answer carries the cancel date after the colon.
                                if (funcResult.Substring(0, 2) == "OK")
                                {
                                    string cancelDate = funcResult.Split(':')[1];
                                    string localCancelDate = BRITENIX.Utilities.VNPT.WebUtils.VNPTDate2AyDate(ref cancelDate);
                                    long cancelELDate = BRITENIX.Utilities.VNPT.WebUtils.DateParse(ref localCancelDate);
                                    qry = "u4=0, i11='" + SqlText(einvSerial) + "', i12='" + SqlText(einvNo) + "', i5=" + einvDate + ", i6=" + cancelELDate;
                                    errMsg = "Hủy hóa đơn điện tử thành công.";
                                    returnValue = "OK";
                                }
                                else
                                {
                                    errMsg = "Kiểm tra lại xử lý sự cố. " + funcResult;
                                    qry = "u4=-3";
                                    errCode = 9;
                                }
                            }
                            else
                            {
                                errMsg = "Quá thời gian xử lý.";
                                qry = "u4=-3";
                                errCode = 3;
                            }
                        }
                        break;
                    case 5:
                        errMsg = "Hóa đơn điện tử đã hủy.";
                        qry = "u4=0, i11='" + SqlText(checkResultArr[1]) + "', i12='" + SqlText(checkResultArr[2]) + "', i5=" + checkResultArr[3] + ", i6=" + checkResultArr[4];
                        returnValue = "OK";
                        break;
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10:
                        errMsg = checkResultArr[5];
                        qry = "u4=-3";
                        break;
                }
            }
            else
            {
                errMsg = "Lỗi khi check HĐ.";
                qry = "u4=-3";
            }
            #region UpdateLocalDatabase
            byte txtUpdateE = 1;
            byte txtInsertE = 1;
            try
            {
                // Only the SET clause differs between outcomes; the row is the one the check
                // found.
                string sqlUpdInvoice = "Update " + TrTab + " Set " + qry + " Where I In (" + trID + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL update: " + sqlUpdInvoice + "\r\n");

                bool checkErr = true;
                string msgErr = "";
                string oldRemark = "U";
                long oldTrID = -1;
                BOSL.databasesys.SQLExec(ref RS, ref sqlUpdInvoice, ref checkErr, ref msgErr, ref msgErr, ref TrTab, ref oldTrID, ref oldRemark);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thành công.\r\n");
            }
            catch (Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Update thất bại\r\n" + ex + "\r\n");
                txtUpdateE = 0;
            }
            try
            {

                string errRtn2 = returnValue + "|" + errCode.ToString() + "|" + errMsg;
                // Op 'D' marks a cancel in EINVLog.
                string sqlInsertLog = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD)  Values(" + batch + "," + errCode.ToString() + "," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate() + ",'" + SqlText(errRtn2) + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi SQL insert: " + sqlInsertLog + "\r\n");

                bool checkErr = true;
                string msgErr = "";
                string oldRemark = "I";
                string tabName = "EINVLog";
                long oldTrID = -1;
                BOSL.databasesys.SQLExec(ref RS, ref sqlInsertLog, ref checkErr, ref msgErr, ref msgErr, ref tabName, ref oldTrID, ref oldRemark);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thành công.\r\n");
            }
            catch (Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Insert thất bại\r\n" + ex + "\r\n");
                txtInsertE = 0;
            }
            #endregion
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chuỗi trả về khi hủy HĐ: " + returnValue + "|" + errCode.ToString() + "|" + errMsg + "|" + txtUpdateE.ToString() + "|" + txtInsertE.ToString() + "\r\n");
            return returnValue + "|" + errCode.ToString() + "|" + errMsg + "|" + txtUpdateE.ToString() + "|" + txtInsertE.ToString();
        }
        /// <summary>
        /// Fetches the invoice view for the batch from the MTT endpoint and returns the service's
        /// raw answer. The key comes from the first row with Fin=1, or with Fin=0 and E=211; with
        /// no such row the request is sent with an empty key. Any exception returns ERR:-1, and an
        /// empty string means every attempt came back empty.
        /// </summary>
        public string exportEinvMTT(string batch, string TrTab, StringBuilder sbLog)
        {
            string funcResult = "";
            string errMsg = "";
            string fkey = "";
            int cnt = timeCnt;
            // The function name is local here, so this call leaves the shared function-name fields
            // unchanged.
            string key = "getInvViewFkey";
            try
            {
                // Selects by Fin and E instead of the WaterClass filter the check uses, so it may
                // pick a different first row.
                RS.Open("Select I, D From " + TrTab + " Where  (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=" + batch + " Order By I", Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified);
                if (!RS.EOF)
                {
                    long trID = RS.Fields["I"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["I"].Value.ToString());
                    long trDate = RS.Fields["D"].Value is DBNull ? 0 : Int64.Parse(RS.Fields["D"].Value.ToString());
                    fkey = BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(trID, trDate, COMPANY);
                }
                string param = ("<fkey>[fkey]</fkey>\r\n\t\t\t  <userName>[userName]</userName>\r\n\t\t\t  <userPass>[userPass]</userPass>")
                    .Replace("[fkey]", fkey).Replace("[userName]", usrN).Replace("[userPass]", usrP);
                // Up to timeCnt attempts while the answer is empty; errMsg is collected but is not
                // part of the result.
                while (cnt-- > 0 && funcResult == "")
                {
                    funcResult = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlgetInvViewFkeyNoPayMTT, ref xmlns, ref key, ref param, timeOut, ref errMsg, sbLog);
                }
                return funcResult;
            }
            catch
            {
                return "ERR:-1";
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }
        }
        #endregion Multi Library
        #endregion createOutsideLauncher
    }
}
