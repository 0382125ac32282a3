/*
 * Creates, checks, cancels and exports electronic invoices for one sales batch. It reads
 * transaction rows through ADODB, posts requests to the e-invoice web service through
 * WebUtils.CallWebService, and writes the outcome back into the transaction table and into
 * EINVLog. The constructor loads credentials, endpoint URLs and mode switches from EINVInfo,
 * EINVSign, MD.sysparams, EinvCfg, POS and MD.Company into instance fields; a failure there is
 * stored and only raised when a create method runs. Each create or cancel path first asks the
 * matching check method what the service holds under the batch's key, then creates, syncs, cancels
 * or reports the check error. One shared Recordset serves every query, so each step opens, reads
 * and closes it before the next, and results travel as pipe-separated strings led by a status or
 * code.
 */
using System;
using ADODB;
using System.Collections.Generic;
using System.Text;
using System.Web;
using BRITENIX.Models.EInvoice.VNPT;
using BRITENIX.Utilities.VNPT;
using BRITENIX;
using BOSL;
using Newtonsoft.Json;

namespace BRITENIX.Tools.VNPT
{
    /// <summary>
    /// Holds the per-POS configuration and one Recordset bound to the caller's connection.
    /// createInvVNPT builds one instance per call, but the methods also change instance fields
    /// (WSHIFT, digitNumber, isOldWS, createFunc, cancelFunc, checkInvFunc, einvSeri, einvPattern,
    /// einvExSeri), so an instance reused for several batches carries those values into later
    /// calls.
    /// </summary>
    public class EInvoiceServiceTNNQ
    {
        /*########## Khai báo các thông số config EINV ##########*/
        public bool arisingOnlyDate = false;
        /// <summary>
        /// Text of the point-of-sale id. It is concatenated unquoted into SQL against POS.I,
        /// EINVSign.pos, EinvCfg.POS, WShift.POS, EINVSeri.POS, DstID and EINVLog.pos, so it must
        /// hold a plain number; text that is not a number breaks each of those queries and sends
        /// the caller into its error path.
        /// </summary>
        public string POS;
        /// <summary>
        /// Company code. It is concatenated unquoted into the MD.Company lookup and the EINVLog
        /// inserts, trimmed and matched against the einv_nd123_list_Company list, and prefixed with
        /// a dot to customer codes and document numbers (COMPANY "12" and DocNo "A7" give "12.A7").
        /// It is also an input of WebUtils.EINVEncode for every invoice key, so changing it changes
        /// every key sent to the service.
        /// </summary>
        public string COMPANY;
        /// <summary>
        /// Shift id. An empty value skips the shift checks in both create paths. The text
        /// GETFROMSQL (any case, surrounding spaces ignored) is replaced by the WShift column of
        /// the invoice query's first row, and that replacement is stored back into this field, so
        /// later calls on the same instance use the replaced id.
        /// </summary>
        public string WSHIFT;
        /// <summary>
        /// Filled by createInvoiceVNPT from WShift.C and WShift.Ca as C alone or C-Ca (C "S1" with
        /// Ca "2" gives "S1-2"). It labels each SaleLog entry as wsId. The MTT path never sets it.
        /// </summary>
        public string WSHIFTCODE;
        /// <summary>
        /// Single recordset on the caller's connection, shared by every query in this class, by
        /// getInvKey and getSqlUpdate through their parameter, and by BOSL.databasesys.SQLExec
        /// through ref. Each block closes it in a finally when State is not 0, so the next Open
        /// finds it closed; two reads can never be open on it at the same time.
        /// </summary>
        private ADODB.Recordset RS;
        /// <summary>
        /// Set from einv_copyPAmt2PTotal. Any non-empty value makes each Product's Total the THHOA
        /// amount after construction, which in ND123 mode replaces the TTIEN amount the constructor
        /// put there.
        /// </summary>
        public string copyPAmountToPTotal = "";
        /// <summary>
        /// Seeded from einv_taxcode, then overwritten by the EINVSign row when one exists. It
        /// replaces the [=SIGN] marker in every URL read from MD.sysparams, and an empty value
        /// makes the constructor record an error.
        /// </summary>
        public string eSign = "";
        /// <summary>
        /// Account name and password sent with create and cancel requests. They are set first from
        /// EINVInfo, then overwritten by the merged EINVSign row; the password passes through
        /// BosBase.BUtils.TBTDecrypt before it is stored here.
        /// </summary>
        public string acctN = "";
        public string acctP = "";
        /// <summary>
        /// User name and password sent with create, check, cancel and export requests. They follow
        /// the same two-source loading and decryption as the account pair, and all four must be
        /// non-empty after loading.
        /// </summary>
        public string usrN = "";
        public string usrP = "";
        public string posC = "";
        public string posName = "";
        public string posAddr = "";
        /// <summary>
        /// Company name and address from MD.Company, used as the seller name and address of the
        /// invoice and, for the name, in the CC label of each SaleLog.
        /// </summary>
        public string CompName = "";
        public string CompAddr = "";
        /// <summary>
        /// Name of the parent company read as N9 and passed as the invoice's MQuan value; the exact
        /// text "3" is turned into "" and every other value is kept.
        /// </summary>
        public string CompParent = "";
        /// <summary>
        /// Written unquoted into the SysU column of every EINVLog insert, so it must be numeric
        /// text.
        /// </summary>
        public string U = "";
        /// <summary>
        /// Timeout passed unchanged to every CallWebService call. It is 3000 by default, 5000 when
        /// the einv_timeout row exists with a NULL value, and otherwise int.Parse of its text; a
        /// non-numeric text aborts the whole configuration load.
        /// </summary>
        private int timeOut = 3000;
        /// <summary>
        /// Number of calls per service request. Every retry loop runs while the counter is above
        /// zero and the reply is still empty: 3 means at most three calls, stopping at the first
        /// non-empty reply, and 0 means no call at all, which the callers then treat as no reply.
        /// </summary>
        private int timeCnt = 3;
        /// <summary>
        /// Passed with the returned invoice number to WebUtils.EInvNumber. It is 0 by default and
        /// also 0 when einv_len is NULL.
        /// </summary>
        private int einvLength = 0;
        /// <summary>
        /// Serial and pattern sent with a create request. Both are overwritten from the Seri and
        /// INVMaster columns of each invoice row, and einvSeri may then be replaced by einvExSeri
        /// when the shift counts as old.
        /// </summary>
        private string einvSeri = "";
        private string einvTT = "";
        private string einvPattern = "";
        /// <summary>
        /// Backup serial. Loaded from einv_seri, then overwritten by each invoice row's SeriOp (or
        /// "" when NULL) before the old-shift rule can copy it into einvSeri.
        /// </summary>
        private string einvExSeri = "";
        private string einvExTT = "";
        private string einvExPattern = "";
        private string xmlns = "http://tempuri.org/";

        /// <summary>
        /// Holds the failure of readConfigEINVVNPT. CreateInvoice and CreateInvoiceMTT rethrow it
        /// so the batch is marked with code 29; the check, cancel and export methods run with
        /// whatever values were loaded before the failure.
        /// </summary>
        private Exception exception;
        /// <summary>
        /// Marks the current shift as old, which switches the invoice to the SeriOp serial when one
        /// is present. It lives on the instance and changes only when the later-shift query runs or
        /// the date test sets it to true.
        /// </summary>
        private bool isOldWS = false;
        /// <summary>
        /// Selects the _nd123 URL keys, swaps which of CusName and Buyer becomes the invoice's
        /// customer name, picks the richer Product constructor and is passed to xmlCreate. It is
        /// set from the company list in MD.sysparams or by any EinvCfg row with EinvVersion=1 for
        /// this POS, and it is never reset to false.
        /// </summary>
        private bool isDecreeNo123 = false;

        /// <summary>
        /// Decimal places for line quantities. It stays 2 until WebUtils.GetEInvVersionConfig
        /// returns non-blank text, which is parsed and kept for later calls on this instance.
        /// </summary>
        private int digitNumber = 2;

        /// <summary>
        /// Consulted by both CreateInvoice methods. Only the single key listed in their switch
        /// leads to creation; with any other value a batch the service does not know returns an
        /// empty result.
        /// </summary>
        public string EINVService = "VNPT";
        /// <summary>
        /// Operation names passed by ref to CallWebService. createInvoiceVNPTMTT overwrites
        /// createFunc, cancelEinvMTT overwrites cancelFunc and checkEinvMTT reassigns checkInvFunc,
        /// so a later non-MTT call on the same instance sends whatever name was stored last.
        /// </summary>
        private string createFunc = "ImportAndPublishInv";
        private string checkInvFunc = "listInvByCusFkey";
        private string cancelFunc = "cancelInv";
        /// <summary>
        /// Endpoint URLs filled from MD.sysparams with [=SIGN] replaced by eSign. Only the create,
        /// check and cancel URLs of this set are required at load; the others may stay "".
        /// </summary>
        private string urlComCodeCheckData = "";
        private string urlCrossCheckData = "";
        private string urlImportAndPublishInv = "";
        private string urlcancelInv = "";
        private string urlconvertForVerifyFkey = "";
        private string urllistInvByCusFkey = "";
        private string urlgetInvViewFkeyNoPay = "";
        private string urlUpdateCus = "";
        /// <summary>
        /// MTT endpoints. When isDecreeNo123 is false their keys carry no suffix, so they receive
        /// the same values as the matching non-MTT URLs; none of them is checked for emptiness at
        /// load.
        /// </summary>
        private string urlImportAndPublishInvMTT = "";
        private string urlcancelInvMTT = "";
        private string urllistInvByCusFkeyMTT = "";
        private string urlgetInvViewFkeyNoPayMTT = "";

        #region ECR TNNQ
        /// <summary>
        /// Stores the identifiers, binds the shared recordset to conn and loads every setting once.
        /// The connection must already be usable. Configuration errors do not leave the
        /// constructor: they land in the exception field, and the success line is appended to sbLog
        /// only when loading and validation finished.
        /// </summary>
        public EInvoiceServiceTNNQ(string U, string POS, string COMPANY, string WSHIFT, ADODB.Connection conn, StringBuilder sbLog)
        {
            this.U = U;
            this.POS = POS;
            this.COMPANY = COMPANY;
            this.WSHIFT = WSHIFT;
            RS = new ADODB.Recordset();
            RS.ActiveConnection = conn;
            readConfigEINVVNPT(sbLog);
        }

        /// <summary>
        /// Only clears the reference; closing the recordset is left to the finally blocks of the
        /// methods.
        /// </summary>
        ~EInvoiceServiceTNNQ()
        {
            RS = null;
        }

        //Chuẩn hóa chuỗi đưa vào câu lệnh SQL
        private static string SqlEscape(string value)
        {
            // Doubles every single quote so the value stays inside one '...' SQL literal: a'b
            // becomes a''b. null becomes "". Nothing else is changed, so callers still wrap the
            // result in quotes themselves.
            return value == null ? "" : value.Replace("'", "''");
        }

        //Chuẩn hóa giá trị số đưa vào câu lệnh SQL
        private static string SqlLong(string value)
        {
            // Writes the parsed long back as digits, or the bare keyword NULL: "42" stays 42, " 7"
            // gives 7 because TryParse accepts surrounding white space, and "4.5" or "" gives
            // NULL. It feeds the dates taken from check replies into i5 and i6.
            long number;
            return long.TryParse(value, out number) ? number.ToString() : "NULL";
        }

        //Hàm khởi tạo, đọc file config EINV
        void readConfigEINVVNPT(StringBuilder sbLog)
        {
            // The outer try turns any failure, including the validation throws at the end, into
            // the exception field. The two inner catch blocks replace the real error with a fixed
            // message, so only that message reaches the caller.
            try
            {
                /*########## Lấy các thông số chung ##########*/
                try
                {
                    // Each EINVInfo row is a key in C with its value in N. Unknown keys are
                    // ignored, and a key present on several rows keeps the value of the last row
                    // read.
                    String sql = "Select C, N From EINVInfo";
                    RS.Open(sql);
                    while (!RS.EOF)
                    {
                        switch (RS.Fields["C"].Value.ToString())
                        {
                            case "einv_user": usrN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            // Stored passwords are decrypted with TBTDecrypt; a NULL value gives
                            // "" without calling it.
                            case "einv_upass": usrP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString()); break;
                            case "einv_acctn": acctN = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            case "einv_acctp": acctP = RS.Fields["N"].Value is DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString()); break;
                            // int.Parse on a non-numeric timeout, length or count throws and
                            // aborts the load through the inner catch below, leaving later rows
                            // unread.
                            case "einv_timeout": timeOut = RS.Fields["N"].Value is DBNull ? 5000 : int.Parse(RS.Fields["N"].Value.ToString()); break;
                            case "einv_len": einvLength = RS.Fields["N"].Value is DBNull ? 0 : int.Parse(RS.Fields["N"].Value.ToString()); break;
                            case "einv_xmlns": xmlns = RS.Fields["N"].Value is DBNull ? xmlns : RS.Fields["N"].Value.ToString(); break;
                            case "einv_timecnt": timeCnt = RS.Fields["N"].Value is DBNull ? 3 : int.Parse(RS.Fields["N"].Value.ToString()); break;
                            // These keys fill the einvEx fields, not einvPattern or einvSeri; the
                            // serial read here is later overwritten by each invoice row's SeriOp.
                            case "einv_pattern": einvExPattern = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            case "einv_seri": einvExSeri = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            case "einv_tt": einvExTT = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            // einv_taxcode only seeds eSign; the EINVSign query below overwrites
                            // it whenever that query returns a row.
                            case "einv_taxcode": eSign = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            case "einv_copyPAmt2PTotal": copyPAmountToPTotal = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString(); break;
                            // Any non-empty text, including "0" or "false", turns on date-only
                            // invoice dates in createInvoiceVNPT.
                            case "einv_onlyDate": arisingOnlyDate = !string.IsNullOrEmpty(RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString()); break;
                        }
                        RS.MoveNext();
                    }
                    RS.Close();

                    /*########## Lấy các thông số chữ ký ##########*/
                    sql = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP,"
                        + " Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP From"
                        + "(Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS.ToString() + ") "
                        + "S1 Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                    // S1 holds the EINVSign rows for this POS and S2 the rows whose pos is NULL,
                    // both with T NULL. Each side tags itself with TT=1 so the full join pairs
                    // them, and Coalesce prefers the POS row column by column, falling back to the
                    // shared row. With one row on each side this yields one merged row; with
                    // several the loop keeps the last. No row leaves the EINVInfo values in place.
                    RS.Open(sql);

                    while (!RS.EOF)
                    {
                        // These overwrite the EINVInfo values without checks; a NULL AcctN becomes
                        // "" through DBNull's text, which the validation below then rejects.
                        eSign = RS.Fields["C"].Value.ToString();
                        acctN = RS.Fields["AcctN"].Value.ToString();
                        acctP = BosBase.BUtils.TBTDecrypt(RS.Fields["AcctP"].Value.ToString());
                        usrN = RS.Fields["UserN"].Value.ToString();
                        usrP = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                        RS.MoveNext();
                    }
                    RS.Close();

