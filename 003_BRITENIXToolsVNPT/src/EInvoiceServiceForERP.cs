/*
 * Issues, looks up and cancels electronic invoices for documents held in database tables. It reads
 * rows over an ADO connection, calls the configured web service, and writes the outcome back to
 * the source table and to EINVLog. The constructor loads credentials, endpoints and store/company
 * details into fields once, and every instance method shares the single RS recordset, so each
 * query is opened and closed before the next one starts. CreateInvoice delegates to
 * createInvoiceVNPT, which gathers header and line data, posts the XML, turns the reply into an
 * UPDATE and returns a pipe-delimited status that CreateInvoice renders as HTML table cells.
 * cancelEinv asks checkEinv for the invoice state first and calls the cancel service only when
 * that state is 1, while waitForCreationEINV marks rows with U4=-100, the value checkEinv matches
 * when called with post=true.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.IO.Compression;
using ADODB;
using System.Xml.Serialization;
using BRITENIX.Models.EInvoice.VNPT;
using BRITENIX.Utilities.VNPT;

namespace BRITENIX.Tools.VNPT
{
    /// <summary>
    /// One instance serves one POS/company pair. The constructor fills its fields once and later
    /// calls read them. createInvoiceVNPT overwrites einvPattern, einvSeri, einvExSeri and, with
    /// the GETFROMSQL sentinel, WSHIFT for each document, so values from one invoice stay on the
    /// instance and are what the next call on the same instance starts from.
    /// </summary>
    public class EInvoiceServiceForERP
    {
        //Khai bao
        Recordset RS;
        /// <summary>
        /// Conn is the caller's connection and is never opened or closed here. RS, the single
        /// recordset bound to it, is reused by every instance method and by the helpers that
        /// receive it as a parameter. Because one recordset cannot hold two open results, each
        /// method closes it in a finally block before returning.
        /// </summary>
        Connection Conn;
        //thong tin cau hinh
        public string eSign   = "";
        /// <summary>
        /// The acct pair is passed to xmlCreate and xmlCancel. The usr pair goes to those and also
        /// to xmlCheck. Both passwords are kept in the form returned by BosBase.BUtils.TBTDecrypt,
        /// never in the stored form.
        /// </summary>
        public string acctN   = "";
        public string acctP   = "";
        public string usrN    = "";
        public string usrP    = "";
        /// <summary>
        /// POS and COMPANY are concatenated into SQL without quotes in many queries (for example
        /// "pos =" + POS and "C1.C=" + COMPANY), so they must already be text that the database
        /// accepts as a literal. WSHIFT may hold the sentinel GETFROMSQL, which createInvoiceVNPT
        /// replaces with the document's WShift column.
        /// </summary>
        public string POS, COMPANY, WSHIFT;
        public string U = "";

        /// <summary>
        /// The three endpoints can come from EINVInfo, but any einv_url, einv_url1 or einv_url2 row
        /// in MD.sysparams with paramClass 79 overrides them. Configuration loading fails if any
        /// one of them ends up empty.
        /// </summary>
        public string endPointPublish = "";
        public string endPointCheck = "";
        public string endPointCancel = "";

        public string posC    = "";
        public string posName = "";
        public string posAddr = "";
        public string CompName    = "";
        public string CompAddr    = "";
        public string CompParent  = "";
        /// <summary>
        /// timeOut is handed to each CallWebService attempt. timeCnt caps how many attempts a
        /// create, check or cancel makes while the reply is still empty. An EINVInfo row can
        /// replace either value: a null timeout row gives 5000 and a null count row gives 3; when
        /// no row exists, these initial values stay.
        /// </summary>
        int timeOut   = 3000; //miliseconds
        int timeCnt   = 3;    //so lan
        /// <summary>
        /// einvLength is passed with the invoice number to WebUtils.EInvNumber when a create
        /// succeeds. It is 0 when einv_len is absent or null.
        /// </summary>
        int einvLength;
        /// <summary>
        /// xmlns is the namespace sent with every web service call. An einv_xmlns row replaces it,
        /// but a null value keeps this default.
        /// </summary>
        string xmlns = "http://tempuri.org/";
        /// <summary>
        /// einvPattern and einvSeri are set per document from the INVMaster and Seri columns in
        /// createInvoiceVNPT, and a non-blank seri argument overrides the series. The Ex fields are
        /// filled from the einv_pattern, einv_seri and einv_tt settings, and einvExSeri is later
        /// replaced by the document's SeriOp column.
        /// </summary>
        string einvSeri, einvTT, einvPattern;
        string einvExSeri, einvExTT, einvExPattern;

        public string EINVService = "VNPT";

        /// <summary>
        /// These three names are passed by reference to CallWebService as the operation to invoke
        /// on the publish, check and cancel endpoints respectively.
        /// </summary>
        string createFunc   = "ImportAndPublishInv";
        string checkInvFunc = "listInvByCusFkey";
        string cancelFunc   = "cancelInv";
        /// <summary>
        /// exception holds any failure raised while loading configuration in the constructor. The
        /// constructor itself therefore does not throw for configuration problems, and
        /// CreateInvoice rethrows the stored exception on entry so the failure is reported and
        /// logged there.
        /// </summary>
        Exception exception;

        bool isOldWS = false;

        /// <summary>
        /// The recordset is created and bound to conn before readConfigEINVVNPT runs, because
        /// configuration loading is the first user of RS. Any configuration error is appended to
        /// nothing and stored in exception rather than thrown, so the object is always constructed;
        /// sbLog gets a success line only when every check passes.
        /// </summary>
        public EInvoiceServiceForERP(string U, string POS, string COMPANY, string WSHIFT, Connection conn, StringBuilder sbLog)
        {
            this.U       = U;
            this.POS     = POS;
            this.COMPANY = COMPANY;
            this.WSHIFT  = WSHIFT;
            RS = new RecordsetClass();
            this.Conn = conn;
            RS.ActiveConnection = this.Conn;
            readConfigEINVVNPT(sbLog);
        }
        ~EInvoiceServiceForERP()
        {
            RS = null;
        }

        /// <summary>
        /// Loads configuration in a fixed order, where later sources override earlier ones:
        /// EINVInfo key/value rows, then the branch-specific or default EINVSign row, then
        /// MD.sysparams URLs. This is followed by the POS and company details, and then validation
        /// of credentials and endpoints. The order matters because the sysparams URLs substitute
        /// eSign, which must already be final. Every failure inside is caught by the outer handler
        /// and stored in exception.
        /// </summary>
        private void readConfigEINVVNPT(StringBuilder sbLog)
        {
            try
            {
                try
                {
                    //Lay cau hinh chung, tai khoan chu ky so
                    String SQL = "Select C, N From EINVInfo";
                    RS.Open(SQL, Conn);
                    while(!RS.EOF)
                    {
                        // Each EINVInfo row is matched on column C. Unknown keys are ignored, and
                        // when a key appears twice the later row wins. Null values become ""
                        // except for the numeric keys and xmlns, which fall back to their
                        // defaults. A non-numeric value for einv_timeout, einv_len or einv_timecnt
                        // makes int.Parse throw, and the whole first block then reports the single
                        // generic configuration error.
                        switch(RS.Fields["C"].Value.ToString())
                        {
                            case "einv_user":
                                usrN = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_upass":
                                usrP = RS.Fields["N"].Value is System.DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_acctn":
                                acctN = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_acctp":
                                acctP = RS.Fields["N"].Value is System.DBNull ? "" : BosBase.BUtils.TBTDecrypt(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_url":
                                endPointPublish = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_url1":
                                endPointCheck = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_url2":
                                endPointCancel =RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_timeout":
                                timeOut = RS.Fields["N"].Value is System.DBNull ? 5000 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_len":
                                einvLength = RS.Fields["N"].Value is System.DBNull ? 0 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_xmlns":
                                xmlns = RS.Fields["N"].Value is System.DBNull ? xmlns : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_timecnt":
                                timeCnt = RS.Fields["N"].Value is System.DBNull ? 3 : int.Parse(RS.Fields["N"].Value.ToString());
                                break;
                            case "einv_pattern":
                                einvExPattern = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_seri":
                                einvExSeri = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_tt":
                                einvExTT = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                            case "einv_taxcode":
                                eSign = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                break;
                        }


                        RS.MoveNext();
                    }                        
                    RS.Close();  
                    //Lay cau hinh ky so rieng biet theo chi nhanh

                    SQL = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP " +
                          "From(Select C, N, VAR1, VAR2, VAR3, 1 As TT from EINVSign where T is null and pos =" + POS + ") S1 " +
                          "Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                    
                    // The full join pairs the row for this POS (S1) with the default row whose pos
                    // is null (S2) on the constant TT=1, and Coalesce prefers the POS value column
                    // by column. For example, if the POS row has VAR1 null and the default row has
                    // a VAR1 value, AcctP comes from the default row. When no EINVSign rows match
                    // at all, the loop body never runs and the EINVInfo values remain.
                    RS.Open(SQL, Conn);
                    while(!RS.EOF)
                    {
                        // Every joined row overwrites all five credential fields, so if several
                        // rows come back the last one wins. AcctN is coalesced without a ''
                        // fallback, but a DBNull value turns into "" through ToString, and the
                        // empty-value check near the end then rejects it.
                        eSign = RS.Fields["C"].Value.ToString();
                        acctN = RS.Fields["AcctN"].Value.ToString();
                        acctP = BosBase.BUtils.TBTDecrypt(RS.Fields["AcctP"].Value.ToString());
                        usrN = RS.Fields["UserN"].Value.ToString();
                        usrP = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                        RS.MoveNext();
                    }
                    RS.Close();  

                    //Lay cau hinh mo rong (WS)
                    SQL = "Select C,sysvalue From MD.sysparams where paramClass=79";
                    // This runs after eSign is final because every URL here has [=SIGN] replaced
                    // by it. For example, with eSign "0101", a stored value "a[=SIGN]b" becomes
                    // "a0101b". A row with an unmatched C is skipped. Only the publish endpoint is
                    // also written to the console.
                    RS.Open(SQL, Conn);
                    while(!RS.EOF)
                    {
                        switch(RS.Fields["C"].Value.ToString())
                        {
                            case "einv_url":
                                endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);
                                Console.WriteLine(endPointPublish);
                                break;
                            case "einv_url1":
                                endPointCheck = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);
                                break;
                            case "einv_url2":
                                endPointCancel = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", eSign);
                                break;
                        }


                        RS.MoveNext();
                    }                        
                    RS.Close();  

                }
                catch
                {
                    // Any failure in the three configuration queries, including a bad number or a
                    // missing column, is replaced by this one message, and the underlying
                    // exception text is dropped.
                    throw new Exception("Lỗi khi lấy thông số chung để tạo HĐĐT");
                }
                finally
                {
                    // After an exception, RS can still be open mid-read. Closing it here keeps the
                    // next RS.Open, in the POS query below, from failing on an already-open
                    // recordset.
                    if (RS.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        RS.Close();
                    }
                }
                try
                {
                    //thong tin cua hang
                    String SQL = "Select * From POS Where I=" + POS;
                    RS.Open(SQL, Conn);
                    if (!RS.EOF)
                    {
                        posC = RS.Fields["C"].Value is System.DBNull ? "" : RS.Fields["C"].Value.ToString();
                        posName = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                        posAddr = RS.Fields["Address"].Value is System.DBNull ? "" : RS.Fields["Address"].Value.ToString();
                    }
                    RS.Close();

                    //thong tin cong ty, chi nhanh
                    SQL = "Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + COMPANY;
                    // The self-join fetches the parent company's name as N9, with Coalesce giving
                    // '' when there is no parent. CompName, CompAddr and CompParent are copied
                    // into every invoice built by createInvoiceVNPT.
                    RS.Open(SQL,Conn);
                    if(!RS.EOF)
                    {
                        this.CompName   = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                        this.CompAddr   = RS.Fields["Address"].Value is System.DBNull ? "" : RS.Fields["Address"].Value.ToString();
                        this.CompParent = RS.Fields["N9"].Value is System.DBNull && RS.Fields["N9"].Value.ToString()=="3" ? "" : RS.Fields["N9"].Value.ToString();
                    }
                    RS.Close();
                }
                catch
                {
                    throw new Exception("Lỗi khi lấy thông tin cửa hàng, công ty");
                }
                finally
                {
                    if(RS.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        RS.Close();
                    }
                }
                // These checks run after both query blocks, so they judge the final merged values.
                // An empty credential or eSign is reported before any endpoint problem, and the
                // endpoints are checked in the order publish, check, cancel, so only the first
                // missing item is reported.
                if(acctN == "" || acctP == "" || usrN == "" || usrP == "" || eSign == "")
                {
                    throw new Exception("Dữ liệu chữ ký số sai hoặc chưa khai báo chữ ký số cho " + posName);
                }
                
                if(endPointPublish == "") 
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }
                if(endPointCheck == "") 
                {
                    throw new Exception("Chưa khai báo url kiểm tra EInvoice!");
                }
                if(endPointCancel == "") 
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lấy xong thông số cấu hình E-Invoice\r\n");
               
            }
            catch(Exception ex)
            {
                // Storing the exception instead of throwing lets construction complete. The
                // success log line is skipped because the Append sits after the throws.
                this.exception = ex;
                return;
            }
        }
    
        /// <summary>
        /// Returns HTML table cells describing the result of creating one batch's invoice. A
        /// special orange row is returned for code "31" (no usable document data). On success the
        /// row carries pattern, number and key cells; otherwise it carries the error code and
        /// message. Configuration errors stored by the constructor and any exception from
        /// createInvoiceVNPT go through the catch, which writes its own source-table update and
        /// EINVLog entry with code 29.
        /// </summary>
        public string CreateInvoice(string TrType, string batch, string sqlCommand, string TrTab, StringBuilder sbLog, string seri = "")
        {
            String res = "";
            String[] resArray;
            try
            {
                // A configuration failure surfaces here as the first thing CreateInvoice does. It
                // is then handled by the catch below exactly like a failure during creation,
                // ending in error code 29.
                if(this.exception != null)
                {
                    throw this.exception;
                }
                if(EINVService == "VNPT")
                {
                    res = createInvoiceVNPT(sqlCommand, TrTab, batch, sbLog, seri);
                }
            }
            catch(Exception ex)
            {
                // sqlStt and logStt start at 1 and drop to 0 when the source-table update or the
                // EINVLog insert fails. Both end up as the last two fields of the result string,
                // so the caller can tell which follow-up write did not happen.
                int sqlStt, logStt;
                sqlStt = 1;
                logStt = 1;

                string invKey = getInvKey(TrTab, batch, RS);
                string sqlCommandUpdate = getSqlUpdate(TrTab, batch, RS);

                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lỗi trong khi lấy thông số cấu hình E-Invoice ");

                try
                {
                    Boolean RSpend   = true;     
                    String ERRDESC = "";
                    String DBNET   = "";
                    String OPT     = "U";
                    Int64  CK      = long.Parse(batch);
                    // sqlCommandUpdate comes from getSqlUpdate and sets U4=3 and i11 EINVERROR for
                    // the batch's first matching row. CK is the batch number, so batch must parse
                    // as a long or this block fails and sqlStt becomes 0.
                    BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommandUpdate, ref RSpend, ref ERRDESC, ref DBNET, ref TrTab, ref CK, ref OPT);   
                    sbLog.Append("(Đã update lỗi tạo vào chứng từ gốc, ");
                }
                catch
                {
                    sbLog.Append("(Chưa update lỗi tạo vào chứng từ gốc, ");
                    sqlStt = 0;
                }
            
                try
                {
                    // The message is embedded in an N'' literal, so single quotes are doubled. For
                    // example, the message "it's bad" is stored as remark 'ERR|29| it''s bad'. T
                    // is 2, and Op 'I' marks a creation attempt, while cancelEinv writes 'D'.
                    sqlCommandUpdate = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD)"+
                    " Values(" +batch+ ",29,"+ BOSL.localsetting.SQLgetDate().ToString() + 
                    ", N'ERR|29| "+ ex.Message.Replace("'", "''") +"' ,2,"+ COMPANY +"," + POS +",'I',"+ U +","+ BOSL.localsetting.SQLgetDate().ToString() +")";

                    Boolean RSpend   = true;     
                    String ERRDESC = "";
                    String DBNET   = "";
                    String OPT     = "I";
                    String TAB     = "EINVLog";
                    Int64  CK      = -1;
                    BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommandUpdate, ref RSpend, ref ERRDESC, ref DBNET, ref TAB, ref CK, ref OPT);
                    sbLog.Append("(Đã ghi log vào EIvnLog)\r\n"+ex+"\r\n");
                }
                catch
                {
                    logStt = 0;
                    sbLog.Append("(Chưa ghi log vào EIvnLog)\r\n"+ex+"\r\n");
                }
                // This builds the same six-field shape that createInvoiceVNPT returns on failure:
                // prefix|code|message|invKey|sqlStt|logStt. Because of that, the splitting code
                // below handles both sources the same way.
                res = "ERR|29|" + ex.Message + "|" + invKey + "|" + sqlStt.ToString() + "|" + logStt.ToString(); 
            }
            // "31" is the only result without '|' fields. createInvoiceVNPT returns it when the
            // document query gave no usable rows, and it must be handled before the split, which
            // assumes at least six fields.
            if(res.Equals("31"))
            {
                return "<td><font color='orange'><b>FAILED: 31</b></font></td><td>Dữ liệu không đủ để tạo hoá đơn điện tử!</td>";
            }
            resArray = res.Split('|');
            // Positions follow createInvoiceVNPT's success string
            // "OKH|pattern|b|F|999||K|sqlStt|logStt". Here b is the raw number from the service
            // reply, F is its WebUtils.EInvNumber form and K is the encoded invoice key. So invNo
            // holds b, invKey holds F and sqlMessage holds K, and the cells show P, b, F and K for
            // the example "OKH|P|b|F|999||K|1|1".
            if(resArray[0] == "OKH")
            {
                String invPattern = resArray[1];
                String invNo      = resArray[2];
                String invKey     = resArray[3];
                String sqlCommand2= resArray[4];
                String logCommand = resArray[5];
                String sqlMessage = resArray[6];
                int    execSQLstt    = int.Parse(resArray[7]);
                int    execLogSTT    = int.Parse(resArray[8]);
                res =  "<td><font color='green'><b>Success</b></font></td>";
                res = res + "<td>" + invPattern + "</td>";
                res = res + "<td>" + invNo + "</td>";
                res = res + "<td>" + invKey + "</td>";
                res = res + "<td>" + sqlMessage + "</td>";
            }
            else
            {
                // On failure, the layout is prefix|code|message|invKey|sqlStt|logStt, so
                // logCommand actually receives the invoice key. Only the code and the message
                // reach the HTML. The two status values are parsed but not shown, and int.Parse
                // throws if either field is not numeric.
                String errorCode    = resArray[1];
                String errorMessage = resArray[2];
                String logCommand   = resArray[3];
                int    execSQLstt   = int.Parse(resArray[4]);
                int    execLogSTT   = int.Parse(resArray[5]);
                res =  "<td><font color='red'><b>FAILED: " + errorCode + "</b></font></td>";
                res = res + "<td>" + errorMessage + "</td>";
            }
            return res;

            
        }

        /// <summary>
        /// Creates one invoice for a batch. It reads the document via the caller's sqlCommand,
        /// builds the Invoice and xmlCreate objects, posts them with retries, and parses the reply
        /// into an UPDATE of TrTab. It then runs that update and writes an EINVLog row. The stage
        /// that failed sets errorCode: 30 bad data, 31 no data, 32 XML, 33 POST, service codes, 35
        /// to 37 series rotation, 38 no reply, 39 unexpected, and 999 on success. canContinue stops
        /// later stages once one has failed.
        /// </summary>
        private string createInvoiceVNPT(string sqlCommand, string TrTab, string batch, StringBuilder sbLog, String seri = "")
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"***----------Tạo HDDT----------***\r\n");
            
            String _key = "";
            String _error = "";
            String _response = "";
            String _invKey = "";
            String _err = "";
            String email = "";
            String stt = "";

            String res = "";
            String sqlCommand2 = "";
            Invoice inv = null;
            xmlCreate xmlCreateData = null;
            int errorCode = -1;
            int sqlStt = 1;
            int logStt = 1;
            bool canContinue = true;

            // "ERRH" stays as the result prefix unless the reply starts with OK, in which case it
            // is replaced by the OKH string. That prefix is what CreateInvoice tests to choose the
            // success layout.
            res = "ERRH";

            String _X06 = "";   // Ho ten nguoi mua
            String _X07 = "";   // Dien thoai khach hang
            String _X11 = "";   // Ma khach
            String _X12 = "";   // Khach hang
            String _X13 = "";   //Diachi
            String _X14 = "";   //MST
            String _X15 = "";   //Hinh thuc TT
            String _X22 = "";   //10% HHoa
            String _X23 = "";   //10% thue
            String _X24 = "";   //5% HHoa
            String _X25 = "";   //5% thue
            String _X26 = "";   //0% HHoa
            String _X27 = "";   //0% thue
            String _X28 = "";   //Khong chiu thue HHoa
            String _X29 = "";   //Tong tien hang
            String _X299 = "";  //Tong thue
            String _X30 = "";   //Tong TT
            String _X31 = "";   //Bang chu
            String _040001 = ""; //Ghi chú
            String _000001 = ""; //Ngày hoá đơn
            String _000002 = ""; //Số hoá đơn
            String _080101 = ""; //Ten cong ty
            String _080102 = ""; //Ten cua hang
            String _080103 = ""; //Dia chi cong ty
            String _080104 = ""; //So chung tu
            String _080105 = ""; //Cong ty cap tren
            String _080106 = ""; //Ngay chung tu
            String _030101 = ""; //Loai hoa don
            String _400001 = ""; //Ca lam viec
            String _050101 = "";
            String _060101 = ""; //Ngay hoa don
            List<Product> lsPro = new List<Product>();
            String _R1 = "";
            String _R2 = "";
            String _PhuongTien = "";

            try
            {
                try
                {
                    // The caller's query must return the batch's rows with every header column
                    // present on the first row, because only that row is used for the header. The
                    // item columns must be on every row, and the rows of this batch must come
                    // first and consecutively, since the item loop stops at the first row whose B
                    // differs from batch. A missing column throws, which becomes error 30.
                    RS.Open(sqlCommand, Conn);
                    if (!RS.EOF)
                    {
                        try
                        {
                                    // The GETFROMSQL sentinel is replaced by the document's WShift
                                    // column, or by "" when the column is null or absent. Because
                                    // the field itself is changed, a later call on the same
                                    // instance keeps the value read here instead of the sentinel.
                                    if (this.WSHIFT.ToUpper().Trim() == "GETFROMSQL")
                                    {
                                        try {
                                            this.WSHIFT = RS.Fields["WShift"].Value is System.DBNull ? "" : RS.Fields["WShift"].Value.ToString();
                                        }
                                        catch {
                                            this.WSHIFT = "";
                                        }
                                    }
                                    // The customer code and, below, the document number are
                                    // prefixed with COMPANY and a dot. For example, COMPANY "5"
                                    // and CusCode "K01" give "5.K01", while a null CusCode gives
                                    // "" with no prefix.
                                    _X11 = RS.Fields["CusCode"].Value is System.DBNull ? "" : COMPANY + "." + RS.Fields["CusCode"].Value.ToString();    //Ma khach
                                    _X06 = RS.Fields["Buyer"].Value is System.DBNull ? "" : RS.Fields["Buyer"].Value.ToString();  //Ho ten nguoi mua
                                    _X12 = RS.Fields["CusName"].Value is System.DBNull ? "" : RS.Fields["CusName"].Value.ToString();   //Ten cong ty
                                    _X13 = RS.Fields["CusAddr"].Value is System.DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();   //Dia chi
                                    _X07 = RS.Fields["CusPhone"].Value is System.DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();   //Dien thoai
                                    _X14 = RS.Fields["CusTaxCode"].Value is System.DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();      //MST
                                    _X15 = RS.Fields["PAYMETHOD"].Value is System.DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();    //Hinh thuc thanh toan
                                    // VatPerc text "INVC" maps to -1 and a null value to "" for
                                    // stt and -999 for vatPerc. Any other value is parsed as a
                                    // decimal and rounded, so "10.00" gives stt "10" and vatPerc
                                    // 10. Text that is neither "INVC" nor a number throws and ends
                                    // as error 30.
                                    stt  = RS.Fields["VatPerc"].Value is System.DBNull ? "" : (RS.Fields["VatPerc"].Value.ToString()!="INVC"? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())).ToString() : "-1");
                                    decimal vatPerc = RS.Fields["VatPerc"].Value is System.DBNull ? -999 : (RS.Fields["VatPerc"].Value.ToString()!="INVC"? Math.Round(decimal.Parse(RS.Fields["VatPerc"].Value.ToString())) : -1);
                                    _040001         = RS.Fields["Remarks"].Value is System.DBNull ? "" : RS.Fields["Remarks"].Value.ToString();    
                                    _000001         = RS.Fields["InvDate"].Value is System.DBNull ? "" : WebUtils.DateTimeStrVN(RS.Fields["InvDate"].Value.ToString());
                                    _000002         = "1";
                                    _080101         = CompName;
                                    _080103         = CompAddr;
                                    _080102         = posName;
                                    // When HideCC is YES in any letter case, the company name and
                                    // address fields are blanked for this invoice. A missing
                                    // HideCC column is ignored by the empty catch instead of
                                    // failing the read.
                                    try {
                                        if ((RS.Fields["HideCC"].Value is System.DBNull ? "" : RS.Fields["HideCC"].Value.ToString()).ToUpper().Equals("YES")) {
                                            _080101 = "";
                                            _080103 = "";
                                        }
                                    }
                                    catch {
                                    }
                                    _080104         = RS.Fields["DocNo"].Value is System.DBNull ? "" : COMPANY + "." + RS.Fields["DocNo"].Value.ToString();
                                    _080105         = CompParent;
                                    _080106         = RS.Fields["DocDate"].Value is System.DBNull ? "" : WebUtils.DateTimeStrVN(RS.Fields["DocDate"].Value.ToString());
                                    _030101         = RS.Fields["INVType"].Value is System.DBNull ? "" : RS.Fields["INVType"].Value.ToString();
                                    _400001         = this.WSHIFT;
                                    email           = RS.Fields["email"].Value is System.DBNull ? "" : RS.Fields["email"].Value.ToString();
                                    _050101         = "";
                                    // InvDate and InvKey must hold integer text, because both are
                                    // parsed as Int64 before WebUtils.EINVEncode combines them
                                    // with COMPANY into the key sent to the service. A null
                                    // InvDate contributes 0, and a null InvKey leaves _invKey "".
                                    // This is the same key construction used by getInvKey and
                                    // checkEinv.
                                    Int64 _stringToDate  = RS.Fields["InvDate"].Value is System.DBNull ? 0 : Int64.Parse(RS.Fields["InvDate"].Value.ToString());
                                    _invKey         = RS.Fields["InvKey"].Value is System.DBNull ? "" : WebUtils.EINVEncode(Int64.Parse(RS.Fields["InvKey"].Value.ToString()), _stringToDate, COMPANY);
                                    einvPattern   = RS.Fields["INVMaster"].Value is System.DBNull ? "" : RS.Fields["INVMaster"].Value.ToString();
                                    einvSeri      = RS.Fields["Seri"].Value is System.DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                                    // A non-blank seri argument replaces the Seri column after
                                    // trimming. For example, "  AB  " is sent as "AB", while a
                                    // blank argument keeps the document's series.
                                    if(!String.IsNullOrEmpty(seri.Trim()))
                                    {
                                        einvSeri = seri.Trim();
                                    }                
                                    einvExSeri     = RS.Fields["SeriOp"].Value is System.DBNull ? "" : RS.Fields["SeriOp"].Value.ToString();
                                    // _key keeps the raw InvKey text, which later becomes the
                                    // WHERE I In (...) list of every UPDATE in this method. The N
                                    // column is saved as _err and written to i12 when creation
                                    // fails.
                                    _key           = RS.Fields["InvKey"].Value is System.DBNull ? "" : RS.Fields["InvKey"].Value.ToString();
                                    _err           = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                                    _R1            = RS.Fields["KhoNhap"].Value is System.DBNull ? "" : RS.Fields["KhoNhap"].Value.ToString();//Kho Nhap
                                    _R2            = RS.Fields["KhoXuat"].Value is System.DBNull ? "" : RS.Fields["KhoXuat"].Value.ToString();//Kho Xuat
                                    _PhuongTien    = RS.Fields["SoPhuongTien"].Value is System.DBNull ? "" : RS.Fields["SoPhuongTien"].Value.ToString();
                                    
                                    _060101         = RS.Fields["InvDate"].Value is System.DBNull ? "" : WebUtils.DateStrVN(RS.Fields["InvDate"].Value.ToString());
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lấy xong thông tin chung từ chứng từ ZALTALIO\r\n");
                                    //lay thong tin thanh tien
                                    double thue   = 0;
                                    // The three running totals are summed over all item rows of
                                    // the batch. tt takes THHOA, sttT takes TVAT and thue takes
                                    // TTIEN. A null value counts as 0, while non-numeric text
                                    // throws and ends as error 30.
                                    double tt     = 0;
                                    double sttT   = 0;
                                    //Lay mat hang
                                    while (!RS.EOF && batch==RS.Fields["B"].Value.ToString())
                                    {
                                        String pCode  = RS.Fields["PCode"].Value is System.DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                                        String pName  = RS.Fields["PName"].Value is System.DBNull ? "" : RS.Fields["PName"].Value.ToString();
                                        String pUnit  = RS.Fields["PUnit"].Value is System.DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                                        // Quantity, price and line total have any comma replaced
                                        // by a dot. A culture that prints 1234,5 therefore still
                                        // sends "1234.5". The line total goes through double
                                        // first, so it is sent in double's ToString form.
                                        String pQty   = RS.Fields["Qty"].Value   is System.DBNull ? "" : RS.Fields["Qty"].Value.ToString().Replace(",",".");
                                        String pPrice = RS.Fields["Price"].Value is System.DBNull ? "" : RS.Fields["Price"].Value.ToString().Replace(",",".");
                                        double pTotalP= RS.Fields["THHOA"].Value is System.DBNull ? 0 : double.Parse(RS.Fields["THHOA"].Value.ToString());
                                        String rowType = RS.Fields["rowType"].Value is System.DBNull ? "0" : RS.Fields["rowType"].Value.ToString();
                                        Product p      = new Product(pCode, pName, pUnit, pQty,pPrice, pTotalP.ToString().Replace(",", "."), rowType, "","","");
                                        lsPro.Add(p);
                                        tt += pTotalP;                                        
                                        sttT += RS.Fields["TVAT"].Value is System.DBNull ? 0 : double.Parse(RS.Fields["TVAT"].Value.ToString());
                                        thue += RS.Fields["TTIEN"].Value is System.DBNull ? 0 : double.Parse(RS.Fields["TTIEN"].Value.ToString());
                                        RS.MoveNext();
                                    }
                                    // The sums become _X29 (tt), _X299 (sttT) and _X30 (thue),
                                    // again with commas turned into dots. WebUtils.numberToWord is
                                    // applied to the _X30 text, so that string must already use a
                                    // dot as its separator.
                                    _X29  = tt.ToString().Replace(",",".");
                                    _X299 = sttT.ToString().Replace(",",".");
                                    _X30  = thue.ToString().Replace(",",".");
                                    _X31  = WebUtils.numberToWord(_X30);
                                    // Only one rate bucket is filled, chosen by the rounded
                                    // VatPerc. -1 fills _X28 only, 0 fills _X26/_X27, 5 fills
                                    // _X24/_X25 and 10 fills _X22/_X23. For example, vatPerc 10
                                    // with sums 1000 and 100 gives _X22 "1000" and _X23 "100". Any
                                    // other rate, including -999 from a null VatPerc, leaves every
                                    // bucket empty.
                                    if (vatPerc == -1)
                                    {
                                        _X28 = _X29;
                                    }
                                    else if (vatPerc == 0)
                                    {
                                        _X26 = _X29;
                                        _X27 = _X299;
                                    }
                                    else if (vatPerc == 5)
                                    {
                                        _X24  = _X29;
                                        _X25  = _X299;
                                    }
                                    else if (vatPerc == 10)
                                    {
                                        _X22  = _X29;
                                        _X23  = _X299;
                                    }
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lấy xong thông tin hàng hóa từ chứng từ ZALTALIO\r\n");
                        }
                        catch (Exception e2)
                        {
                            // Setting 30 before rethrowing is what lets the outer catch keep this
                            // code. Every other exception reaching that catch is recorded as 31.
                            errorCode = 30;
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO\r\n"+e2.StackTrace+"\r\n");
                            throw new Exception("Lỗi xử lý dữ liệu lấy từ chứng từ ZALTALIO");
                        }
                    }
                    else
                    {
                        // An empty result is thrown as well, so it takes the same cleanup path as
                        // a failed read. Code 31 later makes the method skip the source-table
                        // update and return "31".
                        errorCode = 31;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không lấy được dữ liệu từ chứng từ ZALTALIO (Select không ra dữ liệu)\r\n");
                        throw new Exception("Không lấy được dữ liệu từ chứng từ ZALTALIO");
                    }
                }
                catch(Exception e1)
                {

                    // Only 30 survives this mapping, so an exception from RS.Open itself, such as
                    // bad SQL in sqlCommand, is reported as 31, the same as an empty result. In
                    // both cases the exception message becomes _error.
                    errorCode = errorCode != 30 ? 31 : errorCode;
                    _error = errorCode == 30 || errorCode == 31 ? e1.Message : "Lỗi truy vấn dữ liệu chứng từ ZALTALIO" ;
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không lấy được dữ liệu từ chứng từ ZALTALIO\r\n"+e1+"\r\n");
                    // A fallback U4=3 update and the invoice key are rebuilt from TrTab through
                    // the shared RS. That is possible here because the finally below closes RS
                    // only afterwards, and each helper opens and closes RS itself.
                    sqlCommand2 = getSqlUpdate(TrTab, batch, RS);
                    _invKey = getInvKey(TrTab, batch, RS);
                    canContinue = false;
                }
                finally
                {
                    if(RS.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        RS.Close();
                    }
                }
                // The following stages each run only while canContinue is still true. The first
                // failing stage sets its code, message and fallback update, then clears the flag,
                // so later stages are skipped and the update/log section runs once with that
                // stage's values.
                if(canContinue)
                {
                    try
                    {
                        // The Invoice constructor takes positional strings, so the order here is
                        // the contract. Swapping two arguments still compiles but places data in
                        // the wrong invoice field. The empty-string literals fill positions that
                        // this method does not populate.
                        inv = new Invoice(   _X11
                                            ,_X06
                                            ,_X12
                                            ,_X13
                                            ,_X07
                                            ,_X14
                                            ,_X15
                                            ,lsPro
                                            ,_X29
                                            ,stt
                                            ,_X299
                                            ,_X30
                                            ,_X31
                                            ,_040001
                                            ,_000001
                                            ,_000002
                                            ,_080101
                                            ,_080103
                                            ,_080102
                                            ,_080104
                                            ,_080105
                                            ,_080106
                                            ,_030101
                                            ,_400001
                                            ,""
                                            ,email
                                            ,""
                                            ,_050101
                                            ,""
                                            ,""
                                            ,_X28
                                            ,_X27
                                            ,_X26
                                            ,_X24
                                            ,_X25
                                            ,""
                                            ,""
                                            ,_X22
                                            ,_X23
                                            ,_R1
                                            ,_R2
                                            ,_060101
                                            ,_PhuongTien
                                            ,"");

                        Invs invs = new Invs(_invKey, inv);
                        // xmlCreate receives the account and user credentials, the per-document
                        // pattern and series, and the Invs wrapper pairing the encoded key with
                        // the invoice. Any exception while building either object ends as error
                        // 32.
                        xmlCreateData = new xmlCreate(acctN, acctP, invs, usrN, usrP, einvPattern, einvSeri, "0", ref sbLog, false);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Tạo xml thành công\r\n");                                      
                    }
                    catch(Exception e2)
                    {
                        errorCode = 32;
                        _error = "Lỗi tạo dữ liệu xml cho HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không tạo được xml\r\n"+e2+"\r\n");
                        sqlCommand2 = getSqlUpdate(TrTab, batch, RS);
                        canContinue = false;
                    }
                }
                //POST
                if(canContinue)
                {
                    try
                    {
                        // The service is called until it returns a non-empty reply or the count
                        // runs out. With timeCnt 3, the counter goes 3, 2, 1 with a call each time
                        // and stops at 0, so there are at most three calls. With timeCnt 0 there
                        // is no call at all, and the empty reply leads to error 38.
                        String createParams = xmlCreateData.getCreateParams();
                        int cnt = timeCnt;
                        while(cnt-- > 0 && _response == "")
                        {
                           _response = WebUtils.CallWebService(ref endPointPublish, ref xmlns, ref createFunc, ref createParams, timeOut, ref _error, sbLog);
                        }
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"POST HDDT thành công\r\n");
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi web service trả về: "+ _response + "\r\n");
                        
                    }
                    catch(Exception e2)
                    {
                        errorCode = 33;
                        _error = "Lỗi trong quá trình POST HĐĐT";
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không POST được HDDT\r\n"+e2+"\r\n");
                        sqlCommand2 = getSqlUpdate(TrTab, batch, RS);
                        canContinue = false;
                    }
                }
                
                if(canContinue)
                {
                    if (_response != "")
                    {
                        // For a reply of the form "OK:a;b-c_d_e", splitting on ':', then '-', then
                        // ';' and '_' gives resArray2 [a, b] and resArray3 [c, d, e]. The columns
                        // are then i17 = a, i11 = b, i19 = c and i12 = EInvNumber(d), and e, when
                        // present, is the date text t. Without a '-' after OK, resArray1[1] throws
                        // and the outer catch records 39.
                        String[] tt150 = _response.Split(':');
                        int token = 3;
                        if(tt150[0].Equals("OK"))
                        {
                            String[] resArray1 = tt150[1].Split('-');
                            String[] resArray2 = resArray1[0].Split(';');
                            String[] resArray3 = resArray1[1].Split('_');
                            String t = resArray3.Length>2 ? resArray3[2] : "";
                            Int64 invDate = 0;
                            bool invDateParsed = false;
                            // When the reply has no third '_' part, the date is read back through
                            // checkEinv with post=true. That only finds rows still carrying
                            // U4=-100, as set by waitForCreationEINV. A status of 1 gives a date
                            // in field 3 that is already an Int64, so TryParse sets invDateParsed
                            // and the conversion below is skipped.
                            if(t == ""){
                                Int64 _i = 0;
                                String invKeyOut = "";
                                String checkInv = checkEinv(batch, TrTab, ref _i, ref invKeyOut, sbLog, true);
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi kiểm tra HĐ: " + checkInv + "\r\n");
                                String[] tcInvArr = checkInv.Split('|');
                                int _stt_1 = -1;
                                int.TryParse(tcInvArr[0], out _stt_1);
                                if(_stt_1==1){
                                    t = tcInvArr[3];
                                    invDateParsed = Int64.TryParse(t, out invDate);
                                }
                            }
                            // Only a date taken from the reply itself is converted, from the
                            // service's text format through VNPTDate2AyDate and then
                            // BOSL.localsetting.DateParse. If neither the reply nor checkEinv gave
                            // a date, t stays "" and i5 is set to Null.
                            if(t!="" && !invDateParsed){
                                String _t = WebUtils.VNPTDate2AyDate(ref t);
                                invDate = BOSL.localsetting.DateParse(ref _t);
                            }
                            String _s5 = resArray2[1];
                            String _s6 = WebUtils.EInvNumber(resArray3[1], einvLength);
                            String _s7 = resArray3[0];
                            String _s8 = resArray2[0];
                            sqlCommand2 = "Update " + TrTab + " Set U4=0, i11=N'"+_s5+"', i12=N'"+_s6
                                        +"', i5=" + (t=="" ? "Null" : invDate.ToString()) 
                                        +", i17=N'"+_s8+"', i19=N'"+_s7+"' Where I In ("+ _key +")";
                            // res becomes the OKH prefix with pattern, raw number and formatted
                            // number, and errorCode 999 and an empty _error mark success. The
                            // final return appends code, message, key and status fields after
                            // these.
                            res = "OKH|" + einvPattern + "|" + resArray2[1] + "|" + _s6;
                            errorCode = 999;
                            _error = "";
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Xử lý dữ liệu khi tạo thành công. Tạo xong câu lệnh update\r\n");
                        }
                        else
                        {
                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Xử lý khi lỗi trả về\r\n");
                            // The service code is the text between ':' and the first space. For
                            // example, "ERR:13 x" gives 13. When the text does not parse, TryParse
                            // sets errorCode to 0, so it is reported with the code-0 message. A
                            // code not listed below leaves _error as CallWebService left it.
                            int.TryParse(tt150[1].Split(' ')[0], out errorCode);
                            switch(errorCode)
                            {
                                case -1:
                                    _error = "Lỗi khi gửi yêu cầu tới Web Service. Kiểm tra lại URL service, thông tin xác thực (User/password)";
                                    break;
                                case 0:
                                    _error = "Lỗi kết nối gateway.";
                                    break;
                                case 1:
                                    _error = "Tài khoản đăng nhập sai hoặc không có quyền.";
                                    break;
                                case 3:
                                    _error = "Lỗi dữ liệu, định dạng xml không đúng.";
                                    break;
                                case 5:
                                    _error = "Không phát hành được hóa đơn. (Kiểm tra dữ liệu gửi lên web service)";
                                    break;
                                case 6:
                                    _error = "Dải hóa đơn không đủ để phát hành theo lô gửi.";
                                    break;
                                case 7:
                                    _error = "User name không phù hợp, không tìm thấy company tương ứng cho user.";
                                    break;
                                case 10:
                                    _error = "Lô có số hóa đơn vượt quá số lượng cho phép (5000 hóa đơn).";
                                    break;
                                case 13:
                                    _error = "FKey tạo hóa đơn bị trùng.";
                                    break;
                                case 20:
                                    _error = "Dải hóa đơn (theo pattern và serial) đăng ký không tồn tại. Kiểm tra lại Seri và Pattern";
                                    break;
                                case 22:
                                    _error = "Lỗi ngày giao dịch lớn hơn ngày ký số hoá đơn.";
                                    // token is written to U4 in the error update below. It is 3
                                    // for every service error except 22, which stores 22 in U4.
                                    token = 22;
                                    break;
                            }
                            // Code 21 triggers switching to a reserve series. If one is found, the
                            // EINVSeri row for the current series, pattern and POS is changed to
                            // the reserve value. Afterwards errorCode stays 21 on success, or
                            // becomes 35 (lookup failed), 36 (update failed) or 37 (no reserve
                            // declared). In every case the invoice itself is still recorded as
                            // failed by the update below.
                            if(errorCode == 21)
                            {
                                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Dải seri hết. Xử lý chuyển dải\r\n");
                                string newSeri = "";
                                bool seriRead = true;
                                try
                                {
                                    // The reserve series is column VAR2 of the EINVSign row with T
                                    // equal to 1 whose C equals the current series. Quotes are
                                    // doubled and a null series is treated as "". When there is no
                                    // such row, or VAR2 is null, newSeri stays "", which leads to
                                    // code 37.
                                    String SQL = "Select * From EINVSign Where Coalesce(T,0)=1 And C='" + (einvSeri ?? "").Replace("'", "''") + "'";
                                    RS.Open(SQL, Conn);
                                    newSeri = !RS.EOF ? RS.Fields["VAR2"].Value is System.DBNull ? "" : RS.Fields["VAR2"].Value.ToString() : "";
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + (newSeri == "" ? "Không có dải seri dự phòng\r\n" : "Lấy dải seri dự phòng thành công\r\n"));
                                }
                                catch(Exception ex)
                                {
                                    errorCode = 35;                
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi lấy dải seri dự phòng\r\n" + ex + "\r\n");
                                    _error = "Lỗi khi lấy dải seri dự phòng";
                                    seriRead = false;
                                }
                                finally
                                {
                                    if(RS.State != (int)ObjectStateEnum.adStateClosed) {RS.Close();}
                                }
                                if(seriRead)
                                {
                                    if(newSeri != "")
                                    {
                                        // This only changes EINVSeri. It does not resend the
                                        // invoice, so the next creation attempt is what uses the
                                        // new series, assuming the document query then returns it.
                                        string sqlCommand2x = "Update EINVSeri Set C='" + newSeri.Replace("'", "''") + "' Where C='" + (einvSeri ?? "").Replace("'", "''") + "' And N='" + (einvPattern ?? "").Replace("'", "''") + "' And POS=" + POS;
                                        Boolean RSpend   = true;     
                                        String ERRDESC = "";
                                        String DBNET   = "";
                                        String OPT     = "U";
                                        String TAB     = "EINVSeri";
                                        Int64  CK      = -1;
                                        try
                                        {
                                            BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand2x, ref RSpend, ref ERRDESC, ref DBNET, ref TAB, ref CK, ref OPT);
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuyển dải dự phòng thành công\r\n");
                                        }
                                        catch(Exception ex)
                                        {
                                            errorCode = 36;                
                                            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi chuyển dải seri dự phòng\r\n" + ex + "\r\n");
                                            _error = "Lỗi khi chuyển dải dự phòng. Thông báo VPCTY.";
                                        }
                                    }else{
                                        errorCode = 37;   
                                        _error = "Chưa có khai báo dải dự phòng. Thông báo lại VPCTY.";
                                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chưa có khai báo dải dự phòng\r\n");
                                    }
                                }
                            }
                            sqlCommand2 = "Update " + TrTab + " Set U4=" + token + ",i11='EINVERROR',i12='" + _err.Replace("'", "''") + "', i17 =N'" + einvPattern + "', i19=N'" + _invKey + "' Where I In ("+ _key +")";

                        }
                    }
                    else
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không có dữ liệu truy vấn trả về\r\n");
                        // An empty reply after all attempts is stored like a service error with
                        // U4=3, and it is reported as code 38.
                        sqlCommand2 = "Update " + TrTab + " Set U4=3, i11=N'EINVERROR',i12=N'" + _err.Replace("'", "''") + "', i17 =N'" + einvPattern + "', i19=N'" + _invKey + "' Where I In ("+ _key +")";
                        _error = "Không nhận được phản hồi từ E-Invoice server.";
                        errorCode = 38;
                    }
                }
            
                // With code 31 there is no document data to update, so only the EINVLog insert
                // below still runs. Every other code applies sqlCommand2, which is the success,
                // failure or fallback update built above.
                if(errorCode == 31)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Không xử lý do không lấy được dữ liệu\r\n");
                }
                else
                {           
                    try
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update ngược vào chứng từ gốc\r\n");
                        Boolean RSpend   = true;     
                        String ERRDESC = "TRX_SEQ";
                        String DBNET   = "";
                        String OPT     = "U";
                        Int64  CK      = long.Parse(batch);
                        BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand2, ref RSpend, ref ERRDESC, ref DBNET, ref TrTab, ref CK, ref OPT);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update vào chứng từ gốc thành công\r\n");
                    }catch(Exception ex)
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi update vào chứng từ gốc\r\n" + ex + "\r\n" + sqlCommand2 + "\r\n");
                        sqlStt = 0;
                    }
                    finally
                    {
                        if(RS.State != (int)ObjectStateEnum.adStateClosed)
                        {
                            RS.Close();
                        }
                    }
                }
               

                  
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Tạo bản ghi log vào EInvLog\r\n");
                    // The remark joins res and the code with no separator, then '|' and the
                    // message. For example, res "ERRH", code 33 and message m give 'ERRH33|m'. On
                    // success it is "OKH|P|b|F999|". Quotes in the message are doubled, and this
                    // insert runs for code 31 as well.
                    sqlCommand2 = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) "+
                    " Values(" +batch+ ","+ errorCode.ToString() +","+ BOSL.localsetting.SQLgetDate().ToString() + 
                    ", N'"+ res + errorCode.ToString() + "|"+ (_error ?? "").Replace("'", "''") +"' ,2,"+ COMPANY +"," + POS +",'I',"+ U +","+ BOSL.localsetting.SQLgetDate().ToString() +")";
                    Boolean RSpend   = true;     
                    String ERRDESC = "";
                    String DBNET   = "";
                    String OPT     = "I";
                    String TAB     = "EINVLog";
                    Int64  CK      = -1;
                    BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand2, ref RSpend, ref ERRDESC, ref DBNET, ref TAB, ref CK, ref OPT);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Ghi log thành công vào EInv\r\n");
                }catch(Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi ghi log vào EInvLog\r\n" + ex + "\r\n" + sqlCommand2 + "\r\n");
                    logStt = 0;
                }
                finally
                {
                    if(RS.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        RS.Close();
                    }
                }
            }
            catch(Exception ex)
            {
                // Code 31 returns at once, because the only way to reach here with 31 is an
                // exception thrown after the data stage already failed. Anything else becomes code
                // 39 with a fallback update over the batch's matching rows. The fallback writes no
                // EINVLog row.
                if(errorCode==31)
                {
                    return "31";
                }
                errorCode = 39;
                _error = "Phát sinh lỗi khác";
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi phát sinh khác trong qua trình xử lý HDDT\r\n" + ex + "\r\n");
                try
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update ngược vào chứng từ gốc\r\n");
                    Boolean RSpend   = true;     
                    String ERRDESC = "";
                    String DBNET   = "";
                    String OPT     = "U";
                    Int64  CK      = long.Parse(batch);
                    sqlCommand2 = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + _err.Replace("'", "''") + "', i17 =N'" + getEinvPattern(TrTab, batch, RS) + "', i19=N'" + getInvKey(TrTab, batch, RS) + "' WHERE B=" + batch + " And ((ET=3 And Left(WaterClass,3)='333') Or (ET=9 And Fin=0 And T='T1'))";
                    BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand2, ref RSpend, ref ERRDESC, ref DBNET, ref TrTab, ref CK, ref OPT);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update vào chứng từ gốc thành công\r\n");
                }catch(Exception e3)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi update vào chứng từ gốc\r\n" + e3 + "\r\n" + sqlCommand2 + "\r\n");
                    sqlStt = 0;
                }
                finally
                {
                    if(RS.State != (int)ObjectStateEnum.adStateClosed)
                    {
                        RS.Close();
                    }
                }
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            // The "31" check repeats after the finally, because the normal path (data failed, log
            // written) also ends with code 31 and must return the bare marker that CreateInvoice
            // recognises.
            if(errorCode == 31)
            {
                return "31";
            }
            
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Soát lại - ErrCode:" + errorCode + ", ErrMsg:" + _error + "  \r\n");
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi trả về từ tạo HDDT: " + res + "|" + errorCode + "|" + _error + "|" + _invKey + "|"+ sqlStt + "|"+ logStt +"  \r\n");
            // The shape is prefix|code|message|key|sqlStt|logStt. The prefix is either "ERRH" or
            // the four-field OKH string, so a success yields nine fields and a failure six,
            // matching the two branches in CreateInvoice.
            return res + "|" + errorCode.ToString() + "|" + _error + "|" + _invKey + "|"+ sqlStt + "|"+ logStt;
        }

        /// <summary>
        /// Looks up one invoice at the service and returns
        /// "status|series|number|publishDate|cancelDate|message". The status is 1 for current, 5
        /// for cancelled, 0 for not found, 2 for an unknown state, 3 for an empty reply, 4 for a
        /// service error, 6 for a send error, 7 for an exception and 10 when the source table has
        /// no matching row. trID and invKey are set from the first matching row before the call, so
        /// callers can use them even when the service call fails.
        /// </summary>
        public string checkEinv(string batch, string trTab, ref Int64 trID, ref string invKey, StringBuilder sbLog, Boolean post)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"***----------Kiểm tra HDDT có tồn tại không----------***\r\n");
            try
            {
                // post=true matches only rows whose U4 is -100, the mark set by
                // waitForCreationEINV. post=false matches rows whose U4 is 0 or more, with null
                // treated as -1 and excluded. Rows are restricted to the batch and the document
                // filter and ordered by I. Unlike getInvKey, there is no Dst=POS condition.
                String sqlCommand1 = "Select I, D, i11, U4 from " + trTab + " Where " + (post?"Coalesce(U4,-1)=-100":"Coalesce(U4,-1)>=0")+" And ((ET=3 And Left(WaterClass,3)='333') Or (ET=9 And Fin=0 And T='T1')) And B=" + batch + " Order By I";
                RS.Open(sqlCommand1, Conn);
                Int64 trI = 0;
                if(!RS.EOF)
                {
                    trI     = RS.Fields["I"].Value is System.DBNull ? 0 : Int64.Parse(RS.Fields["I"].Value.ToString());
                    Int64 trD = RS.Fields["D"].Value is System.DBNull ? 0 : Int64.Parse(RS.Fields["D"].Value.ToString());
                    // The key is built the same way as in createInvoiceVNPT, from I, D and COMPANY
                    // through EINVEncode. That is why a lookup here finds the invoice created
                    // under that key.
                    invKey = WebUtils.EINVEncode(trI, trD, COMPANY);
                    trID      = trI;
    
                }else
                {
                    return "10|||||Không có chứng từ trong bảng " + trTab;
                }


                xmlCheck xmlCheckData = new xmlCheck(invKey, usrN, usrP);

                String checkParams = xmlCheckData.getCheckParams();
                String _res = "", _err = "";
                int cnt = timeCnt;
                // This is the same bounded retry as in creation: at most timeCnt calls, stopping
                // at the first non-empty reply.
                while(cnt-- > 0 && _res == "")
                {
                   _res = WebUtils.CallWebService(ref endPointCheck, ref xmlns, ref checkInvFunc, ref checkParams, timeOut, ref _err, sbLog);
                }
                
                // A non-empty error text left by CallWebService ends the check with status 6 even
                // when a reply also arrived. The reply is therefore only examined when no error
                // text was returned.
                if(_err != "")
                {     
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi gửi dữ liệu lên web service: \r\n" + _err + "\r\n");
                    return "6|||||Lỗi khi gửi dữ liệu tra cứu HĐ lên web service: " + _err;
                }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Dữ liệu web service trả về: \r\n" + HttpUtility.HtmlDecode(_res) + "\r\n"); 

                if (_res != "")
                {
                    _res = HttpUtility.HtmlDecode(_res);
                    // The reply is HTML-decoded before the tokens are extracted. A decoded reply
                    // shorter than three characters makes Substring throw, which returns status 7.
                    if(_res.Substring(0, 3) != "ERR")
                    {
                        String token = "serial";
                        String min_token = "invNum";
                        String einvSeri = WebUtils.ExtractToken(ref _res, ref token);
                        String einvNo   = WebUtils.ExtractToken(ref _res, ref min_token);
                        if(einvNo != "")
                        {
                            token = "status";
                            // Status, publishDate and CancelDate are read only when invNum is
                            // present. A status that is not an integer throws and returns status
                            // 7. Both dates pass through VNPTDate2AyDate and WebUtils.DateParse
                            // into Int64 values, which are returned in fields 3 and 4.
                            int einvStt = int.Parse(WebUtils.ExtractToken(ref _res, ref token));
                            token = "publishDate";
                            String einvPDate = WebUtils.ExtractToken(ref _res, ref token);
                            einvPDate = WebUtils.VNPTDate2AyDate(ref einvPDate);
                            Int64 f1_D = WebUtils.DateParse(ref einvPDate);

                            token = "CancelDate";
                            String einvCDate = WebUtils.ExtractToken(ref _res, ref token);
                            einvCDate = WebUtils.VNPTDate2AyDate(ref einvCDate);
                            Int64 f2_D = WebUtils.DateParse(ref einvCDate);
                            // Only service states 1 and 5 are mapped. Every other state value
                            // returns status 2 with empty series and number.
                            switch(einvStt)
                            {
                                case 1:
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Hóa đơn đang hiện hành.\r\n");
                                    return "1|" + einvSeri + "|"+einvNo+"|" + f1_D + "||Hóa đơn đang hiện hành.";
                                case 5:
                                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Hóa đơn đã hủy.\r\n");
                                    return "5|" + einvSeri + "|" + einvNo + "|" + f1_D + "|" + f2_D + "|Hóa đơn đã hủy.";
                            }
                            return "2|||||Không kiểm tra được hóa đơn.";
                        }
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Hóa đơn không tồn tại.\r\n");
                        return "0|||||Hóa đơn không tồn tại";
                    }
                    else
                    {
                        // The code after ':' is passed to WebUtils.GetErrMsg. A reply like "ERR:x"
                        // with a non-numeric part throws, so the caller gets status 7 instead of
                        // 4.
                        String _strErr = WebUtils.GetErrMsg(int.Parse(_res.Split(':')[1]));
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Xảy ra lỗi khi kiểm tra hóa đơn: " + _strErr + "\r\n");
                        return "4|||||Web service trả về lỗi khi kiểm tra hóa đơn: " + _strErr;
                    }
                }else
                {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Quá thời gian xử lý.\r\n");
                        return "3|||||Quá thời gian xử lý.";
                }
            }
            catch(Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Lỗi khi lấy thông tin hóa đơn từ web service.\r\n" + ex + "\r\n");
                return "7|||||Lỗi khi lấy thông tin hóa đơn từ web service.";
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
        }
    
        /// <summary>
        /// Cancels the batch's invoice. It asks checkEinv (post=false) for the current state, calls
        /// the cancel service only when that state is 1, then updates the batch's ET=3 rows and
        /// writes an EINVLog row with Op 'D'. It returns green HTML when the invoice is cancelled,
        /// whether now or earlier. It returns red HTML for codes 0, 3, 4 and 9, and otherwise the
        /// raw string "ERR|code|message|sqlStt|logStt", for example "ERR|12|...|1|1".
        /// </summary>
        public string cancelEinv(string batch, string TrTab, string noteHuy, StringBuilder sbLog)
        {
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"***----------Hủy HDDT----------***\r\n");
            Int64 _X=0;
            String _key = "";
           
            String resCheckEinv = checkEinv(batch, TrTab, ref _X, ref _key, sbLog, false);
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi kiểm tra HĐ: " + resCheckEinv + "\r\n");
            String[] tcInvArr = resCheckEinv.Split('|');
            String _res = "";
            String _err  = "";
            String _strSQLLog = "";
            String _strLog = "ERR";
            int einvStt = 11;
            
            // checkEinv always starts its result with a number, so the parsed status replaces the
            // initial 11.
            int.TryParse(tcInvArr[0], out einvStt);
            switch(einvStt)
            {
                // If the service does not know the invoice, U4 is cleared to NULL so the rows are
                // no longer seen by checkEinv with post=false.
                case 0:
                    _strSQLLog = "u4=NULL";
                    _err  = "Hóa đơn điện tử không tồn tại.";
                    break;
                case 1:
                    String einvSeri = tcInvArr[1];
                    String einvNo   = tcInvArr[2];
                    String einvDate = tcInvArr[3];
                    // The cancel request uses the account and user credentials, the key returned
                    // by checkEinv, and the caller's note. The same bounded retry loop applies,
                    // stopping at the first non-empty reply.
                    xmlCancel xmlCancelData = new xmlCancel(acctN, acctP, _key, usrN, usrP, noteHuy);
                    string cancelParams = xmlCancelData.getCancelParams();
                    string _err2 = "";
                    int cnt = timeCnt;
                    while(cnt-- > 0 && _res == "")
                    {
                        _res = WebUtils.CallWebService(ref endPointCancel, ref xmlns, ref cancelFunc, ref cancelParams, timeOut, ref _err2, sbLog);
                    }
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi dữ liệu hủy hóa đơn web service trả về: " + _res + "\r\n");
                    if(_err2 != "")
                    {
                        _err = "Lỗi khi gửi dữ liệu hủy HĐ lên web service.";
                        _strSQLLog = "u4=-3";
                        einvStt = 12;
                    }
                    else
                    {
                        if(_res != "")
                        {
                            if(_res.Substring(0, 2) == "OK")
                            {
                                // For a reply "OK:x", x is the cancel date text. It is converted
                                // to an Int64 and stored in i6, next to the series, number and
                                // publish date that checkEinv returned.
                                String _date = _res.Split(':')[1];
                                _date = WebUtils.VNPTDate2AyDate(ref _date); //dd-MM-yyyy HH:m:s
                                Int64 _dateAY = WebUtils.DateParse(ref _date);
                                _strSQLLog = "u4=0, i11='" + einvSeri + "', i12='"+ einvNo +"', i5=" + einvDate + ", i6=" + _dateAY.ToString();
                                _err = "Hủy hóa đơn điện tử thành công.";
                                _strLog = "OK"; 

                            }
                            else
                            {
                                _err = "Kiểm tra lại xử lý sự cố. " + _res;
                                _strSQLLog = "u4=-3";
                                einvStt = 9;
                            }
                        }
                        else
                        {
                            _err = "Quá thời gian xử lý.";
                            _strSQLLog = "u4=-3";
                            einvStt = 3;
                        }
                    }
                    break;
                // An invoice that was already cancelled is treated as success. The series, number
                // and both dates from checkEinv are written back, so the rows end with the same
                // columns as after a fresh cancel.
                case 5:
                    _err = "Hóa đơn điện tử đã hủy.";
                    String cancelSeri = tcInvArr[1];
                    String cancelNo   = tcInvArr[2];
                    String cancelDate = tcInvArr[3];
                    String einvCancelDate = tcInvArr[4];
                    _strSQLLog = "u4=0, i11='" + cancelSeri + "', i12='" + cancelNo + "', i5=" + cancelDate + ", i6=" + einvCancelDate;
                    _strLog = "OK";
                    break;
                // These checkEinv failures pass its message (field 5) through and set U4 to -3.
                // The status code from checkEinv stays as the returned code.
                case 2:
                case 3:
                case 4:
                case 6:
                case 7:
                case 10:
                    _err = tcInvArr[5];
                    _strSQLLog = "u4=-3";
                    break;
                case 11:
                    _err = "Lỗi khi check HĐ.";
                    _strSQLLog = "u4=-3"; 
                    break;
            }

            int sqlStt = 1;
            int logStt = 1;

            try
            {
                // The SET clause depends on the case above. The WHERE clause covers every ET=3 row
                // of the batch, without the Dst=POS or WaterClass conditions used elsewhere.
                String sqlCommand = "Update " + TrTab + " Set " + _strSQLLog + " Where ET=3 And B = " + batch;
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi SQL update: " + sqlCommand + "\r\n");
                Boolean RSpend   = true;     
                String ERRDESC = "";
                String DBNET   = "";
                String OPT     = "U";
                Int64  CK      = -1;
                BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand, ref RSpend, ref ERRDESC, ref DBNET, ref TrTab, ref CK, ref OPT);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update thành công.\r\n");
            }
            catch(Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Update thất bại\r\n" + ex + "\r\n");
                sqlStt = 0;
            }

            try
            {
                // The remark is "OK or ERR|code|message" with quotes doubled. ercode repeats the
                // code. Dates come from WebUtils.SQLgetDate, while createInvoiceVNPT uses
                // BOSL.localsetting.SQLgetDate.
                String status = _strLog + "|" + einvStt.ToString() + "|" + _err;
                String sqlCommand1 = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) " +
                " Values(" + batch + "," + einvStt.ToString() + "," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate().ToString() + ",'" + status.Replace("'", "''") + "', 2," + COMPANY + "," + POS +",'D',"+ U +"," + BRITENIX.Utilities.VNPT.WebUtils.SQLgetDate().ToString() + ")";
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi SQL insert: " + sqlCommand1 + "\r\n");
                Boolean RSpend   = true;     
                String ERRDESC = "";
                String DBNET   = "";
                String OPT     = "I";
                String TAB     = "EINVLog";
                Int64  CK      = -1;
                BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sqlCommand1, ref RSpend, ref ERRDESC, ref DBNET, ref TAB, ref CK, ref OPT);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Insert thành công.\r\n");
            }
            catch(Exception ex)
            {
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Insert thất bại\r\n" + ex + "\r\n");
                logStt = 0;
            }
            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") +"Chuỗi trả về khi hủy HĐ: " + (_strLog + "|" + einvStt.ToString() + "|" + _err + "|" + sqlStt.ToString() + "|" + logStt.ToString()) + "\r\n");
            // The string is rebuilt and split again only to pick out the type, code and message.
            // On an OK type, only the message is shown in green.
            String retVNPT = _strLog + "|" + einvStt.ToString() + "|" + _err + "|" + sqlStt.ToString() + "|" + logStt.ToString();
            String[] retVNPTarr = retVNPT.Split('|');
            String _type  = retVNPTarr[0];
            Int16  _stt   = Int16.Parse(retVNPTarr[1]);
            String _desc = retVNPTarr[2];
            if(_type == "OK")
            {
                retVNPT = "<br><font color='green'><b>" + _desc + "<b></font>";
            }
            else
            {
                // Only codes 0, 3, 4 and 9 are turned into red HTML. Every other failure code
                // leaves retVNPT as the raw pipe-delimited string built above.
                if(_stt == 0 || _stt == 3 || _stt == 4 || _stt == 9)
                {
                    retVNPT = "<br><font color='red'><b>" + _stt.ToString() + "|" + _desc + "<b></font>";
                }
            }
            return retVNPT;
        }
        //Other Function
        public static string waitForCreationEINV(Connection conn, string TrTab, string batch, string listTT)
        {
            // Marks the batch's document rows as waiting for creation by setting U4 to -100.
            // checkEinv with post=true matches exactly those rows, and createInvoiceVNPT relies on
            // that lookup when the reply has no date. It uses its own recordset because it is
            // static, and returns a green or red HTML div with id einv_err.
            Recordset RS = new RecordsetClass();
            RS.ActiveConnection = conn;
            // listTT is inserted verbatim into In (...), so it must already be a comma-separated
            // list of SQL values, for example 1,2. batch must parse as a long, because it is also
            // passed as CK.
            string sql = "Update " + TrTab + " Set U4=-100 Where ((ET=3 And Left(WaterClass,3)='333') Or (ET=9 And Fin=0 And T='T1')) And B=" + batch + " And T in (" + listTT + ")";
            try
            {
                Boolean RSpend   = true;     
                String ERRDESC = "";
                String DBNET   = "";
                String OPT     = "U";
                Int64  CK      = long.Parse(batch);
                BRITENIX.Utilities.VNPT.WebUtils.SQLExec(ref RS, ref sql, ref RSpend, ref ERRDESC, ref DBNET, ref TrTab, ref CK, ref OPT);                
            }
            catch(Exception ex)
            {
                return "<div id='einv_err'><font color='red'>Lưu trạng thái chờ tạo không thành công! " + ex.ToString() + "</font><br/></div>";
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                    RS.Close();
            }
            return "<div id='einv_err'><font color='green'>Đã cập nhật trạng thái chờ tạo.</font><br/></div>";
        }

        /// <summary>
        /// Returns the encoded key of the batch's first matching row for this POS, ordered by I,
        /// built from I, D and COMPANY as in createInvoiceVNPT. It returns "" when no row matches
        /// or anything fails. It uses the recordset passed in, which must be closed on entry.
        /// </summary>
        private string getInvKey(string TrTab, string batch, Recordset RS)
        {
            string invKey = "";
            Int64 invDate = 0;
            try
            {
                string sqlCommand = "Select I INVKEY, D INVDATE From " + TrTab + " Where ((ET=3 And Left(WaterClass,3)='333') Or (ET=9 And Fin=0 And T='T1')) And B=" + batch + " And Dst=" + POS + " Order By I";
                RS.Open(sqlCommand, Conn);
                if (!RS.EOF)
                {
                    invDate = RS.Fields["INVDATE"].Value is System.DBNull ? 0 : Int64.Parse(RS.Fields["INVDATE"].Value.ToString());
                    invKey = RS.Fields["INVKEY"].Value is System.DBNull ? "" : WebUtils.EINVEncode(Int64.Parse(RS.Fields["INVKEY"].Value.ToString()), invDate, COMPANY);
                }
                else
                {
                    throw new Exception();
                }
            }
            catch
            {
                return invKey;
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            return invKey;
        }

        /// <summary>
        /// Builds the fallback UPDATE that marks the batch's first matching row as failed. It sets
        /// U4 to 3 and i11 to EINVERROR, puts N in i12, and records the pattern and key. It returns
        /// "" when no row matches or the query fails.
        /// </summary>
        private string getSqlUpdate(string TrTab, string batch, Recordset RS)
        {
            string sqlCommand = "";
            string TRID = "";
            string errDesc = "";
            // The key and the pattern are fetched before this method's own query. Each helper
            // opens and closes the same recordset, which could not hold two results at once.
            // getEinvPattern throws when it finds no row, and that exception leaves this method.
            string invKey = getInvKey(TrTab, batch, RS);
            string einvPattern = getEinvPattern(TrTab, batch, RS);
            try
            {
                string sqlCommand2 = "Select I, N, D INVDATE From " + TrTab + " Where ((ET=3 And Left(WaterClass,3)='333') Or (ET=9 And Fin=0 And T='T1')) And B=" + batch + " And Dst=" + POS + " Order By I";
                RS.Open(sqlCommand2, Conn);
                if (!RS.EOF)
                {
                    errDesc = RS.Fields["N"].Value is System.DBNull ? "" : RS.Fields["N"].Value.ToString();
                    if(!(RS.Fields["INVDATE"].Value is System.DBNull))
                    {
                        Int64.Parse(RS.Fields["INVDATE"].Value.ToString());
                    }
                    TRID = RS.Fields["I"].Value is System.DBNull ? "" : RS.Fields["I"].Value.ToString();
                    sqlCommand = "Update " + TrTab + " Set U4=3, i11=N'EINVERROR', i12=N'" + errDesc + "', i17 =N'" + einvPattern + "', i19=N'" + invKey + "' Where I In (" + TRID + ")";
                }
                else
                {
                    throw new Exception();
                }
            }
            catch
            {
                return sqlCommand;
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            return sqlCommand;
        }

        /// <summary>
        /// Returns the series pattern linked to the batch's ET=3 rows for this POS. Rows of TrTab
        /// are joined on TT to EINVSeri entries with einvtype 1 for the POS, and the first row
        /// ordered by i11 and D is taken. A null pattern gives "".
        /// </summary>
        private string getEinvPattern(string TrTab, string batch, Recordset RS)
        {
            string rs = "";
            try
            {
                string SQLCommand = "select pattern from " + TrTab + " TR " +
                                    " Left Join (" +
                                        " Select SN1.N As pattern, TT From EINVSeri SN1 " +
                                        " Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N Where SN1.einvtype=1 And SN1.POS=" + POS +
                                    " )S1 On TR.TT=S1.TT " +
                                    " Where Dst=" + POS + " And TR.B=" + batch +" And ET=3 Order By i11, D ";
                RS.Open(SQLCommand, Conn);

                if (!RS.EOF)
                {                
                    rs = RS.Fields["pattern"].Value is System.DBNull ? "" : RS.Fields["pattern"].Value.ToString();
                }else
                {
                    // An empty result throws. There is no catch here, only the finally that closes
                    // the recordset, so callers receive the exception.
                    throw new Exception();
                }
            }
            finally
            {
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            return rs;
        }

        /// <summary>
        /// Returns "name|address|mail" from the most recent row (by D) of TrTab whose I14 equals
        /// the given tax code, with quotes in the code doubled. It returns "" when there is no such
        /// row or the query fails. It is static and uses its own recordset on the passed
        /// connection.
        /// </summary>
        public static string getMST(string mst, string TrTab, Connection conn)
        {
            Recordset RS = new RecordsetClass();
            RS.ActiveConnection = conn;
            string returnMsg = "";
            string custName = "";
            string custAddr = "";
            string custMail = "";
            string strSQL = "SELECT TOP 1 I14 mst, I13 khach, I15 diaChi, I16 ngMua, I17 mail FROM " + TrTab + " Where I14='" + (mst ?? "").Replace("'", "''") + "' Order By D Desc";
            try
            {
                RS.Open(strSQL, conn);
                if(!RS.EOF)
                {
                    // A value that is DBNull or the literal text null, in any case, becomes "".
                    // For example, "NULL" in the address column gives an empty address field.
                    custName = RS.Fields["KHACH"].Value is System.DBNull ? "" : RS.Fields["KHACH"].Value.ToString().ToLower() != "null" ? RS.Fields["KHACH"].Value.ToString() : "" ;
                    custAddr = RS.Fields["DIACHI"].Value is System.DBNull ? "" : RS.Fields["DIACHI"].Value.ToString().ToLower() != "null" ? RS.Fields["DIACHI"].Value.ToString() : "";
                    String ngMua = RS.Fields["NGMUA"].Value is System.DBNull ? "" : RS.Fields["NGMUA"].Value.ToString().ToLower() != "null" ? RS.Fields["NGMUA"].Value.ToString() : "";
                    custMail = RS.Fields["MAIL"].Value is System.DBNull ? "" : RS.Fields["MAIL"].Value.ToString().ToLower() != "null" ? RS.Fields["MAIL"].Value.ToString() : "";
                    returnMsg =  custName + "|" + custAddr + "|" +custMail;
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
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            return returnMsg;
        }

        public string getTrID(string TrTab, string batch, Connection conn)
        {
            Recordset RS = new RecordsetClass();
            RS.ActiveConnection = conn;
            string returnMsg = "";
            try
            {
                RS.Open("Select I From " + TrTab + " Where ET=3 And B=" + batch + " And Dst=" + POS + " Order By I", conn);
                if (!RS.EOF)
                {
                    returnMsg = RS.Fields["I"].Value.ToString();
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
                if(RS.State != (int)ObjectStateEnum.adStateClosed)
                {
                    RS.Close();
                }
            }
            return returnMsg;
        }

        /// <summary>
        /// Static entry point for creation. The constructor loads configuration, storing any error
        /// for CreateInvoice to report, and the HTML result is returned. The accumulated log text
        /// is handed back through log.
        /// </summary>
        public static string createInvVNPT(string sqlCommand, string trType, string trTab, string batch, string sysU, string posID, string companyID, string wShiftID, Connection conn, ref string log, String seri = "")
        {
            StringBuilder sbLog = new StringBuilder();
            EInvoiceServiceForERP  ei = new EInvoiceServiceForERP(sysU, posID, companyID, wShiftID, conn, sbLog);
            var ret = ei.CreateInvoice(trType, batch, sqlCommand, trTab, sbLog, seri);
            log = sbLog.ToString();
            return ret;
        }

        /// <summary>
        /// Static entry point for cancellation, built the same way as createInvVNPT. It returns
        /// cancelEinv's HTML or pipe-delimited result and hands the log text back through log.
        /// </summary>
        public static string cancelInvVNPT(string noteHuy, string trTab, string batch, string sysU, string posID, string companyID, string wShiftID, Connection conn, ref string log)
        {
            StringBuilder sbLog = new StringBuilder();
            EInvoiceServiceForERP ei = new EInvoiceServiceForERP(sysU, posID, companyID, wShiftID, conn, sbLog);
            var ret = ei.cancelEinv(batch, trTab, noteHuy, sbLog);
            log = sbLog.ToString();
            return ret;
        }
    }
}