                    //Lấy các giá trị config từ EINV
                    sql = "Select C,sysvalue From MD.sysparams where paramClass=79 and C='einv_nd123_list_Company'";
                    RS.Open(sql);
                    // The company list may be split by commas, semicolons, spaces or pipes: with
                    // sysvalue "01;05 07" and COMPANY " 05" the trimmed "05" matches and ND123
                    // mode turns on. A missing row leaves the flag false.
                    if (!RS.EOF && Array.IndexOf(RS.Fields["sysvalue"].Value.ToString().Split(new[] { ',', ';', ' ', '|' }, StringSplitOptions.RemoveEmptyEntries), COMPANY.Trim()) >= 0)
                    {
                        isDecreeNo123 = true;
                    }
                    RS.Close();

                    // Kiem tra chuyen doi hoa don co ma so thue
                    try
                    {
                        // Any EinvCfg row with EinvVersion=1 for this POS also turns ND123 mode
                        // on. Errors here are swallowed and leave the flag as it was, so the URL
                        // selection below still runs.
                        sql = "Select * From EinvCfg Where EinvVersion=1 And POS =" + POS.ToString();
                        RS.Open(sql);
                        if (!RS.EOF)
                        {
                            isDecreeNo123 = true;
                        }
                        RS.Close();

                    }
                    catch { }
                    finally
                    {
                        // Closes the recordset if the EinvCfg query threw while it was open, so
                        // the sysparams query can reuse it.
                        if (RS.State != 0) RS.Close();
                    }
                    // URL keys are matched by exact name built from the mode suffix, so the ND123
                    // decision must be final before this loop. With ND123 on,
                    // einv_nd123_url_cancelInv fills urlcancelInv and einv_nd123MTT_url_cancelInv
                    // fills urlcancelInvMTT; with it off, einv_url_cancelInv fills both.
                    sql = "Select C,sysvalue From MD.sysparams where paramClass=79";
                    RS.Open(sql);
                    while (!RS.EOF)
                    {
                        var sysVarName = RS.Fields["C"].Value.ToString();
                        var ndType = isDecreeNo123 ? "_nd123" : "";
                        // The [=SIGN] marker inside a stored URL is replaced by eSign, so the same
                        // stored row yields a different endpoint for each tax code.
                        var sysvalue = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);
                        if (sysVarName == string.Format("einv{0}_url_ComCodeCheckData", ndType))
                        {
                            urlComCodeCheckData = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_CrossCheckData", ndType))
                        {
                            urlCrossCheckData = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_ImportAndPublishInv", ndType))
                        {
                            urlImportAndPublishInv = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_cancelInv", ndType))
                        {
                            urlcancelInv = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_convertForVerifyFkey", ndType))
                        {
                            urlconvertForVerifyFkey = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_listInvByCusFkey", ndType))
                        {
                            urllistInvByCusFkey = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_getInvViewFkeyNoPay", ndType))
                        {
                            urlgetInvViewFkeyNoPay = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_UpdateCus", ndType))
                        {
                            urlUpdateCus = sysvalue;
                        }
                        // Both chains run for every row, so a single key can fill a normal and an
                        // MTT field in the same pass.
                        ndType = isDecreeNo123 ? "_nd123MTT" : "";
                        if (sysVarName == string.Format("einv{0}_url_ImportAndPublishInv", ndType))
                        {
                            urlImportAndPublishInvMTT = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_cancelInv", ndType))
                        {
                            urlcancelInvMTT = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_listInvByCusFkey", ndType))
                        {
                            urllistInvByCusFkeyMTT = sysvalue;
                        }
                        else if (sysVarName == string.Format("einv{0}_url_getInvViewFkeyNoPay", ndType))
                        {
                            urlgetInvViewFkeyNoPayMTT = sysvalue;
                        }

                        RS.MoveNext();
                    }
                    RS.Close();
                }
                catch
                {
                    // Replaces the original error with a fixed message; the finally still closes
                    // the recordset.
                    throw new Exception("Lỗi khi lấy thông số chung để tạo HĐĐT");
                }
                finally { if (RS.State != 0) RS.Close(); }
                try
                {
                    //lấy các thông tin về cửa hàng, công ty
                    String sql = "Select * From POS Where I=" + POS;
                    // POS and company are looked up by the ids given to the constructor; no
                    // matching row leaves the fields at "".
                    RS.Open(sql);
                    if (!RS.EOF)
                    {
                        posC = RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString();
                        posName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        posAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                    }
                    RS.Close();
                    // C2 is the parent company joined on PARENT; Coalesce returns '' when there is
                    // none, so N9 is never NULL.
                    sql = "Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + COMPANY;
                    RS.Open(sql);
                    if (!RS.EOF)
                    {
                        CompName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        CompAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                        // N9 equal to "3" becomes ""; every other value, including "", is kept as
                        // CompParent.
                        CompParent = RS.Fields["N9"].Value is DBNull || RS.Fields["N9"].Value.ToString() != "3" ? RS.Fields["N9"].Value.ToString() : "";
                    }
                    RS.Close();
                }
                catch
                {
                    throw new Exception("Lỗi khi lấy thông tin cửa hàng, công ty");
                }
                finally { if (RS.State != 0) RS.Close(); }

                //Kiểm tra qua các thông số chữ ký số:
                if (acctN == "" || acctP == "" || usrN == "" || usrP == "" || eSign == "")
                {
                    throw new Exception("Dữ liệu chữ ký số sai hoặc chưa khai báo chữ ký số cho " + posName);
                }
                // Only these three URLs are required; a missing MTT or export URL shows up only
                // when that path calls the service.
                if (urlImportAndPublishInv == "")
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }
                if (urllistInvByCusFkey == "")
                {
                    throw new Exception("Chưa khai báo url kiểm tra EInvoice!");
                }
                if (urlcancelInv == "")
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }


                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lấy xong thông số cấu hình E-Invoice\r\n");
            }
            catch (Exception er)
            {
                // Fields loaded before the failure keep their values; only the create methods
                // refuse to run with them.
                exception = er;
            }
        }

        //Hàm tạo hóa đơn điện tử
        public string CreateInvoice(string TrType, string batch, string sqlCommand, string TrTab, StringBuilder sbLog)
        {
            // Returns the string built by createInvoiceVNPT; CHECKOK| pattern |serial|text (with
            // spaces around the pattern) for an invoice the service already holds;
            // ERR|code|message|invKey|0|0 for a failed check; ERR|29|... after an exception; or ""
            // when the check code is 5 or any value the switch does not list.
            String rslt = "";
            try
            {
                // A configuration failure from the constructor surfaces here and is handled by the
                // catch below as code 29.
                if (exception != null)
                {
                    throw exception;
                }

                long trID = 0;
                String invKey = "";
                // checkEinv sets trID and invKey from the first matching transaction row and
                // returns code|serialToken|invNum|publishDate|cancelDate|message. Every one of its
                // returns has six fields, so index 5 always holds the message.
                String rsltCheck = checkEinv(batch, TrTab, ref trID, ref invKey, sbLog);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi kiểm tra HĐ: " + rsltCheck + "\r\n");
                String[] rsltCheckSplit = rsltCheck.Split('|');
                sbLog.Append(rsltCheck);
                int errCodeCheck;
                // A first field that does not parse gives 0 and is treated like "not found", which
                // leads to creation.
                int.TryParse(rsltCheckSplit[0], out errCodeCheck);
                string msg;
                switch (errCodeCheck)
                {
                    case 0: // HĐ không tồn tại thì tạo HĐ mới
                        {
                            switch (EINVService)
                            {
                                case "VNPT":
                                    {
                                        // Creation runs only when the service reports no invoice
                                        // for the key, so one batch cannot produce a second
                                        // invoice under the same key.
                                        rslt = createInvoiceVNPT(sqlCommand, TrTab, batch, sbLog);
                                        break;
                                    }
                            }
                            break;
                        }
                    case 1: //HĐ đang hiện hành thì bỏ qua
                        {
                            // Field 1 is the check reply's serial token, field 2 its invNum and
                            // field 3 the publish date, which is what the update writes into i5.
                            // Example: "1|AA|42|86400||..." stores AA in i11, 42 in i12 and 86400
                            // in i5.
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];
                            bool _noError = true;
                            string _msg = "";
                            string _msg2 = "";
                            string _sysU = "U";
                            // Holds the batch number, passed as the id argument of SQLExec like
                            // the other calls.
                            long _companyID = long.Parse(batch);

                            // trID is the row id checkEinv found; the ET = 3 condition limits the
                            // update to that kind of row.
                            string updateInfoSQL = "Update " + TrTab + " Set U4 = 0, i12 = '" + SqlEscape(serial) + "', i11 = '" + SqlEscape(pattern) + "',i5 = " + SqlLong(invID) + " Where I In (" + trID + ") And ET = 3";
                            BOSL.databasesys.SQLExec(ref RS, ref updateInfoSQL, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _companyID, ref _sysU);
                            rslt = "CHECKOK| " + pattern + " |" + serial + "|" + "Đã cập nhật hóa đơn điện tử ";
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + updateInfoSQL);
                        }
                        break;
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10:
                        {
                            // These are checkEinv's own failure codes; the message is passed on
                            // and the two trailing zeros report that no update and no log insert
                            // were made.
                            msg = rsltCheckSplit[5];
                            rslt = "ERR|" + errCodeCheck.ToString() + "|" + msg + "|" + invKey + "|0|0";
                            break;
                        }
                }
            }
            catch (Exception er)
            {
                int rsltInsert = 1;
                int rsltUpdate = 1;

                // The catch rebuilds the key and an error update from the table, since the failure
                // may come before checkEinv ran. Both helpers swallow their own errors: the key
                // may be "" and the update falls back to a batch-wide statement.
                string invKey = getInvKey(TrTab, batch, RS);
                string sqlUpdate = getSqlUpdate(TrTab, batch, RS);

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");
                //Update lỗi vào giao dịch gốc
                try
                {
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    // long.Parse of a non-numeric batch throws here; the inner catch reports it as
                    // a failed update.
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    rsltUpdate = 0;
                }

                //insert log lỗi vào EINV Log
                try
                {
                    // ercode 29, T 2 and Op 'I' mark a creation failure; the remark is ERR|29|
                    // followed by the quote-doubled exception message, and both dates come from
                    // BOSL.localsetting.SQLgetDate.
                    sqlUpdate = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                            + "Values(" + batch + ",29," + BOSL.localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + SqlEscape(er.Message) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "I";
                    string tableEINVLogName = "EINVLog";
                    long _batch = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _batch, ref _sysU);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n" + er + "\r\n");
                }
                catch
                {
                    rsltInsert = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n" + er + "\r\n");
                }

                // The trailing flags are 1 when the update or the log insert ran without throwing,
                // and 0 otherwise.
                rslt = "ERR|29|" + er.Message + "|" + invKey + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString();
            }
            return rslt;
        }

        //Hàm tạo hóa đơn điện tử - VNPT
        private string createInvoiceVNPT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {
            // Runs the creation pipeline: read header and lines from sqlCommand, resolve the shift
            // and serial, collect pump sale logs, build the request, post it with retries,
            // interpret the reply, then write the status back to the transaction row and append an
            // EINVLog row. Each failing stage sets errCode and msg, prepares an error update and
            // jumps to sqlTask, so the write-back and logging still happen.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Tạo HDDT----------***\r\n");
            string rsltVNPT = "";
            string msg = "";
            string rsltCreate = "";
            string sqlUpdate = "";
            string invKey = "";
            string invID = "";
            string idHoaDon = "";
            // Stays null until the request model is built; a failure while building jumps past the
            // POST, so it is never used unset.
            BRITENIX.Models.EInvoice.VNPT.xmlCreate xmlData = null;
            // -1 is only the starting value; every path that reaches the log sets a stage code, a
            // service code or 999.
            int errCode = -1;
            int rsltLog = 1;
            int rsltInsert = 1;

            // Stays ERRH unless the service answers OK, in which case it becomes
            // OKH|pattern|number part|invoice number.
            rsltVNPT = "ERRH";
            string customerCode = "";
            string CName = "";
            string Buyer = "";
            string DChi = "";
            string phone = "";
            string MST = "";
            string TToan = "";
            string ThHoaKCT = "";
            string ThVat0 = "";
            string ThHoa0 = "";
            string ThHoa5 = "";
            string ThVat5 = "";
            string ThHoa8 = "";
            string ThVat8 = "";
            string ThHoa10 = "";
            string ThVat10 = "";
            string VatPerc = "";
            string remarks = "";
            string dateInv = "";
            string SLe = "";
            string SName = "";
            string SAddress = "";
            string PosName = "";
            string HDSo = "";
            string MQuan = "";
            string docDateStr = "";
            string invType = "";
            string WShift = "";
            string email = "";
            string uPOS = "";
            string tableLog = "";

            long docDate = 0;

            // Collects the lines passed to the Invoice model; rows carrying extRow are left out of
            // it but not out of the totals.
            List<Product> _product = new List<Product>();

            string ThHoa = "";
            string ThVat = "";
            string sTot = "";
            string SoTienBangChu = "";

            try
            {
                //Lấy các thông số cấu hình IOT
                string digitNumberConfig = WebUtils.GetEInvVersionConfig(RS, POS);
                // Per-POS quantity precision. A blank value keeps the current digitNumber;
                // non-numeric text throws into the outer catch and ends as code 39.
                if (!string.IsNullOrEmpty(digitNumberConfig.Trim())) digitNumber = int.Parse(digitNumberConfig);


                try
                {
                    // sqlCommand must return the header columns on every row plus one row per
                    // invoice line, with all rows of this batch (column B) first. Header values
                    // come from the first row, and the line loop stops at the first row whose B
                    // differs.
                    RS.Open(sqlCommand);
                    if (!RS.EOF)
                    {
                        try
                        {
                            if (WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                            {
                                // A missing WShift column is ignored and leaves WSHIFT unchanged;
                                // a NULL value sets it to "", which skips the shift checks.
                                try { WSHIFT = RS.Fields["WShift"].Value is DBNull ? "" : RS.Fields["WShift"].Value.ToString(); } catch { }
                            }
                            // A NULL customer code or document number stays "" without the company
                            // prefix.
                            customerCode = RS.Fields["CusCode"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["CusCode"].Value.ToString();
                            // In ND123 mode CusName becomes the invoice's customer name and Buyer
                            // the buyer; otherwise the two columns are swapped.
                            if (isDecreeNo123)
                            {
                                CName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                                Buyer = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                            }
                            else
                            {
                                CName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                                Buyer = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                            }
                            DChi = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                            phone = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                            MST = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                            TToan = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            // The text INVC maps to -1; any other value is parsed and rounded half
                            // to even, so 7.6 gives 8, 8.5 gives 8 and 9.5 gives 10.
                            VatPerc = RS.Fields["VatPerc"].Value is DBNull ? "" : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1");
                            // Numeric copy used to pick the tax bucket; NULL becomes -999, which
                            // matches none of the buckets.
                            decimal tVatPerc = RS.Fields["VatPerc"].Value is DBNull ? -999 : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1);
                            remarks = RS.Fields["Remarks"].Value is DBNull ? "" : (RS.Fields["REMARKS"].Value).ToString();
                            // arisingOnlyDate picks WebUtils.DateStrVN over DateTimeStrVN for the
                            // invoice date; the document date always uses the date-time form.
                            if (arisingOnlyDate)
                            {
                                dateInv = RS.Fields["InvDate"].Value is DBNull ? "" : WebUtils.DateStrVN((RS.Fields["InvDate"].Value).ToString());
                            }
                            else
                            {
                                dateInv = RS.Fields["InvDate"].Value is DBNull ? "" : WebUtils.DateTimeStrVN((RS.Fields["InvDate"].Value).ToString());
                            }

                            // The seller fields come from the loaded company and POS values, not
                            // from the query.
                            SLe = "1";
                            SName = CompName;
                            SAddress = CompAddr;
                            PosName = posName;
                            HDSo = RS.Fields["DocNo"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["DocNo"].Value.ToString();
                            MQuan = CompParent; //mã quan hệ ngân sách
                            docDateStr = RS.Fields["DocDate"].Value is DBNull ? "" : WebUtils.DateTimeStrVN((RS.Fields["DocDate"].Value).ToString());
                            invType = RS.Fields["INVType"].Value is DBNull ? "" : (RS.Fields["INVType"].Value).ToString();
                            WShift = WSHIFT;
                            email = RS.Fields["email"].Value is DBNull ? "" : RS.Fields["email"].Value.ToString();
                            uPOS = posC;
                            // InvDate is parsed as a long and later split into days with 86400 per
                            // day; NULL gives 0.
                            docDate = RS.Fields["InvDate"].Value is DBNull ? 0 : long.Parse(RS.Fields["InvDate"].Value.ToString());
                            // invKey is the service-side key built from the InvKey column, InvDate
                            // and COMPANY. invID keeps the raw InvKey for the I In (...) filter of
                            // the write-back, so that column must carry the transaction row id.
                            invKey = RS.Fields["InvKey"].Value is DBNull ? "" : WebUtils.EINVEncode(long.Parse(RS.Fields["InvKey"].Value.ToString()), docDate, COMPANY);
                            // These overwrite the instance pattern and serials for this invoice; a
                            // NULL SeriOp clears the backup serial to "".
                            einvPattern = RS.Fields["INVMaster"].Value is DBNull ? "" : RS.Fields["INVMaster"].Value.ToString();
                            einvSeri = RS.Fields["Seri"].Value is DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                            einvExSeri = RS.Fields["SeriOp"].Value is DBNull ? "" : RS.Fields["SeriOp"].Value.ToString();

                            invID = RS.Fields["InvKey"].Value is DBNull ? "" : RS.Fields["InvKey"].Value.ToString();
                            // Column N is kept and written to i12 by every error update.
                            idHoaDon = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");


                            // Running sums across all line rows, including rows left out of the
                            // product list by extRow.
                            double tot7 = 0;
                            double thHoa7 = 0;
                            double thVat7 = 0;

                            // All rows of the batch must come before any other batch. B is
                            // compared as text, so "12" and "012" count as different batches.
                            while (!RS.EOF && batch == RS.Fields["B"].Value.ToString())
                            {
                                string ProdCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                                string ProdName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                                string prodUnit = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                                // The (decimal) cast needs Qty and Price to arrive as decimals;
                                // another numeric type throws InvalidCastException, which ends as
                                // code 30. Quantity is rounded to digitNumber places and price to
                                // 4, then a comma becomes a dot: 1,5 from a comma-decimal culture
                                // becomes "1.5".
                                string prodQuan = RS.Fields["Qty"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Qty"].Value, digitNumber).ToString().Replace(",", ".");
                                string prodPrice = RS.Fields["Price"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Price"].Value, 4).ToString().Replace(",", ".");
                                // THHOA, TVAT and TTIEN are parsed from their text with
                                // double.Parse; NULL counts as 0, and the sums below are binary
                                // floating point.
                                double prodTotal = RS.Fields["THHOA"].Value is DBNull ? 0 : double.Parse(RS.Fields["THHOA"].Value.ToString());
                                double prodVat = RS.Fields["TVAT"].Value is DBNull ? 0 : double.Parse(RS.Fields["TVAT"].Value.ToString());
                                double totalAmount = RS.Fields["TTIEN"].Value is DBNull ? 0 : double.Parse(RS.Fields["TTIEN"].Value.ToString());
                                // Uses the same INVC and rounding rule as the header rate; it only
                                // reaches the product in ND123 mode.
                                string prodVatPerc = RS.Fields["VatPerc"].Value is DBNull ? "" : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1");
                                string pType = RS.Fields["rowType"].Value is DBNull ? "0" : RS.Fields["rowType"].Value.ToString();
                                // Default shape: the line total is THHOA with no separate tax
                                // fields. In ND123 mode the total becomes TTIEN, and THHOA, TVAT
                                // and the line rate are passed separately.
                                Product product = new Product(ProdCode, ProdName, prodUnit, prodQuan, prodPrice, prodTotal.ToString().Replace(",", "."), pType, "", "", "");
                                if (isDecreeNo123)
                                {
                                    product = new Product(ProdCode, ProdName, prodUnit, prodQuan, prodPrice, totalAmount.ToString().Replace(",", "."), pType, prodTotal.ToString().Replace(",", "."), prodVat.ToString().Replace(",", "."), prodVatPerc);
                                }
                                // A non-empty copyPAmt2PTotal setting forces Total back to THHOA
                                // after either constructor.
                                if (!string.IsNullOrEmpty(copyPAmountToPTotal))
                                {
                                    product.Total = prodTotal.ToString().Replace(",", ".");
                                }

                                // A non-empty extRow keeps the row out of the product list while
                                // it still counts toward the totals; a missing extRow column
                                // throws inside the try and is treated as empty.
                                var txh = "";
                                try
                                {
                                    txh = RS.Fields["extRow"] != null && !(RS.Fields["extRow"].Value is DBNull) ? RS.Fields["extRow"].Value.ToString() : "";
                                }
                                catch { }
                                if (txh == "")
                                {
                                    _product.Add(product);
                                }

                                tot7 += totalAmount;
                                thHoa7 += prodTotal;
                                thVat7 += prodVat;

                                RS.MoveNext();
                            }

                            // The untaxed and tax sums keep full precision, while the grand total
                            // is rounded to a whole number half to even (100.5 gives 100, 101.5
                            // gives 102) before WebUtils.numberToWord spells it out.
                            ThHoa = thHoa7.ToString().Replace(",", ".");
                            ThVat = thVat7.ToString().Replace(",", ".");
                            sTot = Math.Round(tot7).ToString().Replace(",", ".");
                            SoTienBangChu = WebUtils.numberToWord(sTot);

                            // Only the first row's rate chooses the bucket, and the whole batch
                            // sum goes into it: rate 8 fills ThHoa8 and ThVat8, INVC (-1) fills
                            // only ThHoaKCT, and a rate such as 7 or a NULL rate (-999) leaves
                            // every bucket empty.
                            if (tVatPerc == -1)
                            { ThHoaKCT = ThHoa; }
                            else if (tVatPerc == 0)
                            {
                                ThHoa0 = ThHoa; ThVat0 = ThVat;
                            }
                            else if (tVatPerc == 5)
                            {
                                ThHoa5 = ThHoa; ThVat5 = ThVat;
                            }
                            else if (tVatPerc == 8)
                            {
                                ThHoa8 = ThHoa; ThVat8 = ThVat;
                            }
                            else if (tVatPerc == 10)
                            {
                                ThHoa10 = ThHoa; ThVat10 = ThVat;
                            }

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception er1)
                        {
                            // Code 30 marks a failure while reading the rows; the rethrow carries
                            // a fixed text to the catch below.
                            errCode = 30;
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO" + "\r\n" + er1.StackTrace + "\r\n");
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");
                        }
                    }
                    else
                    {
                        // A query that returns no rows at all is code 31.
                        errCode = 31;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)" + "\r\n");
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch (Exception er)
                {
                    // Any error other than 30, including a failing Open of sqlCommand, is reported
                    // as 31. Both helpers then build the error update and the key from the table
                    // itself, because the header values may not have been read.
                    errCode = errCode != 30 ? 31 : errCode;
                    msg = errCode == 30 || errCode == 31 ? er.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không lấy được dữ liệu từ chứng từ ZALTALIO" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    invKey = getInvKey(TrTab, batch, RS);
                    // goto leaves the try/catch; the finally below still runs and closes the
                    // recordset before sqlTask uses it.
                    goto sqlTask;
                }
                finally { if (RS.State != 0) RS.Close(); }

                // Shift checks run only with a shift id; they decide WSHIFTCODE for the pump logs
                // and whether the invoice goes out on the backup serial.
                if (WSHIFT != "")
                {
                    try
                    {
                        // WShift.I is matched against WSHIFT unquoted, so it must be a numeric id.
                        // A missing shift leaves wDate empty and WSHIFTCODE "".
                        sqlUpdate = "Select WDATE, C, Ca From WShift Where I=" + WSHIFT;
                        RS.Open(sqlUpdate);
                        string wDate = !RS.EOF ? RS.Fields["WDATE"].Value.ToString() : "";
                        string wCode = !RS.EOF ? RS.Fields["C"].Value.ToString() : "";
                        string wString = !RS.EOF && !(RS.Fields["Ca"].Value is DBNull) ? RS.Fields["Ca"].Value.ToString() : "";
                        WSHIFTCODE = wCode + (string.IsNullOrEmpty(wString) ? "" : "-" + wString);
                        RS.Close();
                        if (wDate != "")
                        {
                            // Any shift of this POS with a later WDATE makes the current shift
                            // old. WDATE is inserted unquoted, so it must be numeric.
                            sqlUpdate = "Select WDATE From WShift Where WDATE>" + wDate + " And POS=" + POS;
                            RS.Open(sqlUpdate);
                            isOldWS = !RS.EOF;
                            RS.Close();
                        }
                    }
                    catch (Exception er)
                    {
                        // Code 34 uses the table-derived error update; invKey keeps the value read
                        // from the invoice row.
                        errCode = 34;
                        msg = "Lỗi khi kiểm tra ca";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không kiểm tra được ca" + "\r\n" + er + "\r\n");
                        sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                        goto sqlTask;
                    }
                    // docDate - docDate % 86400 is the start of the invoice's day: 90000 gives
                    // 86400. If BOSL's parsed current date is greater than that day start, the
                    // shift is treated as old as well.
                    string curDate = BOSL.localsetting.AyDate();
                    if (BOSL.localsetting.DateParse(ref curDate) > docDate - (docDate % 86400)) isOldWS = true;
                    // An old shift switches the serial to the row's SeriOp, but only when one is
                    // present.
                    if (isOldWS && einvExSeri != "") einvSeri = einvExSeri;
                }

                try
                {
                    // Pump sale logs for the batch reference, joined to product and pump codes;
                    // each becomes a SaleLog labelled with company, POS and WSHIFTCODE, with NULL
                    // texts as "" and NULL numbers as 0.
                    List<SaleLog> saleLogList = new List<SaleLog>();
                    RS.Open(@"Select TxnID,EndTime,StartTime,SalePrice,P.C As ProductCode,P.N As ProductName,Pump.C As PumpCode,Pump.N As PumpName,PayQty,PayAmt
                                From SaleLog Inner Join MD.P On P.I=SaleLog.P Inner Join Pump On Pump.I=SaleLog.Pump Where ZaltalioRefId=" + batch);
                    if (!RS.EOF)
                    {
                        while (!RS.EOF)
                        {
                            saleLogList.Add(
                                    new SaleLog
                                    {
                                        idLog = RS.Fields["TxnID"].Value is DBNull ? "" : RS.Fields["TxnID"].Value.ToString(),
                                        batch = batch,
                                        CC = COMPANY + " - " + CompName, //công ty
                                        pos = posC + " - " + posName, //cửa hàng
                                        wsId = WSHIFTCODE, //ca codeshift
                                        endDate = RS.Fields["EndTime"].Value is DBNull ? "" : WebUtils.DateTimeStrVN(RS.Fields["EndTime"].Value.ToString()),
                                        startDate = RS.Fields["StartTime"].Value is DBNull ? "" : WebUtils.DateTimeStrVN(RS.Fields["StartTime"].Value.ToString()),
                                        priceLog = RS.Fields["SalePrice"].Value is DBNull ? 0 : double.Parse(RS.Fields["SalePrice"].Value.ToString()),
                                        pumpCode = RS.Fields["PumpCode"].Value is DBNull ? "" : RS.Fields["PumpCode"].Value.ToString(),
                                        pumpName = RS.Fields["PumpName"].Value is DBNull ? "" : RS.Fields["PumpName"].Value.ToString(),
                                        productCode = RS.Fields["ProductCode"].Value is DBNull ? "" : RS.Fields["ProductCode"].Value.ToString(),
                                        productName = RS.Fields["ProductName"].Value is DBNull ? "" : RS.Fields["ProductName"].Value.ToString(),
                                        qtyLog = RS.Fields["PayQty"].Value is DBNull ? 0 : double.Parse(RS.Fields["PayQty"].Value.ToString()),
                                        thanhTienLog = RS.Fields["PayAmt"].Value is DBNull ? 0 : double.Parse(RS.Fields["PayAmt"].Value.ToString())
                                    }
                                );
                            RS.MoveNext();
                        }
                    }

                    string sJson = JsonConvert.SerializeObject(saleLogList);
                    // The list is serialized with Json.NET and Base64-encoded from UTF-8 so it
                    // travels as one plain string in the invoice; an empty list still yields the
                    // encoding of "[]".
                    sJson = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sJson));
                    tableLog = sJson;

                }
                catch (Exception er)
                {
                    // A failed pump-log query stops creation: the error update and key are rebuilt
                    // from the table and the flow jumps to the write-back.
                    msg = errCode == 50 ? er.Message : "Lỗi truy vấn dữ liệu log bơm";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không lấy được dữ liệu log bơm" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    invKey = getInvKey(TrTab, batch, RS);
                    goto sqlTask;
                }
                finally { if (RS.State != 0) RS.Close(); }

                try
                {
                    //Tạo dữ liệu xml tạo hóa đơn điện tử
                    BRITENIX.Models.EInvoice.VNPT.Invoice invoice = new BRITENIX.Models.EInvoice.VNPT.Invoice(customerCode, CName, Buyer, DChi, phone, MST, TToan, _product, ThHoa, VatPerc, ThVat, sTot, SoTienBangChu, remarks, dateInv, SLe, SName, SAddress, PosName, HDSo, MQuan, docDateStr, invType, WShift, "", email, "", uPOS, "", "", ThHoaKCT, ThVat0, ThHoa0, ThHoa5, ThVat5, ThHoa8, ThVat8, ThHoa10, ThVat10, "", "", "", "", tableLog);
                    BRITENIX.Models.EInvoice.VNPT.Invs invs = new BRITENIX.Models.EInvoice.VNPT.Invs(invKey, invoice);
                    // xmlCreate combines account and user credentials, the current pattern and
                    // serial (possibly the backup), a fixed "0" and the ND123 flag into the
                    // request model.
                    xmlData = new BRITENIX.Models.EInvoice.VNPT.xmlCreate(acctN, acctP, invs, usrN, usrP, einvPattern, einvSeri, "0", ref sbLog, isDecreeNo123);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Tạo xml thành công" + "\r\n");
                }
                catch (Exception er)
                {
                    errCode = 32;
                    msg = "Lỗi tạo dữ liệu xml cho HĐĐT";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không tạo được xml" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    goto sqlTask;
                }

                //POST dữ liệu lên dịch vụ WS lấy fkey, kèm fkey tạo hóa đơn
                try
                {
                    string xmlCreate = xmlData.getCreateParams();
                    int times = timeCnt;
                    // Retries until a call returns non-empty text or timeCnt calls are used; msg
                    // receives the error text from CallWebService.
                    while (times-- > 0 && rsltCreate == "")
                    {
                        rsltCreate = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlImportAndPublishInv, ref xmlns, ref createFunc, ref xmlCreate, timeOut, ref msg, sbLog);
                    }
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "URL" + urlImportAndPublishInv + "\r\n");
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "POST HDDT thành công" + "\r\n");
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi web service trả về: " + rsltCreate + "\r\n");
                }
                catch (Exception er)
                {
                    errCode = 33;
                    msg = "Lỗi trong quá trình POST HĐĐT";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không POST được HDDT" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    goto sqlTask;
                }

                //Phân tích trả về, update vào nguồn INV kèm số hóa đơn và trả chuỗi báo cho Front End
                if (rsltCreate != "") //Nếu trả về là chuỗi khác rỗng (có trả)
                {
                    // A reply such as "OK:a;b-c_15_d" splits on ':' into OK and the rest, on '-'
                    // into "a;b" and "c_15_d", then on ';' and '_': b goes to i11, 15 passes
                    // through EInvNumber into i12, and d is the issue date. A reply without these
                    // separators throws IndexOutOfRangeException and ends in the outer catch with
                    // code 39.
                    string[] invSgn = rsltCreate.Split(':');
                    // U4 value for a refused invoice; only service code 22 changes it.
                    int updateStatus = 3;
                    if (invSgn[0].Equals("OK"))
                    {
                        string[] invReturn = invSgn[1].Split('-');
                        string[] invReturnSec1 = invReturn[0].Split(';');
                        string[] returnInvType = invReturn[1].Split('_');
                        string dateIssue = returnInvType[2];
                        string dateIssueAy = WebUtils.VNPTDate2AyDate(ref dateIssue);
                        // A date that parses to 0 becomes null, and i5 is then left out of the
                        // update.
                        long? docDateNull = BOSL.localsetting.DateParse(ref dateIssueAy);
                        docDateNull = docDateNull == 0 ? null : docDateNull;
                        string signDate = docDateNull != null ? ", i5=" + docDateNull : "";
                        string ReturnHSo = invReturnSec1[1];
                        string returnTTin = WebUtils.EInvNumber(returnInvType[1], einvLength);
                        sqlUpdate = "Update " + TrTab + " Set U4=" + 0.ToString() + ", i11=N'" + SqlEscape(ReturnHSo) + "', i12=N'" + SqlEscape(returnTTin) + "'" + signDate + " Where I In (" + invID + ")";
                        rsltVNPT = "OKH|" + einvPattern + "|" + invReturnSec1[1] + "|" + returnTTin;
                        // 999 is the success code written to EINVLog and returned.
                        errCode = 999;
                        msg = "";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update" + "\r\n");
                    }
                    else
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xử lý khi lỗi trả về" + "\r\n");
                        // The service code is the text before the first space after ':', so
                        // "ERR:21 text" gives 21. An unlisted code keeps msg as CallWebService
                        // left it, and a code that does not parse gives 0 and the gateway text.
                        int.TryParse(invSgn[1].Split(' ')[0], out errCode);
                        switch (errCode)
                        {
                            case -1: msg = "Lỗi khi gửi yêu cầu tới Web Service. Kiểm tra lại URL service, thông tin xác thực (User/password)"; break;
                            case 0: msg = "Lỗi kết nối gateway."; break;
                            case 1: msg = "Tài khoản đăng nhập sai hoặc không có quyền."; break;
                            case 3: msg = "Lỗi dữ liệu, định dạng xml không đúng."; break;
                            case 5: msg = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)"; break;
                            case 6: msg = "Dải hóa đơn không đủ để phát hành theo lô gửi."; break;
                            case 7: msg = "User name không phù hợp, không tìm thấy company tương ứng cho user."; break;
                            case 10: msg = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn)."; break;
                            case 13: msg = "FKey tạo hóa đơn bị trùng."; break;
                            case 20: msg = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern"; break;
                            case 21: msg = "Hết dải hóa đơn"; break;
                            // Code 22 is the only code that writes its own number into U4 instead
                            // of 3.
                            case 22: msg = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn."; updateStatus = 22; break;
                        }
                        // Codes 20 and 21 switch the POS's registered serial to a backup: the
                        // EINVSign row with T=1 and C equal to the current serial gives the backup
                        // in VAR2, and matching EINVSeri rows for the current pattern and this POS
                        // are rewritten. This invoice is still marked as failed; only later
                        // invoices use the new serial.
                        if (errCode == 20 || errCode == 21)
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Dải seri hết. Xử lý chuyển dải" + "\r\n");
                            string epSeri = "";
                            try
                            {
                                sqlUpdate = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + SqlEscape(einvSeri) + "'";
                                RS.Open(sqlUpdate);
                                epSeri = !RS.EOF ? !(RS.Fields["VAR2"].Value is DBNull) ? RS.Fields["VAR2"].Value.ToString() : "" : "";
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + (epSeri == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                            }
                            catch (Exception er)
                            {
                                // A failed lookup is code 35; goto skips straight to the error
                                // update, after the finally closes the recordset.
                                errCode = 35;
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi lấy dải seri dự phòng\r\n" + er + "\r\n");
                                msg = "Lỗi khi lấy dải seri dự phòng";
                                goto seriTask;
                            }
                            finally { if (RS.State != 0) RS.Close(); }
                            // On a successful switch errCode stays 20 or 21 and msg keeps the
                            // range text; a failed rewrite is 36 and a missing backup is 37.
                            if (epSeri != "")
                            {
                                string _sqlUpdate = "Update EINVSeri Set C='" + SqlEscape(epSeri) + "' Where C='" + SqlEscape(einvSeri) + "' And N='" + SqlEscape(einvPattern) + "' And POS=" + POS;
                                bool _noError = true;
                                string _msg = "";
                                string _msg2 = "";
                                string _sysU = "U";
                                string _tableName = "EINVSeri";
                                long _qrCompany = -1;
                                try
                                {
                                    BOSL.databasesys.SQLExec(ref RS, ref _sqlUpdate, ref _noError, ref _msg, ref _msg2, ref _tableName, ref _qrCompany, ref _sysU);
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuyển dải dự phòng thành công\r\n");
                                }
                                catch (Exception er)
                                {
                                    errCode = 36;
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi chuyển dải seri dự phòng\r\n" + er + "\r\n");
                                    msg = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                    goto seriTask;
                                }
                            }
                            else
                            {
                                errCode = 37;
                                msg = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chưa có khai báo dải dự phòng\r\n");
                            }
                        }
                        // Every non-OK reply ends here: U4 gets updateStatus (3 or 22), i11 the
                        // EINVERROR marker and i12 the row's N value.
                        seriTask:
                        sqlUpdate = "Update " + TrTab + " Set U4=" + updateStatus.ToString() + ",i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where I In (" + invID + ")";
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không có dữ liệu truy vấn trả về" + "\r\n");
                    // No text after all attempts counts as no reply: U4 becomes 3 and the code is
                    // 38.
                    sqlUpdate = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where I In (" + invID + ")";
                    msg = "Không nhận được phản hồi từ E-Invoice server.";
                    errCode = 38;
                }
                // Every path converges here with sqlUpdate holding either the success update or an
                // error update, run through SQLExec with operation U.
                sqlTask:
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update ngược vào chứng từ gốc" + "\r\n");
                    //Update ngược vào giao dịch B gốc
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update vào chứng từ gốc thành công" + "\r\n");
                }
                catch (Exception er)
                {
                    //Update lỗi vào giao dịch gốc
                    string sqlUpdateErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    // If the prepared update fails, the row is at least set to U4=3. This fallback
                    // has no try of its own, so if it also throws, the outer catch takes over with
                    // code 39 and the EINVLog insert below is skipped.
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateErr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi update vào chứng từ gốc" + "\r\n" + er + "\r\n[" + sqlUpdate + "]\r\n");
                    rsltLog = 0;
                }

                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Tạo bản ghi log vào EInvLog" + "\r\n");
                    // The remark joins rsltVNPT, errCode and msg with no separator before the
                    // code: a failure gives "ERRH31|..." and a success "OKH|p|h|n999|". Op 'I' and
                    // T 2 match the creation-failure log of CreateInvoice.
                    sqlUpdate = @"Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                            + "Values(" + batch + "," + errCode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ", N'" + SqlEscape(rsltVNPT) + errCode.ToString() + "|" + SqlEscape(msg) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                    //Create insert log
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "I";
                    string tableEINVLogName = "EINVLog";
                    long _qrCompany = -1;

                    //Thực hiện update Log trả về khi tạo
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _qrCompany, ref _sysU);

                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Ghi log thành công vào EInv" + "\r\n");
                }
                catch (Exception er)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi ghi log vào EInvLog" + "\r\n" + er + "\r\n");
                    rsltInsert = 0;
                }
            }
            catch (Exception er)
            {
                // Code 39 covers anything thrown outside the staged handlers. The update here
                // targets every ET=3 row of the batch whose WaterClass starts with 333, not a
                // single row by id.
                errCode = 39;
                msg = "Phát sinh lỗi khác";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi phát sinh khác trong qua trình xử lý HDDT" + "\r\n" + er + "\r\n");
                //Update lỗi vào chứng từ gốc
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update ngược vào chứng từ gốc" + "\r\n");
                    //Update ngược vào giao dịch B gốc
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    sqlUpdate = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where B In (" + batch + ") And ET=3 And Left(WaterClass,3)='333'";
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update vào chứng từ gốc thành công" + "\r\n");
                }
                catch (Exception er1)
                {
                    // Fallback when the batch-wide update fails; it has no try of its own, so an
                    // exception here leaves the method after the finally closes the recordset.
                    string sqlUpdateErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateErr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi update vào chứng từ gốc" + "\r\n" + er1 + "\r\n");
                    rsltLog = 0;
                }
            }
            finally { if (RS.State != 0) RS.Close(); }


            // The returned form is rsltVNPT|errCode|msg|invKey|updateFlag|logFlag. On success the
            // first part holds pipes itself, giving nine fields such as OKH|p|h|n|999||key|1|1; a
            // failure gives six, such as ERRH|31|text|key|1|1.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Soát lại - ErrCode:" + errCode.ToString() + ", ErrMsg:" + msg + "  \r\n");
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi trả về từ tạo HDDT: " + rsltVNPT + "|" + errCode.ToString() + "|" + msg + "|" + invKey + "|" + rsltLog.ToString() + "|" + rsltInsert.ToString() + "  \r\n");
            return rsltVNPT + "|" + errCode.ToString() + "|" + msg + "|" + invKey + "|" + rsltLog.ToString() + "|" + rsltInsert.ToString();
        }

        //Hàm kiểm tra sự tồn tại hay không của Hóa đơn
        public string checkEinv(string batch, string trTab, ref long trID, ref string invKey, StringBuilder sbLog)
        {
            // Finds the batch's first eligible transaction row, derives its service key and asks
            // the service which invoice it holds under that key. It returns
            // code|serialToken|invNum|publishDate|cancelDate|message: 1 active, 5 cancelled, 0
            // unknown to the service, and 2, 3, 4, 6, 7 or 10 for failures. trID and invKey are
            // set only when a row is found.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                RS.Open("Select I, D, i11, U4 from " + trTab + " Where ET=3 And Left(WaterClass,3)='333' And Coalesce(U4,-1)>=0 And B=" + batch + " Order By I");
                long I = 0;
                if (!RS.EOF)
                {
                    I = RS.Fields["I"].Value is DBNull ? 0 : long.Parse(RS.Fields["I"].Value.ToString());
                    long D = RS.Fields["D"].Value is DBNull ? 0 : long.Parse(RS.Fields["D"].Value.ToString());
                    // Uses the same formula as creation (row id, D and COMPANY), so the check
                    // finds the invoice created for that row.
                    invKey = WebUtils.EINVEncode(I, D, COMPANY);
                    trID = I;
                }
                else
                {
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }

                // xmlCheck builds the request from the key and the user credentials only.
                BRITENIX.Models.EInvoice.VNPT.xmlCheck createCheck = new BRITENIX.Models.EInvoice.VNPT.xmlCheck(invKey, usrN, usrP);
                string checkRequest = createCheck.getCheckParams();

                string rsltCheck = "";
                string msg = "";
                int times = timeCnt;
                // Retries until a non-empty reply or timeCnt calls; msg receives the transport
                // error text from CallWebService.
                while (times-- > 0 && rsltCheck == "")
                {
                    rsltCheck = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urllistInvByCusFkey, ref xmlns, ref checkInvFunc, ref checkRequest, timeOut, ref msg, sbLog);
                }

                // A non-empty msg wins over any reply text and returns code 6.
                if (msg != "")
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi gửi dữ liệu lên web service: \r\n" + msg + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + msg;
                }

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Dữ liệu web service trả về: \r\n" + HttpUtility.HtmlDecode(rsltCheck) + "\r\n");
                if (rsltCheck != "")
                {
                    // The reply is HTML-decoded before parsing; a reply shorter than three
                    // characters makes Substring throw, which returns code 7.
                    rsltCheck = HttpUtility.HtmlDecode(rsltCheck);
                    //Decode rsltCheck
                    if (rsltCheck.Substring(0, 3) != "ERR")
                    {
                        // The token named serial becomes field 1 and invNum field 2; an empty
                        // invNum means the key is unknown, which is code 0.
                        string nodePattern = "serial",
                                nodeInvNo = "invNum";

                        string pattern = WebUtils.ExtractToken(ref rsltCheck, ref nodePattern),
                                invNo = WebUtils.ExtractToken(ref rsltCheck, ref nodeInvNo);

                        long publicDate;
                        long cancelDate;

                        if (invNo != "")
                        {
                            string nodeErrCode = "status";
                            // status must be numeric, otherwise int.Parse throws and code 7 is
                            // returned. Both dates are converted from the service format by
                            // VNPTDate2AyDate and parsed by WebUtils.DateParse.
                            int errCode = int.Parse(WebUtils.ExtractToken(ref rsltCheck, ref nodeErrCode));

                            string nodePublicDate = "publishDate";
                            string publicDateVNPT = WebUtils.ExtractToken(ref rsltCheck, ref nodePublicDate);
                            string publicDateAy = WebUtils.VNPTDate2AyDate(ref publicDateVNPT);
                            publicDate = WebUtils.DateParse(ref publicDateAy);

                            string nodeCancelDate = "CancelDate";
                            string cancellDateVNPT = WebUtils.ExtractToken(ref rsltCheck, ref nodeCancelDate);
                            string cancelDateAy = WebUtils.VNPTDate2AyDate(ref cancellDateVNPT);
                            cancelDate = WebUtils.DateParse(ref cancelDateAy);
                            // Only statuses 1 and 5 return here; any other status leaves the
                            // switch and reaches code 2 at the end.
                            switch (errCode)
                            {
                                case 1:
                                    {
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn đang hiện hành." + "\r\n");
                                        // Example: serial AA, invNum 42 and a publish date parsing
                                        // to 86400 give "1|AA|42|86400||" plus the message.
                                        return "1|" + pattern + "|" + invNo + "|" + publicDate.ToString() + "||Hóa đơn đang hiện hành.";
                                    }
                                case 5:
                                    {
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn đã hủy." + "\r\n");
                                        return "5|" + pattern + "|" + invNo + "|" + publicDate.ToString() + "|" + cancelDate.ToString() + "|Hóa đơn đã hủy.";
                                    }
                            }
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn không tồn tại." + "\r\n");
                            return "0|||||Hóa đơn không tồn tại";
                        }
                    }
                    else
                    {
                        // ERR replies carry a numeric code after ':', so "ERR:3" gives 3,
                        // translated by WebUtils.GetErrMsg; a non-numeric code throws and returns
                        // 7.
                        string code = rsltCheck.Split(':')[1];
                        string returnMsg = BRITENIX.Utilities.VNPT.WebUtils.GetErrMsg(int.Parse(code));
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xảy ra lỗi khi kiểm tra hóa đơn: " + returnMsg + "\r\n");
                        return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + returnMsg;
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Quá thời gian xử lý." + "\r\n");
                    // No text after all attempts is reported as code 3.
                    return "3|||||Quá thời gian xử lý.";
                }
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + er + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally { if (RS.State != 0) RS.Close(); }
            // Reached only for an invoice whose status is neither 1 nor 5; the finally closes the
            // recordset first.
            return "2|||||Không kiểm tra được hóa đơn.";
        }

        //Hàm hủy hóa đơn
        public string cancelEinv(string batch, string TrTab, string noteHuy, StringBuilder sbLog)
        {
            // Cancels the batch's invoice: checks it first, sends a cancel request with noteHuy
            // only when it is active, and in every case updates the row found by the check and
            // appends an EINVLog row with Op 'D'. It returns
            // APRslt|errCode|msg|updateFlag|logFlag, for example OK|1|...|1|1 after a successful
            // cancel or OK|5|...|1|1 when it was already cancelled.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Hủy HDDT----------***\r\n");
            long trID = 0;
            String invKey = "";

            // The check also fills trID and invKey, which address the update and the cancel
            // request below.
            String rsltCheck = checkEinv(batch, TrTab, ref trID, ref invKey, sbLog);
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi kiểm tra HĐ: " + rsltCheck + "\r\n");
            String[] rsltCheckSplit = rsltCheck.Split('|');
            string xmlCancelRslt = "";
            string cancelRequest = "";
            string sqlUpdate = "";
            string msg = "";
            string APRslt = "ERR";
            int errCode = 11;

            // A first field that does not parse yields 0 and follows the not-found branch.
            int.TryParse(rsltCheckSplit[0], out errCode);
            if (errCode != 11)
            {
                switch (errCode)
                {
                    case 0://Trường hợp hóa đơn không tồn tại
                        {
                            // Not found clears U4 to NULL, which removes the row from checkEinv's
                            // U4 >= 0 filter.
                            sqlUpdate = "u4=NULL";
                            msg = "Hóa đơn điện tử không tồn tại.";
                            break;
                        }
                    case 5://Trường hợp hóa đơn đã hủy
                        {
                            msg = "Hóa đơn điện tử đã hủy.";
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];
                            string cancelDate = rsltCheckSplit[4];
                            // Field 3 is the publish date and field 4 the cancel date from the
                            // check, so i5 and i6 receive those dates; SqlLong writes NULL for
                            // empty or non-numeric text.
                            sqlUpdate = "u4=0, i11='" + SqlEscape(pattern) + "', i12='" + SqlEscape(serial) + "', i5=" + SqlLong(invID) + ", i6=" + SqlLong(cancelDate);
                            APRslt = "OK";
                            break;
                        }
                    case 1: //HĐ đang hiện hành thì tiến hành cancel đi
                        {
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];

                            // Builds the request from account and user credentials, the key set by
                            // checkEinv and the note.
                            BRITENIX.Models.EInvoice.VNPT.xmlCancel createCancel = new BRITENIX.Models.EInvoice.VNPT.xmlCancel(acctN, acctP, invKey, usrN, usrP, noteHuy);
                            cancelRequest = createCancel.getCancelParams();
                            string msgCancel = "";
                            int times = timeCnt;
                            while (times-- > 0 && xmlCancelRslt == "")
                            {
                                xmlCancelRslt = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlcancelInv, ref xmlns, ref cancelFunc, ref cancelRequest, timeOut, ref msgCancel, sbLog);
                            }

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi dữ liệu hủy hóa đơn web service trả về: " + xmlCancelRslt + "\r\n");
                            // Transport errors give 12; an OK reply stores the cancel date after
                            // ':' into i6; any other reply is 9 with the reply appended to msg; no
                            // reply after all attempts is 3. Each failure writes u4=-3.
                            if (msgCancel != "")
                            {
                                msg = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                                sqlUpdate = "u4=-3";
                                errCode = 12;
                            }
                            else if (xmlCancelRslt != "")
                            {
                                if (xmlCancelRslt.Substring(0, 2) == "OK")
                                {
                                    string hasMsg = xmlCancelRslt.Split(':')[1];
                                    // The text after ':' is converted from the service format and
                                    // parsed to the number stored in i6.
                                    string cancelDateVNPT = WebUtils.VNPTDate2AyDate(ref hasMsg);
                                    long cancelDate = WebUtils.DateParse(ref cancelDateVNPT);
                                    sqlUpdate = "u4=0, i11='" + SqlEscape(pattern) + "', i12='" + SqlEscape(serial) + "', i5=" + SqlLong(invID) + ", i6=" + cancelDate.ToString();
                                    msg = "Hủy hóa đơn điện tử thành công.";
                                    APRslt = "OK";
                                }
                                else
                                {
                                    msg = "Kiểm tra lại xử lý sự cố. " + xmlCancelRslt;
                                    sqlUpdate = "u4=-3";
                                    errCode = 9;
                                }
                            }
                            else
                            {
                                msg = "Quá thời gian xử lý.";
                                sqlUpdate = "u4=-3";
                                errCode = 3;
                            }
                            break;
                        }
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10: //Mấy lỗi còn lại không xử lý thì đưa chuỗi thông báo ra ngoài
                        {
                            // Check failures pass their message on and mark the row with u4=-3.
                            msg = rsltCheckSplit[5];
                            sqlUpdate = "u4=-3";
                            break;
                        }
                }
            }
            else
            {
                msg = "Lỗi khi check HĐ.";
                sqlUpdate = "u4=-3";
            }

            byte rsltUpdate = 1;
            byte rsltInsert = 1;
            try //update HĐ nếu có
            {
                // The row is addressed by the trID set by checkEinv, which stays 0 when the check
                // found no row.
                string updStr = "Update " + TrTab + " Set " + sqlUpdate + " Where I In (" + trID.ToString() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi SQL update: " + updStr + "\r\n");
                bool _noError = true;
                string _msg = "";
                string _msg2 = "";
                string _sysU = "U";
                long _batch = -1;
                BOSL.databasesys.SQLExec(ref RS, ref updStr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update thành công." + "\r\n");
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update thất bại\r\n" + er + "\r\n");
                rsltUpdate = 0;
            }

            try //insert log nếu có xử lý hủy HĐ
            {
                // The remark is APRslt|errCode|msg; Op 'D' marks a cancel, and reqdate and SysD
                // come from WebUtils.SQLgetDate.
                string rslt = APRslt + "|" + errCode.ToString() + "|" + msg;
                string logCancelSql = @"Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                        + " Values(" + batch + "," + errCode.ToString() + "," + WebUtils.SQLgetDate().ToString() + ",'" + SqlEscape(rslt) + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + WebUtils.SQLgetDate().ToString() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi SQL insert: " + logCancelSql + "\r\n");
                bool _noError = true;
                string _msg = "";
                string _msg2 = "";
                string _sysU = "I";
                string tableEINVLogName = "EINVLog";
                long _qrCompany = -1;
                BOSL.databasesys.SQLExec(ref RS, ref logCancelSql, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _qrCompany, ref _sysU);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Insert thành công." + "\r\n");
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Insert thất bại\r\n" + er + "\r\n");
                rsltInsert = 0;
            }

            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi trả về khi hủy HĐ: " + APRslt + "|" + errCode.ToString() + "|" + msg + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString() + "\r\n");

            return APRslt + "|" + errCode.ToString() + "|" + msg + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString();
        }

        //Hàm lấy chuỗi lỗi đúp hóa đơn
        private string getInvKey(string TrTab, string batch, ADODB.Recordset RS)
        {
            // Recomputes the service key for error reporting from the batch's first ET=3,
            // 333-class row whose DstID is this POS. No row or any error returns "". RS is the
            // shared recordset passed by callers, so it must be closed on entry; the finally
            // closes it again.
            string result = "";
            long invDate = 0;
            try
            {
                string selectSql = "Select I INVKEY, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS + " Order By I";
                RS.Open(selectSql);
                if (!RS.EOF)
                {
                    invDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    result = RS.Fields["INVKEY"].Value is DBNull ? "" : WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString()), invDate, COMPANY);
                }
                else
                {
                    // Throwing sends the no-row case into the same empty catch, so the result
                    // stays "".
                    throw new Exception();
                }
            }
            catch
            {
            }
            finally { if (RS.State != 0) RS.Close(); }
            return result;
        }

        //Hàm lấy câu truy vấn sql update lỗi khi không xử lý được
        private string getSqlUpdate(string TrTab, string batch, ADODB.Recordset RS)
        {
            string result = "";
            string invID = "";
            string invNo = "";
            try
            {
                string selectSql = "Select I, N, D INVDATE From " + TrTab + " Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS + " Order By I";
                RS.Open(selectSql);
                if (!RS.EOF)
                {
                    invNo = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    long tmpDate = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    invID = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                    result = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlEscape(invNo) + "' Where I In (" + invID + ")";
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
                // The fallback is chosen in finally, so it also covers errors swallowed by the
                // empty catch.
                if (string.IsNullOrEmpty(result))
                {
                    result = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='EINVERROR' Where ET=3 And Left(WaterClass,3)='333' And B=" + batch + " And DstID=" + POS;
                }
            }
            return result;
        }

        //Hàm lấy thông tin khách hàng từ số MST cũ
        public static string getMST(string mst, string TrTab, ADODB.Connection conn)
        {
            // Static lookup with its own recordset on conn. The row with the highest D whose I14
            // equals the tax code gives customer, address and mail as KHACH|DIACHI|MAIL; NULL or
            // the literal text null in any case becomes "", and no row or any error returns "".
            ADODB.Recordset RS = new ADODB.Recordset();
            RS.ActiveConnection = conn;
            string KHACH = "", DIACHI = "", NGMUA = "", MAIL = "";
            string sql = "SELECT TOP 1 I14 mst, I13 khach, I15 diaChi, I16 ngMua, I17 mail FROM " + TrTab + "" + " Where I14='" + SqlEscape(mst) + "' Order By D Desc";
            try
            {
                RS.Open(sql);
                if (!RS.EOF)
                {
                    KHACH = RS.Fields["KHACH"].Value is DBNull ? "" : (RS.Fields["KHACH"].Value.ToString().ToLower() != "null" ? RS.Fields["KHACH"].Value.ToString() : "");
                    DIACHI = RS.Fields["DIACHI"].Value is DBNull ? "" : (RS.Fields["DIACHI"].Value.ToString().ToLower() != "null" ? RS.Fields["DIACHI"].Value.ToString() : "");
                    NGMUA = RS.Fields["NGMUA"].Value is DBNull ? "" : (RS.Fields["NGMUA"].Value.ToString().ToLower() != "null" ? RS.Fields["NGMUA"].Value.ToString() : "");
                    MAIL = RS.Fields["MAIL"].Value is DBNull ? "" : (RS.Fields["MAIL"].Value.ToString().ToLower() != "null" ? RS.Fields["MAIL"].Value.ToString() : "");

                    return KHACH + "|" + DIACHI + "|" + MAIL;
                }
                else
                {
                    throw new Exception();
                }
            }
            catch { return ""; }
            finally { if (RS.State != 0) RS.Close(); }
        }

        //Hàm tương tác với Script, tạo hóa đơn điện tử
        public static string createInvVNPT(string sqlCommand, string trType, string trTab, string batch, string sysU, string posID, string companyID, string wShiftID, ADODB.Connection conn, ref string log)
        {
            // Entry point for scripts: builds a fresh instance, which loads the configuration,
            // runs CreateInvoice and hands the collected log back through log. The connection must
            // already be open.
            StringBuilder sbLog = new StringBuilder();
            EInvoiceServiceTNNQ Coms = new EInvoiceServiceTNNQ(sysU, posID, companyID, wShiftID, conn, sbLog);
            string result = Coms.CreateInvoice(trType, batch, sqlCommand, trTab, sbLog);
            log = sbLog.ToString();
            return result;
        }

        //
        // MTT
        //

        //Hàm tạo hóa đơn điện tử
        public string CreateInvoiceMTT(string batch, string sqlCommand, string TrTab, StringBuilder sbLog)
        {
            // Same flow and result strings as CreateInvoice, but the check and creation go through
            // checkEinvMTT and createInvoiceVNPTMTT and the MTT URLs. A check code of 5 or an
            // unlisted code again returns "".
            String rslt = "";
            try
            {
                if (exception != null)
                {
                    throw exception;
                }

                long trID = 0;
                String invKey = "";
                String rsltCheck = checkEinvMTT(batch, TrTab, ref trID, ref invKey, sbLog);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi kiểm tra HĐ: " + rsltCheck + "\r\n");
                String[] rsltCheckSplit = rsltCheck.Split('|');
                sbLog.Append(rsltCheck);
                int errCodeCheck;
                int.TryParse(rsltCheckSplit[0], out errCodeCheck);
                string msg;
                switch (errCodeCheck)
                {
                    case 0: // HĐ không tồn tại thì tạo HĐ mới
                        {
                            switch (EINVService)
                            {
                                case "VNPT":
                                    {
                                        rslt = createInvoiceVNPTMTT(sqlCommand, TrTab, batch, sbLog);
                                        break;
                                    }
                            }
                            break;
                        }
                    case 1: //HĐ đang hiện hành thì bỏ qua
                        {
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];
                            bool _noError = true;
                            string _msg = "";
                            string _msg2 = "";
                            string _sysU = "U";
                            long _companyID = long.Parse(batch);

                            // Same sync as in CreateInvoice: serial token into i12, invNum into
                            // i11 and the publish date into i5 for the row the check found.
                            string updateInfoSQL = "Update " + TrTab + " Set U4 = 0, i12 = '" + SqlEscape(serial) + "', i11 = '" + SqlEscape(pattern) + "',i5 = " + SqlLong(invID) + " Where I In (" + trID + ") And ET = 3";
                            BOSL.databasesys.SQLExec(ref RS, ref updateInfoSQL, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _companyID, ref _sysU);
                            rslt = "CHECKOK| " + pattern + " |" + serial + "|" + "Đã cập nhật hóa đơn điện tử ";
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + updateInfoSQL);
                        }
                        break;
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10:
                        {
                            msg = rsltCheckSplit[5];
                            rslt = "ERR|" + errCodeCheck.ToString() + "|" + msg + "|" + invKey + "|0|0";
                            break;
                        }
                }
            }
            catch (Exception er)
            {
                int rsltInsert = 1;
                int rsltUpdate = 1;

                // As in CreateInvoice, the catch rebuilds key and error update from the table,
                // updates the row and logs code 29.
                string invKey = getInvKey(TrTab, batch, RS);
                string sqlUpdate = getSqlUpdate(TrTab, batch, RS);

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");
                //Update lỗi vào giao dịch gốc
                try
                {
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    rsltUpdate = 0;
                }

                //insert log lỗi vào EINV Log
                try
                {
                    sqlUpdate = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                            + "Values(" + batch + ",29," + BOSL.localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + SqlEscape(er.Message) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "I";
                    string tableEINVLogName = "EINVLog";
                    long _batch = -1;
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _batch, ref _sysU);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n" + er + "\r\n");
                }
                catch
                {
                    rsltInsert = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n" + er + "\r\n");
                }

                rslt = "ERR|29|" + er.Message + "|" + invKey + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString();
            }
            return rslt;
        }

        //Hàm tạo hóa đơn điện tử - VNPT
        private string createInvoiceVNPTMTT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog)
        {
            // MTT variant of creation. Header and lines are read the same way, but the request is
            // built here from string templates instead of the model classes, the invoice date
            // always uses the date-only form, bank details are added, pump logs are not collected,
            // and the request goes to urlImportAndPublishInvMTT. Error codes, write-back and
            // EINVLog logging follow createInvoiceVNPT.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Tạo HDDT----------***\r\n");
            string rsltVNPT = "";
            string msg = "";
            string rsltCreate = "";
            string sqlUpdate = "";
            string invKey = "";
            string invID = "";
            string idHoaDon = "";
            int errCode = -1;
            int rsltLog = 1;
            int rsltInsert = 1;

            rsltVNPT = "ERRH";
            string CName = "";
            string Buyer = "";
            string DChi = "";
            string MST = "";
            string TToan = "";
            string dateInv = "";
            string VatPerc = "";
            string remarks = "";
            string DSHHDVu = "";
            string xmlCreate = "";
            string email = "";
            string cusBankName = "";
            string cusBankNumber = "";
            string xmlLTSuat = "";

            long docDate = 0;

            List<Product> _product = new List<Product>();

            string ThHoa = "";
            string ThVat = "";
            string sTot = "";
            string SoTienBangChu = "";

            try
            {
                //Lấy các thông số cấu hình IOT
                string digitNumberConfig = WebUtils.GetEInvVersionConfig(RS, POS);
                // Same precision rule as createInvoiceVNPT; non-numeric text ends as code 39.
                if (!string.IsNullOrEmpty(digitNumberConfig.Trim())) digitNumber = int.Parse(digitNumberConfig);


                try
                {
                    RS.Open(sqlCommand);
                    if (!RS.EOF)
                    {
                        try
                        {
                            if (WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                            {
                                try { WSHIFT = RS.Fields["WShift"].Value is DBNull ? "" : RS.Fields["WShift"].Value.ToString(); } catch { }
                            }
                            string customerCode1 = RS.Fields["CusCode"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["CusCode"].Value.ToString();
                            if (isDecreeNo123)
                            {
                                CName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                                Buyer = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                            }
                            else
                            {
                                CName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                                Buyer = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                            }
                            DChi = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                            string phone1 = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                            MST = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                            TToan = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                            VatPerc = RS.Fields["VatPerc"].Value is DBNull ? "" : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1");
                            decimal tVatPerc = RS.Fields["VatPerc"].Value is DBNull ? -999 : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1);
                            remarks = RS.Fields["Remarks"].Value is DBNull ? "" : (RS.Fields["REMARKS"].Value).ToString();
                            // Always the date-only form here; arisingOnlyDate is not consulted.
                            dateInv = RS.Fields["InvDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateStrVN((RS.Fields["InvDate"].Value).ToString());
                            string CCS = CompName;
                            string SAddress1 = CompAddr;

                            string posName1 = posName;
                            string HDSo = RS.Fields["DocNo"].Value is DBNull ? "" : COMPANY + "." + RS.Fields["DocNo"].Value.ToString();
                            string MQuan1 = CompParent; //mã quan hệ ngân sách
                            string docDateStr = RS.Fields["DocDate"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.DateTimeStrVN((RS.Fields["DocDate"].Value).ToString());
                            string invType = RS.Fields["INVType"].Value is DBNull ? "" : (RS.Fields["INVType"].Value).ToString();
                            string WShift1 = WSHIFT;
                            email = RS.Fields["email"].Value is DBNull ? "" : RS.Fields["email"].Value.ToString();
                            // Every column read here must exist in the result, including
                            // CusBankName and CusBankNo; a missing column ends as code 30.
                            cusBankName = RS.Fields["CusBankName"].Value is DBNull ? "" : RS.Fields["CusBankName"].Value.ToString();
                            cusBankNumber = RS.Fields["CusBankNo"].Value is DBNull ? "" : RS.Fields["CusBankNo"].Value.ToString();
                            string uPOS = posC;
                            docDate = RS.Fields["InvDate"].Value is DBNull ? 0 : long.Parse(RS.Fields["InvDate"].Value.ToString());
                            invKey = RS.Fields["InvKey"].Value is DBNull ? "" : BRITENIX.Utilities.VNPT.WebUtils.EINVEncode(long.Parse(RS.Fields["InvKey"].Value.ToString()), docDate, COMPANY);
                            // Writes the key to the console; it is not added to sbLog here.
                            Console.WriteLine("FKey =>>>>>>>>>>>>>>>>>>>>>>>>>>>>>" + invKey);
                            einvPattern = RS.Fields["INVMaster"].Value is DBNull ? "" : RS.Fields["INVMaster"].Value.ToString();
                            einvSeri = RS.Fields["Seri"].Value is DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                            einvExSeri = RS.Fields["SeriOp"].Value is DBNull ? "" : RS.Fields["SeriOp"].Value.ToString();

                            invID = RS.Fields["InvKey"].Value is DBNull ? "" : RS.Fields["InvKey"].Value.ToString();
                            idHoaDon = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");


                            double tot7 = 0;
                            double thHoa7 = 0;
                            double thVat7 = 0;

                            // Line numbers in the request start at 1 and count every row,
                            // including rows kept out of _product by extRow.
                            int STT_HHDVu_T = 1;

                            while (!RS.EOF && batch == RS.Fields["B"].Value.ToString())
                            {

                                string ProdCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                                string ProdName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                                string prodUnit = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                                string prodQuan = RS.Fields["Qty"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Qty"].Value, digitNumber).ToString().Replace(",", ".");
                                string prodPrice = RS.Fields["Price"].Value is DBNull ? "" : Math.Round((decimal)RS.Fields["Price"].Value, 4).ToString().Replace(",", ".");
                                double prodTotal = RS.Fields["THHOA"].Value is DBNull ? 0 : double.Parse(RS.Fields["THHOA"].Value.ToString());
                                double prodVat = RS.Fields["TVAT"].Value is DBNull ? 0 : double.Parse(RS.Fields["TVAT"].Value.ToString());
                                double totalAmount = RS.Fields["TTIEN"].Value is DBNull ? 0 : double.Parse(RS.Fields["TTIEN"].Value.ToString());
                                // VatPerc is overwritten by every row, so after the loop it holds
                                // the last row's rate, which createXMLTSuat receives.
                                VatPerc = RS.Fields["VatPerc"].Value is DBNull ? "" : (RS.Fields["VatPerc"].Value.ToString() != "INVC" ? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1");
                                string pType = RS.Fields["rowType"].Value is DBNull ? "0" : RS.Fields["rowType"].Value.ToString();
                                Product product = new Product(ProdCode, ProdName, prodUnit, prodQuan, prodPrice, prodTotal.ToString().Replace(",", "."), pType, "", "", "");
                                if (isDecreeNo123)
                                {
                                    product = new Product(ProdCode, ProdName, prodUnit, prodQuan, prodPrice, totalAmount.ToString().Replace(",", "."), pType, prodTotal.ToString().Replace(",", "."), prodVat.ToString().Replace(",", "."), VatPerc);
                                }
                                if (!string.IsNullOrEmpty(copyPAmountToPTotal))
                                {
                                    product.Total = prodTotal.ToString().Replace(",", ".");
                                }

                                var txh = "";
                                try
                                {
                                    txh = RS.Fields["extRow"] != null && !(RS.Fields["extRow"].Value is DBNull) ? RS.Fields["extRow"].Value.ToString() : "";
                                }
                                catch { }
                                if (txh == "")
                                {
                                    _product.Add(product);
                                }

                                tot7 += totalAmount;
                                thHoa7 += prodTotal;
                                thVat7 += prodVat;

                                // Each line is a template whose placeholders are replaced in turn;
                                // TChat is always 1 and both discount fields 0. Values go in as
                                // they are, so a product name containing later placeholder text
                                // such as [HHDVu:DVTinh] would be replaced by the later call.
                                string DSHHDVu_T = ("<HHDVu>\r\n" +
                       "\t\t\t<TChat>[HHDVu:TChat]</TChat>\r\n" +
                       "\t\t\t<STT>[HHDVu:STT]</STT>\r\n" +
                       "\t\t\t<MHHDVu>[HHDVu:MHHDVu]</MHHDVu>\r\n" +
                       "\t\t\t<THHDVu>[HHDVu:THHDVu]</THHDVu>\r\n" +
                       "\t\t\t<DVTinh>[HHDVu:DVTinh]</DVTinh>\r\n" +
                       "\t\t\t<SLuong>[HHDVu:SLuong]</SLuong>\r\n" +
                       "\t\t\t<DGia>[HHDVu:DGia]</DGia>\r\n" +
                       "\t\t\t<TLCKhau>[HHDVu:TLCKhau]</TLCKhau>\r\n" +
                       "\t\t\t<STCKhau>[HHDVu:STCKhau]</STCKhau>\r\n" +
                       "\t\t\t<ThTien>[HHDVu:ThTien]</ThTien>\r\n" +
                       "\t\t\t<TSuat>[HHDVu:TSuat]</TSuat>\r\n" +
                       "\t\t\t<TThue>[HHDVu:TThue]</TThue>\r\n" +
                       "\t\t\t<TSThue>[HHDVu:TSThue]</TSThue>\r\n" +
                        "\t\t</HHDVu>")
                                                .Replace("[HHDVu:TChat]", "1")
                                                .Replace("[HHDVu:STT]", STT_HHDVu_T.ToString())
                                                .Replace("[HHDVu:MHHDVu]", ProdCode)
                                                .Replace("[HHDVu:THHDVu]", ProdName)
                                                .Replace("[HHDVu:DVTinh]", prodUnit)
                                                .Replace("[HHDVu:SLuong]", prodQuan)
                                                .Replace("[HHDVu:DGia]", prodPrice)
                                                .Replace("[HHDVu:TLCKhau]", "0")
                                                .Replace("[HHDVu:STCKhau]", "0")
                                                .Replace("[HHDVu:ThTien]", prodTotal.ToString().Replace(",", "."))
                                                .Replace("[HHDVu:TSuat]", VatPerc)
                                                .Replace("[HHDVu:TThue]", prodVat.ToString().Replace(",", "."))
                                                .Replace("[HHDVu:TSThue]", totalAmount.ToString().Replace(",", "."));

                                // Lines are joined with a newline into the block that later
                                // replaces [DSHHDVu].
                                DSHHDVu += DSHHDVu_T + "\n";

                                STT_HHDVu_T++;
                                RS.MoveNext();
                            }

                            ThHoa = thHoa7.ToString().Replace(",", ".");
                            ThVat = thVat7.ToString().Replace(",", ".");
                            // Same half-to-even rounding of the grand total as createInvoiceVNPT
                            // before it is spelled out.
                            sTot = Math.Round(tot7).ToString().Replace(",", ".");
                            SoTienBangChu = BRITENIX.Utilities.VNPT.WebUtils.numberToWord(sTot);
                            // EInvoiceService.createXMLTSuat fills xmlLTSuat by ref from the last
                            // rate and the batch sums; with an empty rate the tax summary
                            // placeholder becomes "".
                            if (VatPerc != "") EInvoiceService.createXMLTSuat(ref xmlLTSuat, VatPerc, ThHoa, ThVat);

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception er1)
                        {
                            errCode = 30;
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO" + "\r\n" + er1.StackTrace + "\r\n");
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");
                        }
                    }
                    else
                    {
                        errCode = 31;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)" + "\r\n");
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch (Exception er)
                {
                    errCode = errCode != 30 ? 31 : errCode;
                    msg = errCode == 30 || errCode == 31 ? er.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không lấy được dữ liệu từ chứng từ ZALTALIO" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    invKey = getInvKey(TrTab, batch, RS);
                    goto sqlTask;
                }
                finally { if (RS.State != 0) RS.Close(); }

                // Same old-shift rule as createInvoiceVNPT, without building WSHIFTCODE.
                if (WSHIFT != "")
                {
                    try
                    {
                        string wSql1 = "Select WDATE From WShift Where I=" + WSHIFT;
                        RS.Open(wSql1);
                        string wDate = !RS.EOF ? RS.Fields["WDATE"].Value.ToString() : "";
                        RS.Close();
                        if (wDate != "")
                        {
                            string wSql2 = "Select WDATE From WShift Where WDATE>" + wDate + " And POS=" + POS;
                            RS.Open(wSql2);
                            isOldWS = !RS.EOF;
                            RS.Close();
                        }
                    }
                    catch (Exception er)
                    {
                        errCode = 34;
                        msg = "Lỗi khi kiểm tra ca";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không kiểm tra được ca" + "\r\n" + er + "\r\n");
                        sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                        goto sqlTask;
                    }
                    string curDate = BOSL.localsetting.AyDate();
                    if (BOSL.localsetting.DateParse(ref curDate) > docDate - (docDate % 86400)) isOldWS = true;
                    if (isOldWS && einvExSeri != "") einvSeri = einvExSeri;
                }

                // The request body is one template. Customer name, address, bank name and e-mail
                // sit in inner CDATA sections inside the outer CDATA; each inner end is written as
                // ]]]]><![CDATA[> so the first ]]> only closes the outer section, a new outer
                // section starts, and the parsed text reads <![CDATA[value]]>. Replacements run in
                // order over the whole string, so a value containing a later placeholder is
                // replaced too.
                try
                {
                    //Tạo thẻ xml tạo hóa đơn điện tử
                    xmlCreate = ("<Account>[Account]</Account>\r\n" +
                        "\t\t\t\t<ACpass>[ACpass]</ACpass>\r\n" +
                        "\t\t\t\t<xmlInvData>\r\n" +
                        "\t\t\t\t\t<![CDATA[<DSHDon>\r\n" +
                        "\t\t\t\t\t\t<HDon>\r\n" +
                        "\t\t\t\t\t\t\t<key>[FKey]</key>\r\n" +
                        "\t\t\t\t\t\t\t<DLHDon>\r\n" +
                        "\t\t\t\t\t\t\t\t<TTChung>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<NLap>[TTChung:NLap]</NLap>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<DVTTe>[TTChung:DVTTe]</DVTTe>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<TGia>1</TGia>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<HTTToan>[TTChung:HTTToan]</HTTToan>\r\n" +
                        "\t\t\t\t\t\t\t\t</TTChung>\r\n" +
                        "\t\t\t\t\t\t\t\t<NDHDon>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<NMua>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<Ten><![CDATA[[NMua:Ten]]]]]><![CDATA[></Ten>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<MST>[NMua:MST]</MST>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<DChi><![CDATA[[NMua:DChi]]]]]><![CDATA[></DChi>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<STKNHang>[NMua:STKNHang]</STKNHang>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<TNHang><![CDATA[[NMua:TNHang]]]]]><![CDATA[></TNHang>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<DCTDTu><![CDATA[[NMua:DCTDTu]]]]]><![CDATA[></DCTDTu>\r\n" +
                        "\t\t\t\t\t\t\t\t\t</NMua>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<DSHHDVu>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t[DSHHDVu]\r\n" +
                        "\t\t\t\t\t\t\t\t\t</DSHHDVu>\r\n" +
                        "\t\t\t\t\t\t\t\t\t<TToan>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<THTTLTSuat>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t\t[LTSuat]\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t</THTTLTSuat>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<TgTCThue>[TgTCThue]</TgTCThue>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<TgTThue>[TgTThue]</TgTThue>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<TgTTTBSo>[TgTTTBSo]</TgTTTBSo>\r\n" +
                        "\t\t\t\t\t\t\t\t\t\t<TgTTTBChu>[TgTTTBChu]</TgTTTBChu>\r\n" +
                        "\t\t\t\t\t\t\t\t\t</TToan>\r\n" +
                        "\t\t\t\t\t\t\t\t</NDHDon>\r\n" +
                        "\t\t\t\t\t\t\t</DLHDon>\r\n" +
                        "\t\t\t\t\t\t</HDon>\r\n" +
                        "\t\t\t\t\t</DSHDon>]]>\r\n" +
                        "\t\t\t\t</xmlInvData>\r\n" +
                        "\t\t\t\t<username>[username]</username>\r\n" +
                        "\t\t\t\t<password>[password]</password>\r\n" +
                        "\t\t\t\t<pattern>[pattern]</pattern>\r\n" +
                        "\t\t\t\t<serial>[serial]</serial>\r\n" +
                        "\t\t\t\t<convert>[convert]</convert>")
                        .Replace("[Account]", acctN)
                        .Replace("[ACpass]", acctP)
                        .Replace("[FKey]", invKey)
                        .Replace("[username]", usrN)
                        .Replace("[password]", usrP)
                        .Replace("[pattern]", einvPattern)
                        .Replace("[serial]", einvSeri)
                        .Replace("[convert]", "0")
                        .Replace("[TTChung:NLap]", WebUtils.ConvertDateMTT(dateInv, false))
                        .Replace("[TTChung:DVTTe]", "VND")
                        .Replace("[TTChung:HTTToan]", TToan)
                        .Replace("[NMua:Ten]", CName)
                        .Replace("[NMua:MST]", MST)
                        .Replace("[NMua:DChi]", DChi)
                        .Replace("[NMua:STKNHang]", cusBankNumber)
                        .Replace("[NMua:TNHang]", cusBankName)
                        .Replace("[NMua:DCTDTu]", email)
                        .Replace("[LTSuat]", xmlLTSuat)
                        .Replace("[DSHHDVu]", DSHHDVu)
                        .Replace("[TgTCThue]", ThHoa)
                        .Replace("[TgTThue]", ThVat)
                        .Replace("[TgTTTBSo]", sTot)
                        .Replace("[TgTTTBChu]", SoTienBangChu);
                }
                catch (Exception er)
                {
                    // Code 32 marks a failure while building the request text.
                    errCode = 32;
                    msg = "Lỗi tạo dữ liệu xml cho HĐĐT";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không tạo được xml" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    goto sqlTask;
                }

                //POST dữ liệu lên dịch vụ WS lấy fkey, kèm fkey tạo hóa đơn
                try
                {
                    int times = timeCnt;
                    // Stores the MTT operation name in the instance createFunc before posting; it
                    // stays there for later calls.
                    createFunc = "ImportAndPublishInvMTT";
                    while (times-- > 0 && rsltCreate == "")
                    {
                        rsltCreate = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlImportAndPublishInvMTT, ref xmlns, ref createFunc, ref xmlCreate, timeOut, ref msg, sbLog);
                    }
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "URL" + urlImportAndPublishInvMTT + "\r\n");
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "POST HDDT thành công" + "\r\n");
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi web service trả về: " + rsltCreate + "\r\n");
                }
                catch (Exception er)
                {
                    errCode = 33;
                    msg = "Lỗi trong quá trình POST HĐĐT";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không POST được HDDT" + "\r\n" + er + "\r\n");
                    sqlUpdate = getSqlUpdate(TrTab, batch, RS);
                    goto sqlTask;
                }

                //Phân tích trả về, update vào nguồn INV kèm số hóa đơn và trả chuỗi báo cho Front End
                if (rsltCreate != "") //Nếu trả về là chuỗi khác rỗng (có trả)
                {
                    // Same reply parsing, status codes and serial switch as createInvoiceVNPT;
                    // only the spacing inside the built update differs.
                    string[] invSgn = rsltCreate.Split(':');
                    int updateStatus = 3;
                    if (invSgn[0].Equals("OK"))
                    {
                        string[] invReturn = invSgn[1].Split('-');
                        string[] invReturnSec1 = invReturn[0].Split(';');
                        string[] returnInvType = invReturn[1].Split('_');
                        string dateIssue = returnInvType[2];
                        string dateIssueAy = WebUtils.VNPTDate2AyDate(ref dateIssue);
                        long? docDateNull = BOSL.localsetting.DateParse(ref dateIssueAy);
                        docDateNull = docDateNull == 0 ? null : docDateNull;
                        string signDate = docDateNull != null ? ", i5 = " + docDateNull : "";
                        string ReturnHSo = invReturnSec1[1];
                        string returnTTin = WebUtils.EInvNumber(returnInvType[1], einvLength);
                        sqlUpdate = "Update " + TrTab + " Set U4=" + 0.ToString() + ", i11=N'" + SqlEscape(ReturnHSo) + "', i12=N'" + SqlEscape(returnTTin) + "' " + signDate + " Where I In (" + invID + ")";
                        rsltVNPT = "OKH|" + einvPattern + "|" + invReturnSec1[1] + "|" + returnTTin;
                        errCode = 999;
                        msg = "";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update" + "\r\n");
                    }
                    else
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xử lý khi lỗi trả về" + "\r\n");
                        int.TryParse(invSgn[1].Split(' ')[0], out errCode);
                        switch (errCode)
                        {
                            case -1: msg = "Lỗi khi gửi yêu cầu tới Web Service. Kiểm tra lại URL service, thông tin xác thực (User/password)"; break;
                            case 0: msg = "Lỗi kết nối gateway."; break;
                            case 1: msg = "Tài khoản đăng nhập sai hoặc không có quyền."; break;
                            case 3: msg = "Lỗi dữ liệu, định dạng xml không đúng."; break;
                            case 5: msg = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)"; break;
                            case 6: msg = "Dải hóa đơn không đủ để phát hành theo lô gửi."; break;
                            case 7: msg = "User name không phù hợp, không tìm thấy company tương ứng cho user."; break;
                            case 10: msg = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn)."; break;
                            case 13: msg = "FKey tạo hóa đơn bị trùng."; break;
                            case 20: msg = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern"; break;
                            case 21: msg = "Hết dải hóa đơn"; break;
                            case 22: msg = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn."; updateStatus = 22; break;
                        }
                        // Serial switch for codes 20 and 21, identical to the non-MTT path,
                        // including codes 35, 36 and 37.
                        if (errCode == 20 || errCode == 21)
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Dải seri hết. Xử lý chuyển dải" + "\r\n");
                            string epSeri = "";
                            try
                            {
                                sqlUpdate = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + SqlEscape(einvSeri) + "'";
                                RS.Open(sqlUpdate);
                                epSeri = !RS.EOF ? !(RS.Fields["VAR2"].Value is DBNull) ? RS.Fields["VAR2"].Value.ToString() : "" : "";
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + (epSeri == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                            }
                            catch (Exception er)
                            {
                                errCode = 35;
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi lấy dải seri dự phòng\r\n" + er + "\r\n");
                                msg = "Lỗi khi lấy dải seri dự phòng";
                                goto seriTask;
                            }
                            finally { if (RS.State != 0) RS.Close(); }
                            if (epSeri != "")
                            {
                                string _sqlUpdate = "Update EINVSeri Set C='" + SqlEscape(epSeri) + "' Where C='" + SqlEscape(einvSeri) + "' And N='" + SqlEscape(einvPattern) + "' And POS=" + POS;
                                bool _noError = true;
                                string _msg = "";
                                string _msg2 = "";
                                string _sysU = "U";
                                string _tableName = "EINVSeri";
                                long _qrCompany = -1;
                                try
                                {
                                    BOSL.databasesys.SQLExec(ref RS, ref _sqlUpdate, ref _noError, ref _msg, ref _msg2, ref _tableName, ref _qrCompany, ref _sysU);
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuyển dải dự phòng thành công\r\n");
                                }
                                catch (Exception er)
                                {
                                    errCode = 36;
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi chuyển dải seri dự phòng\r\n" + er + "\r\n");
                                    msg = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                    goto seriTask;
                                }
                            }
                            else
                            {
                                errCode = 37;
                                msg = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chưa có khai báo dải dự phòng\r\n");
                            }
                        }
                        // Every non-OK reply ends here with U4 set to updateStatus, i11 to
                        // EINVERROR and i12 to the row's N.
                        seriTask:
                        sqlUpdate = "Update " + TrTab + " Set U4=" + updateStatus.ToString() + ",i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where I In (" + invID + ")";
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Không có dữ liệu truy vấn trả về" + "\r\n");
                    sqlUpdate = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where I In (" + invID + ")";
                    msg = "Không nhận được phản hồi từ E-Invoice server.";
                    errCode = 38;
                }
                // Write-back and logging as in createInvoiceVNPT, including the unguarded U4=3
                // fallback.
                sqlTask:
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update ngược vào chứng từ gốc" + "\r\n");
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update vào chứng từ gốc thành công" + "\r\n");
                }
                catch (Exception er)
                {
                    //Update lỗi vào giao dịch gốc
                    string sqlUpdateErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateErr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi update vào chứng từ gốc" + "\r\n" + er + "\r\n");
                    rsltLog = 0;
                }

                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Tạo bản ghi log vào EInvLog" + "\r\n");
                    sqlUpdate = @"Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                            + "Values(" + batch + "," + errCode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ", N'" + SqlEscape(rsltVNPT) + errCode.ToString() + "|" + SqlEscape(msg) + "' ,2," + COMPANY + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                    //Create insert log
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "I";
                    string tableEINVLogName = "EINVLog";
                    long _qrCompany = -1;

                    //Thực hiện update Log trả về khi tạo
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _qrCompany, ref _sysU);

                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Ghi log thành công vào EInv" + "\r\n");
                }
                catch (Exception er)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi ghi log vào EInvLog" + "\r\n" + er + "\r\n");
                    rsltInsert = 0;
                }
            }
            catch (Exception er)
            {
                errCode = 39;
                msg = "Phát sinh lỗi khác";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi phát sinh khác trong qua trình xử lý HDDT" + "\r\n" + er + "\r\n");
                //Update lỗi vào chứng từ gốc
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update ngược vào chứng từ gốc" + "\r\n");
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    // As in createInvoiceVNPT, this update targets every ET=3, 333-class row of
                    // the batch.
                    sqlUpdate = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + SqlEscape(idHoaDon) + "' Where B In (" + batch + ") And ET=3 And Left(WaterClass,3)='333'";
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdate, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update vào chứng từ gốc thành công" + "\r\n");
                }
                catch (Exception er1)
                {
                    string sqlUpdateErr = "Update " + TrTab + " Set U4=3 Where I In (" + invID + ")";
                    bool _noError = true;
                    string _msg = "";
                    string _msg2 = "";
                    string _sysU = "U";
                    long _batch = long.Parse(batch);
                    BOSL.databasesys.SQLExec(ref RS, ref sqlUpdateErr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi update vào chứng từ gốc" + "\r\n" + er1 + "\r\n");
                    rsltLog = 0;
                }
            }
            finally { if (RS.State != 0) RS.Close(); }


            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Soát lại - ErrCode:" + errCode.ToString() + ", ErrMsg:" + msg + "  \r\n");
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi trả về từ tạo HDDT: " + rsltVNPT + "|" + errCode.ToString() + "|" + msg + "|" + invKey + "|" + rsltLog.ToString() + "|" + rsltInsert.ToString() + "  \r\n");
            return rsltVNPT + "|" + errCode.ToString() + "|" + msg + "|" + invKey + "|" + rsltLog.ToString() + "|" + rsltInsert.ToString();
        }

        //Hàm kiểm tra sự tồn tại hay không của Hóa đơn
        public string checkEinvMTT(string batch, string trTab, ref long trID, ref string invKey, StringBuilder sbLog)
        {
            // Same row selection, key and reply decoding as checkEinv, but the request body is
            // written inline with empty fromDate and toDate and sent to urllistInvByCusFkeyMTT.
            // The six-field result format and codes are identical.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                RS.Open("Select I, D, i11, U4 from " + trTab + " Where ET=3 And Left(WaterClass,3)='333' And Coalesce(U4,-1)>=0 And B=" + batch + " Order By I");
                long I = 0;
                if (!RS.EOF)
                {
                    I = RS.Fields["I"].Value is DBNull ? 0 : long.Parse(RS.Fields["I"].Value.ToString());
                    long D = RS.Fields["D"].Value is DBNull ? 0 : long.Parse(RS.Fields["D"].Value.ToString());
                    invKey = WebUtils.EINVEncode(I, D, COMPANY);
                    trID = I;
                }
                else
                {
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }

                string checkRequest = "";
                string rsltCheck = "";
                string msg = "";
                int times = timeCnt;
                // Resets the instance operation name before building the request.
                checkInvFunc = "listInvByCusFkey";
                // The key and the user credentials fill the three placeholders; the date range
                // stays empty.
                checkRequest = ("<key>[key]</key>\r\n" +
                "\t\t      <fromDate></fromDate>\r\n" +
                "\t\t\t  <toDate></toDate>\r\n" +
                "\t\t\t  <userName>[userName]</userName>\r\n" +
                "\t\t\t  <userPass>[userPass]</userPass>")
                .Replace("[key]", invKey)
                .Replace("[userName]", usrN)
                .Replace("[userPass]", usrP);
                while (times-- > 0 && rsltCheck == "")
                {
                    rsltCheck = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urllistInvByCusFkeyMTT, ref xmlns, ref checkInvFunc, ref checkRequest, timeOut, ref msg, sbLog);
                }

                if (msg != "")
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi gửi dữ liệu lên web service: \r\n" + msg + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + msg;
                }

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Dữ liệu web service trả về: \r\n" + HttpUtility.HtmlDecode(rsltCheck) + "\r\n");
                if (rsltCheck != "")
                {
                    rsltCheck = HttpUtility.HtmlDecode(rsltCheck);
                    //Decode rsltCheck
                    if (rsltCheck.Substring(0, 3) != "ERR")
                    {
                        string nodePattern = "serial",
                                nodeInvNo = "invNum";

                        string pattern = WebUtils.ExtractToken(ref rsltCheck, ref nodePattern),
                                invNo = WebUtils.ExtractToken(ref rsltCheck, ref nodeInvNo);

                        long publicDate;
                        long cancelDate;

                        if (invNo != "")
                        {
                            string nodeErrCode = "status";
                            // status must be numeric; otherwise the parse throws and code 7 is
                            // returned.
                            int errCode = int.Parse(WebUtils.ExtractToken(ref rsltCheck, ref nodeErrCode));

                            string nodePublicDate = "publishDate";
                            string publicDateVNPT = WebUtils.ExtractToken(ref rsltCheck, ref nodePublicDate);
                            string publicDateAy = WebUtils.VNPTDate2AyDate(ref publicDateVNPT);
                            publicDate = WebUtils.DateParse(ref publicDateAy);

                            string nodeCancelDate = "CancelDate";
                            string cancellDateVNPT = WebUtils.ExtractToken(ref rsltCheck, ref nodeCancelDate);
                            string cancelDateAy = WebUtils.VNPTDate2AyDate(ref cancellDateVNPT);
                            cancelDate = WebUtils.DateParse(ref cancelDateAy);
                            switch (errCode)
                            {
                                case 1:
                                    {
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn đang hiện hành." + "\r\n");
                                        // Same six-field result as checkEinv, with the publish
                                        // date in field 3.
                                        return "1|" + pattern + "|" + invNo + "|" + publicDate.ToString() + "||Hóa đơn đang hiện hành.";
                                    }
                                case 5:
                                    {
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn đã hủy." + "\r\n");
                                        return "5|" + pattern + "|" + invNo + "|" + publicDate.ToString() + "|" + cancelDate.ToString() + "|Hóa đơn đã hủy.";
                                    }
                            }
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Hóa đơn không tồn tại." + "\r\n");
                            return "0|||||Hóa đơn không tồn tại";
                        }
                    }
                    else
                    {
                        string code = rsltCheck.Split(':')[1];
                        string returnMsg = BRITENIX.Utilities.VNPT.WebUtils.GetErrMsg(int.Parse(code));
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Xảy ra lỗi khi kiểm tra hóa đơn: " + returnMsg + "\r\n");
                        return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + returnMsg;
                    }
                }
                else
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Quá thời gian xử lý." + "\r\n");
                    return "3|||||Quá thời gian xử lý.";
                }
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + er + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally { if (RS.State != 0) RS.Close(); }
            return "2|||||Không kiểm tra được hóa đơn.";
        }

        //Hàm hủy hóa đơn
        public string cancelEinvMTT(string batch, string TrTab, StringBuilder sbLog)
        {
            // Same decision table and result string as cancelEinv, without a cancel note. The
            // request is built inline from account, key and user credentials and posted to
            // urlcancelInvMTT under the operation name cancelInvNoPay.
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "***----------Hủy HDDT----------***\r\n");
            long trID = 0;
            String invKey = "";

            String rsltCheck = checkEinvMTT(batch, TrTab, ref trID, ref invKey, sbLog);
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi kiểm tra HĐ: " + rsltCheck + "\r\n");
            String[] rsltCheckSplit = rsltCheck.Split('|');
            string xmlCancelRslt = "";
            string cancelRequest = "";
            string sqlUpdate = "";
            string msg = "";
            string APRslt = "ERR";
            int errCode = 11;

            int.TryParse(rsltCheckSplit[0], out errCode);
            if (errCode != 11)
            {
                switch (errCode)
                {
                    case 0://Trường hợp hóa đơn không tồn tại
                        {
                            sqlUpdate = "u4=NULL";
                            msg = "Hóa đơn điện tử không tồn tại.";
                            break;
                        }
                    case 5://Trường hợp hóa đơn đã hủy
                        {
                            msg = "Hóa đơn điện tử đã hủy.";
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];
                            string cancelDate = rsltCheckSplit[4];
                            // As in cancelEinv, i5 and i6 receive the publish and cancel dates
                            // from the check.
                            sqlUpdate = "u4=0, i11='" + SqlEscape(pattern) + "', i12='" + SqlEscape(serial) + "', i5=" + SqlLong(invID) + ", i6=" + SqlLong(cancelDate);
                            APRslt = "OK";
                            break;
                        }
                    case 1: //HĐ đang hiện hành thì tiến hành cancel đi
                        {
                            string pattern = rsltCheckSplit[1];
                            string serial = rsltCheckSplit[2];
                            string invID = rsltCheckSplit[3];

                            cancelRequest = ("<Account>[Account]</Account>\r\n" +
                            "\t\t\t  <ACpass>[ACpass]</ACpass>\r\n" +
                            "\t\t\t  <fkey>[fkey]</fkey>\r\n" +
                            "\t\t\t  <userName>[userName]</userName>\r\n" +
                            "\t\t\t  <userPass>[userPass]</userPass>")
                            .Replace("[Account]", acctN)
                            .Replace("[ACpass]", acctP)
                            .Replace("[fkey]", invKey)
                            .Replace("[userName]", usrN)
                            .Replace("[userPass]", usrP);
                            string msgCancel = "";
                            int times = timeCnt;
                            // cancelFunc keeps this name for later calls on the same instance.
                            cancelFunc = "cancelInvNoPay";
                            while (times-- > 0 && xmlCancelRslt == "")
                            {
                                xmlCancelRslt = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlcancelInvMTT, ref xmlns, ref cancelFunc, ref cancelRequest, timeOut, ref msgCancel, sbLog);
                            }

                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi dữ liệu hủy hóa đơn web service trả về: " + xmlCancelRslt + "\r\n");
                            // Same outcome codes as cancelEinv: 12 for transport errors, 9 for a
                            // non-OK reply, 3 for no reply.
                            if (msgCancel != "")
                            {
                                msg = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                                sqlUpdate = "u4=-3";
                                errCode = 12;
                            }
                            else if (xmlCancelRslt != "")
                            {
                                if (xmlCancelRslt.Substring(0, 2) == "OK")
                                {
                                    string hasMsg = xmlCancelRslt.Split(':')[1];
                                    string cancelDateVNPT = WebUtils.VNPTDate2AyDate(ref hasMsg);
                                    long cancelDate = WebUtils.DateParse(ref cancelDateVNPT);
                                    sqlUpdate = "u4=0, i11='" + SqlEscape(pattern) + "', i12='" + SqlEscape(serial) + "', i5=" + SqlLong(invID) + ", i6=" + cancelDate.ToString();
                                    msg = "Hủy hóa đơn điện tử thành công.";
                                    APRslt = "OK";
                                }
                                else
                                {
                                    msg = "Kiểm tra lại xử lý sự cố. " + xmlCancelRslt;
                                    sqlUpdate = "u4=-3";
                                    errCode = 9;
                                }
                            }
                            else
                            {
                                msg = "Quá thời gian xử lý.";
                                sqlUpdate = "u4=-3";
                                errCode = 3;
                            }
                            break;
                        }
                    case 2:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                    case 10: //Mấy lỗi còn lại không xử lý thì đưa chuỗi thông báo ra ngoài
                        {
                            msg = rsltCheckSplit[5];
                            sqlUpdate = "u4=-3";
                            break;
                        }
                }
            }
            else
            {
                msg = "Lỗi khi check HĐ.";
                sqlUpdate = "u4=-3";
            }

            byte rsltUpdate = 1;
            byte rsltInsert = 1;
            try //update HĐ nếu có
            {
                // The row is addressed by the trID from checkEinvMTT, which stays 0 when no row
                // was found.
                string updStr = "Update " + TrTab + " Set " + sqlUpdate + " Where I In (" + trID.ToString() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi SQL update: " + updStr + "\r\n");
                bool _noError = true;
                string _msg = "";
                string _msg2 = "";
                string _sysU = "U";
                long _batch = -1;
                BOSL.databasesys.SQLExec(ref RS, ref updStr, ref _noError, ref _msg, ref _msg2, ref TrTab, ref _batch, ref _sysU);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update thành công." + "\r\n");
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Update thất bại\r\n" + er + "\r\n");
                rsltUpdate = 0;
            }

            try //insert log nếu có xử lý hủy HĐ
            {
                string rslt = APRslt + "|" + errCode.ToString() + "|" + msg;
                // Op 'D' and the remark APRslt|errCode|msg match the cancelEinv log entry.
                string logCancelSql = @"Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "
                    + " Values(" + batch + "," + errCode.ToString() + "," + WebUtils.SQLgetDate().ToString() + ",'" + SqlEscape(rslt) + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + WebUtils.SQLgetDate().ToString() + ")";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi SQL insert: " + logCancelSql + "\r\n");
                bool _noError = true;
                string _msg = "";
                string _msg2 = "";
                string _sysU = "I";
                string tableEINVLogName = "EINVLog";
                long _qrCompany = -1;
                BOSL.databasesys.SQLExec(ref RS, ref logCancelSql, ref _noError, ref _msg, ref _msg2, ref tableEINVLogName, ref _qrCompany, ref _sysU);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Insert thành công." + "\r\n");
            }
            catch (Exception er)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Insert thất bại\r\n" + er + "\r\n");
                rsltInsert = 0;
            }

            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z") + " >> " + "Chuỗi trả về khi hủy HĐ: " + APRslt + "|" + errCode.ToString() + "|" + msg + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString() + "\r\n");

            return APRslt + "|" + errCode.ToString() + "|" + msg + "|" + rsltUpdate.ToString() + "|" + rsltInsert.ToString();
        }

        //Hàm xuất hóa đơn
        public string exportEinvMTT(string batch, string TrTab, StringBuilder sbLog)
        {
            // Fetches the invoice view for a batch. The first row with ET=3 and either Fin=1 or
            // Fin=0 with E=211 gives the key, the request goes to urlgetInvViewFkeyNoPayMTT under
            // getInvViewFkey, and the raw reply is returned. With no row the key stays "" and is
            // still sent; an exhausted retry loop returns "", and any exception returns ERR:-1.
            // Nothing is updated or logged to EINVLog.
            string rslt = "";
            string msg = "";
            string invKey = "";
            int times = timeCnt;
            string returnFunc = "getInvViewFkey";
            try
            {
                RS.Open("Select I, D From " + TrTab + " Where  (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=" + batch + " Order By I");
                if (!RS.EOF)
                {
                    long I = RS.Fields["I"].Value is DBNull ? 0 : long.Parse(RS.Fields["I"].Value.ToString());
                    long D = RS.Fields["D"].Value is DBNull ? 0 : long.Parse(RS.Fields["D"].Value.ToString());
                    invKey = WebUtils.EINVEncode(I, D, COMPANY);
                }

                // The key and the user credentials fill the three placeholders of the request
                // body.
                string getInvViewFkeyRequest = ("<fkey>[fkey]</fkey>\r\n"
                + "\t\t\t  <userName>[userName]</userName>\r\n"
                + "\t\t\t  <userPass>[userPass]</userPass>")
                .Replace("[fkey]", invKey)
                .Replace("[userName]", usrN)
                .Replace("[userPass]", usrP);
                while (times-- > 0 && rslt == "")
                {
                    rslt = BRITENIX.Utilities.VNPT.WebUtils.CallWebService(ref urlgetInvViewFkeyNoPayMTT, ref xmlns, ref returnFunc, ref getInvViewFkeyRequest, timeOut, ref msg, sbLog);
                }
                // Returning inside the try still runs the finally, so the recordset is closed
                // either way.
                return rslt;
            }
            catch
            {
                return "ERR:-1";
            }
            finally { if (RS.State != 0) RS.Close(); }
        }
        #endregion
    }
}
