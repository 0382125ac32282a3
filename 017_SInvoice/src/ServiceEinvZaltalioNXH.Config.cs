/*
 * Loads the configuration an electronic-invoice client needs for one point of sale, over a shared
 * ADODB connection. The constructor stores the user, POS and company code, resolves the company
 * and the provider name, and then takes one path. For VIETTEL and PIACOM it reads credentials,
 * endpoint URLs, metadata add-ons and a timeout; for VNPT it builds an EInvoiceService and reads a
 * transaction-type list. Every reader uses the one recordset RS in turn, opening and closing it,
 * and stores failures in the exception field instead of throwing them out of the constructor. A
 * SQL template also gathers one batch's invoice lines, buyer fields, payment label and series.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using Newtonsoft.Json;
using BosBase;
using ADODB;
using SInvoice.Model;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Runtime.InteropServices;
using SInvoice.Utilities;
using BRITENIX.Tools.VNPT;

namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// timeOut keeps 6000 unless an einv_timeout row in einvinfo replaces it during
        /// readConfigEINV.
        /// </summary>
        public string SeriAuto = ""; public string TemplateAuto = ""; private int timeOut = 6000;
        private string einvExseri = "0";
        /// <summary>
        /// The constructor overwrites this default with whatever GetInfoInvoiceService returns, and
        /// readConfigEINV can overwrite it again from an einv_service row, after the provider
        /// branch has already been chosen.
        /// </summary>
        private string EINVService = "VIETTEL"; // Nha cung cap dich vu HDDT
        /// <summary>
        /// readConfigEINV only ever assigns V2, so any other stored version leaves this initial
        /// value; while it is V2 a token URL is required.
        /// </summary>
        private VIETTEL_SERVICE_VERSION serviceVersion = VIETTEL_SERVICE_VERSION.V2;
        private Exception exception2 = null;
        /// <summary>
        /// Prefixed to the EINVSign table name in the credentials query; the empty default leaves
        /// the name unqualified.
        /// </summary>
        public string Schemal = "";
        private int digitNumber = 2;
        /// <summary>
        /// Passed to the VNPT service in the constructor, so both objects append to the same
        /// builder.
        /// </summary>
        StringBuilder sbLog = new StringBuilder();

        /// <summary>
        /// Query template; the [=DBYEAR], [=BATCH] and [=POS] tokens must be substituted before it
        /// runs. Line rows come from the year table: positive ET=1 rows, E=611 rows except KM02,
        /// and E=413 negative rows (STT 10) plus a twin with extRow=1, zero TVAT and TTIEN, and
        /// THHOA of -2 times Amt. TVAT is Round(price*i3*q,0), q being Dispamt/i7 when i7&gt;0,
        /// else i6: price 10000, i3 0.1, i6 2 gives 2000, and Dispamt 22000 leaves THHOA 20000.
        /// D1/D10 and CK1 rows are unioned separately; all take buyer fields and a payment label
        /// from the batch header and sort by STT, then B.
        /// </summary>
        public string sql2VNPT = @"
        Select InvKey,TR.N, TR.B, TR.T, TR.WSHIFT, C0.I As CusCode,Coalesce(S0.i13,C0.N,'') As CusName, 
        Coalesce(S0.i16,'') As Buyer, Coalesce(S0.i15,C0.Address) As CusAddr, 
        Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, Case when E=413 then remark else P0.N end As PName, UoM.N As PUnit, 
        Sum(Qty) As Qty,Round(Price,4) As Price,Sum(Tr.Dir*Tvat) As TVAT,Sum(THHOA)As THHOA, 
        Sum(TR.Dir*TR.TTIEN) As TTIEN,VatPerc,TR.InvDate,DocDate,TR.DocNo, 
        PAYMETHOD, S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, 
        coalesce(Email,C0.NATIONALITY,'') As email,S0.Remarks,extRow As extRow,STT, 0 As rowType , numberPlate, vehicle.CusBankNo, vehicle.CusBankName
        From( 
        Select TT,Dir,N,B,T, WSHIFT,SrcID,WaterID,NULL as remark,E,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
        Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, 
        Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, 
        Sum(TR.Dispamt) As TTIEN, 
        Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, 
        TR.D As InvDate, TR.D As DocDate, 
        TR.B As DocNo,NULL as extRow,1 As STT 
        From T[=DBYEAR] TR 
        Where TR.ET=1 And TR.Dir>0 
        Group By TT,N,Dir,B,D,T, WSHIFT,E,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
        Union All 
        Select TT,Dir,N,B,T, WSHIFT,SrcID,WaterID,NULL as remark,E,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
        Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, 
        Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, 
        Sum(TR.Dispamt) As TTIEN, 
        Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, 
        TR.D As InvDate, TR.D As DocDate, 
        TR.B As DocNo,NULL as extRow,1 As STT 
        From T[=DBYEAR] TR 
        Where TR.E='611' And TR.T Not In ('KM02') And TR.Dir>0 
        Group By TT,N,Dir,B,D,T, WSHIFT,E,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
        Union All 
        Select TT,Dir,N,B,T, WSHIFT,SrcID,NULL,i11 as remark,E,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
        Sum(TR.DispAmt - TR.Amt) As TVAT, 
        Sum(TR.Amt) As THHOA, 
        Sum(TR.Dispamt) As TTIEN, 
        Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, 
        TR.D As InvDate, TR.D As DocDate, 
        TR.B As DocNo,NULL as extRow,10 As STT 
        From T[=DBYEAR] TR 
        Where TR.E=413 And TR.T not in ('CK1') And TR.Dir<0 
        Group By TT,N,Dir,B,D,T, WSHIFT,E,i11,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
        Union All 
        Select TT,Dir,N,B,T, WSHIFT,SrcID,NULL,i11 as remark,E,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
        Sum(0) As TVAT, 
        Sum(TR.Amt)*-2 As THHOA, 
        Sum(0) As TTIEN, 
        Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, 
        TR.D As InvDate, TR.D As DocDate, 
        TR.B As DocNo,1 as extRow,10 As STT 
        From T[=DBYEAR] TR 
        Where TR.E=413 And TR.T not in ('CK1') And TR.Dir<0 
        Group By TT,N,Dir,B,D,T, WSHIFT,E,i11,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6
        ) TR 
        Inner Join( 
            Select I As InvKey,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, 
            Case When i4 Is Null Then 
                Case When T In ('406','416') Then N'Thẻ' 
                When T='411' Or T='IV1' Or T='IV2' Then N'Chuyển khoản' 
                Else N'Tiền mặt' 
                End 
            When i4=1 Then N'Tiền mặt' 
            When i4=2 Then N'Chuyển khoản' 
            When i4=3 Then N'Sec' 
            When i4=4 Then N'Thẻ' 
            When i4=5 Then N'PTT' 
            When i4=6 Then N'TM/CK' 
            When i4=7 Then N'Bù trừ công nợ'
            When i4=9 Then N'Khác' 
            Else N'N/A' 
            End As PAYMETHOD 
            From T[=DBYEAR] Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=[=BATCH]
        )S0 On TR.B=S0.B 
        Left Join (
            Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
            From EINVSeri SN1 
            Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
            Where SN1.einvtype=1 And SN1.POS=[=POS]
        )S1 On TR.TT=S1.TT 
        Left Join (
        Select TR.B , TR.i11 as numberPlate, TR.i16 as CusBankNo, TR.i17 as cusBankName from T[=DBYEAR] TR
        Where TR.ET = 2 and TR.E = 7201 
        ) vehicle on vehicle.B = TR.B 
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join v_P P0 On P0.I=TR.WaterID 
        Left Join MD.UoM On UoM.I=P0.UoM 
        Where TR.T Not In ('D1','D10','CK1') 
        Group By TR.N, TR.B, TR.InvDate, InvKey, TR.T, TR.WSHIFT, C0.I, S0.i13, C0.N, S0.i16, S0.i15, 
        C0.Address,Round(TR.Price,4), 
        SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.VatPerc,TR.DocDate, Tr.DocNo, 
        S1.INVMaster, PAYMETHOD, S1.Seri, S1.SeriOp, S1.INVType, Email, C0.NATIONALITY, 
        S0.Remarks,E,TR.remark,extRow,STT , numberPlate, vehicle.CusBankNo, vehicle.cusBankName
        Union All 
        Select InvKey, TR.N, TR.B, TR.T, TR.WSHIFT, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
        Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, P0.N As PName, '' As PUnit, 0 As Qty, 0 As Price, 
        TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
        TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
        S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks,NULL as extRow,1, 0 As rowType , numberPlate, vehicle.CusBankNo, vehicle.cusBankName
        From T[=DBYEAR] TR 
        Inner Join( 
            Select I As InvKey,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, 
            Case When i4 Is Null Then 
                Case When T In ('406','416') Then N'Thẻ' 
                When T='411' Or T='IV1' Or T='IV2' Then N'Chuyển khoản' 
                Else N'Tiền mặt' 
                End 
            When i4=1 Then N'Tiền mặt' 
            When i4=2 Then N'Chuyển khoản' 
            When i4=3 Then N'Sec' 
            When i4=4 Then N'Thẻ' 
            When i4=5 Then N'PTT' 
            When i4=6 Then N'TM/CK' 
            When i4=7 Then N'Bù trừ công nợ'
            When i4=9 Then N'Khác' 
            Else N'N/A' 
            End As PAYMETHOD 
            From T[=DBYEAR] Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=[=BATCH]
        )S0 On TR.B=S0.B 
        Left Join (
            Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
            From EINVSeri SN1 
            Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
            Where SN1.einvtype=1 And SN1.POS=[=POS]
        )S1 On TR.TT=S1.TT 
        Left Join (
        Select TR.B , TR.i11 as numberPlate, TR.i16 as CusBankNo, TR.i17 as cusBankName from T[=DBYEAR] TR
        Where TR.ET = 2 and TR.E = 7201 
        ) vehicle on vehicle.B = TR.B 
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join BOS.AY P0 On P0.C=TR.WaterClass 
        Where TR.ET=1 And TR.Dir>0 And TR.T In ('D1','D10') 
        Union All 
        Select InvKey,TR.N,TR.B, TR.T, TR.WSHIFT, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
        Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, i11 As PName, '' As PUnit, 0 As Qty, 0 As Price, 
        TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
        TR.Dispamt As TTIEN, Case When TR.i3=-1 Then -1 Else TR.i3*100 End As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
        S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks,NULL as extRow,1, 0 As rowType , numberPlate, vehicle.CusBankNo, vehicle.cusBankName
        From T[=DBYEAR] TR 
        Inner Join( 
            Select I As InvKey,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,Case When i17 is not null Then Cast(i17 As varchar(20)) Else null End SoDT, Remarks, 
            Case When i4 Is Null Then 
                Case When T='406' Then N'Thẻ' 
                When T='411' Or T='IV1' Or T='IV2' Then N'Chuyển khoản' 
                Else N'Tiền mặt' 
                End 
            When i4=1 Then N'Tiền mặt' 
            When i4=2 Then N'Chuyển khoản' 
            When i4=3 Then N'Sec' 
            When i4=4 Then N'Thẻ' 
            When i4=5 Then N'PTT' 
            When i4=6 Then N'TM/CK' 
            When i4=7 Then N'Bù trừ công nợ'
            When i4=9 Then N'Khác' 
            When i4=10 Then N'' 
            Else N'N/A' 
            End As PAYMETHOD 
            From T[=DBYEAR] Where ET=3 And Fin=1 And B=[=BATCH]
        )S0 On TR.B=S0.B 
        Left Join (
            Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
            From EINVSeri SN1 
            Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
            Where SN1.einvtype=1 And SN1.POS=[=POS]
        )S1 On TR.TT=S1.TT 
        Left Join (
        Select TR.B , TR.i11 as numberPlate, TR.i16 as CusBankNo, TR.i17 as cusBankName from T[=DBYEAR] TR
        Where TR.ET = 2 and TR.E = 7201 
        ) vehicle on vehicle.B = TR.B 
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join BOS.AY P0 On P0.C=TR.WaterClass 
        Where TR.ET=1 And TR.Dir<0 And TR.T In ('CK1') 
        Order By STT,B ";

        /// <summary>
        /// COMPANYC is assigned before GetInfoInvoiceService runs because that lookup filters on
        /// COMPANYC, not on the POS it is given. The returned name replaces the VIETTEL default, so
        /// when the lookup finds nothing or fails the name is empty and neither branch of the
        /// switch reads any configuration. Configuration errors do not escape the constructor;
        /// callers have to inspect exception afterwards.
        /// </summary>
        public ServiceEinvZaltalioNXH(string U, string POS, string CC, ADODB.Connection conn, string wsId = null)
        {
            this.U = U; this.POS = POS; this.COMPANYC = CC;
            this.connect = conn;
            // RS is the recordset every configuration reader below reuses; RS1 and RS2 are only
            // bound to the same connection here.
            RS = new ADODB.Recordset(); RS.ActiveConnection = conn;
            RS1 = new ADODB.Recordset();
            RS2 = new ADODB.Recordset();
            RS1.ActiveConnection = conn; RS2.ActiveConnection = conn;
            listMetadataAddon = new List<Metadata>();
            // COMPANY is later used as the company code in readConfigEINV and as the [=COMPANY]
            // value in metadata add-ons.
            COMPANY = getCompanyIdByPosId(POS, RS);
            EINVService = GetInfoInvoiceService(POS);
            WShiftId = wsId;
            // Only the exact values VIETTEL, PIACOM and VNPT load anything; any other provider
            // name leaves endpoints, credentials and the VNPT service unset.
            switch (EINVService)
            {
                case "VIETTEL":
                case "PIACOM":
                    readConfigEINV();
                    break;
                case "VNPT":
                    // The VNPT service is built before readConfigVNPT_MTT, and that read only
                    // fills listTransactionTypeMTT.
                    Services = new BRITENIX.Tools.VNPT.EInvoiceService(U,POS, COMPANY, WShiftId, conn, sbLog);
                    readConfigVNPT_MTT();
                    break;
            }
            Console.WriteLine("done ");
        }
        /// <summary>
        /// Only drops the RS reference; no recordset and not the connection is closed here.
        /// </summary>
        ~ServiceEinvZaltalioNXH()
        {
            RS = null;
        }

        #region Hàm lấy thông tin nha cung cap dich vu HDDT
        /// <summary>
        /// Looks up the EINVTYPE parameter in MD.Sysparams under the company code COMPANYC and
        /// returns its sysvalue. It returns an empty string when there is no row, the value is
        /// DBNull, or the query fails, in which case the message is kept in exception. The local
        /// variable shadows the field, so only the caller's assignment changes the provider name.
        /// </summary>
        public string GetInfoInvoiceService(string POS)
        {
            string EINVService = "";
            try
            {
                // Apostrophes in the company code are doubled so the quoted literal stays intact,
                // and UPPER(C) makes the match ignore the stored code's case.
                string strSql = "Select sysvalue From MD.Sysparams Where paramClass = '" + (COMPANYC ?? "").Replace("'", "''") + "' And UPPER(C)= 'EINVTYPE'";
                RS.Open(strSql);
                if (!RS.EOF)
                    EINVService = RS.Fields["sysvalue"].Value is DBNull ? "" : RS.Fields["sysvalue"].Value?.ToString() ?? "";
                // RS is closed as soon as it is read because ADO refuses to open a recordset that
                // is already open and the next reader reuses it; the state check lets the finally
                // block repeat the close without error.
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("lần 1" + ex.Message + " " + ex.StackTrace);
                exception = ex.Message;
            }
            finally
            {
                if (RS.State != (int)ADODB.ObjectStateEnum.adStateClosed) RS.Close();
            }
            return EINVService;
        }
        #endregion
        /// <summary>
        /// Reads, in this order, the POS row, the company row, credentials, endpoint URLs and
        /// metadata from two parameter tables, then timeout and provider from einvinfo, and finally
        /// checks that everything required is present. The order matters: taxCode must be known
        /// before URLs replace [=SIGN], and POS fields must be loaded before metadata tokens are
        /// replaced. Any exception, including the validation throws at the end, stops the remaining
        /// steps and is only stored in exception.
        /// </summary>
        public void readConfigEINV()
        {
            try
            {
                // POS row by id; when no row matches, posC, posName and posAddr keep their earlier
                // values.
                string strSql = "Select * From POS Where I=" + SqlNumber(POS);
                RS.Open(strSql);
                if (!RS.EOF)
                {
                    posC = RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString();
                    posName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    posAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                }
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();

                // The company is matched by its code through COMPANY; only N and Address are kept,
                // and the parent name N9 is not read.
                strSql = "Select C1.*, Coalesce(C2.N,'') As N9 From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I Where C1.C=" + SqlNumber(COMPANY);
                Console.WriteLine(strSql);
                RS.Open(strSql);
                if (!RS.EOF)
                {
                    CompName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value?.ToString() ?? "";
                    CompAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                }
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
                // S1 is the EINVSign row for this POS and S2 the shared row with no POS, both with
                // T null. The full join on the constant TT=1 pairs them, so each Coalesce takes
                // the POS value first and falls back to the shared one: a POS row with VAR2 null
                // gets UserN from the shared row. With several matching rows the loop below keeps
                // the last row.
                strSql = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP " +
                          "From" +
                          "(Select C, N, VAR1, VAR2, VAR3, 1 As TT from " + Schemal + "EINVSign where T is null and pos =" + SqlNumber(POS) + ") S1 " +
                    "Full Join" +
                    "(Select C, N, VAR1, VAR2, VAR3, 1 As TT From " + Schemal + "EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                Console.WriteLine(strSql);
                RS.Open(strSql);
                while (!RS.EOF)
                {
                    user = RS.Fields["UserN"].Value.ToString();
                    // UserP is stored encrypted and is decrypted with TBTDecrypt before use; the
                    // Coalesce to '' keeps these fields from being DBNull.
                    password = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                    taxCode = RS.Fields["C"].Value.ToString();
                    RS.MoveNext();
                }

                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
                // First pass over class-79 parameters in MD.sysparams; each URL gets [=SIGN]
                // replaced by the tax code read above.
                strSql = "Select C,sysvalue From MD.sysparams where paramClass=79";
                RS.Open(strSql);
                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "viettel_v2_getToken":
                            endPointToken = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_create":
                            endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_cancel":
                            endPointCancel = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_representationFile":
                            endPointRepresentationFile = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_getListInvoiceDataControl":
                            endPointGetListInvoiceDataControl = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_searchInvoiceByTransactionUuid":
                            searchInvoiceByTransactionUuid = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                    }
                    RS.MoveNext();
                }

                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();

                // Second pass over the unqualified sysparams table; any key found here overwrites
                // the first pass, and only this pass handles the service version and metadata
                // keys.
                strSql = "Select C,sysvalue From sysparams where paramClass=79";
                RS.Open(strSql);

                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "viettel_v2_getToken":
                            endPointToken = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_create":
                            endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_cancel":
                            endPointCancel = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_representationFile":
                            endPointRepresentationFile = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_getListInvoiceDataControl":
                            endPointGetListInvoiceDataControl = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_searchInvoiceByTransactionUuid":
                            searchInvoiceByTransactionUuid = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", taxCode);
                            break;
                        case "viettel_serviceVersion":
                            string serviceVersionStr = RS.Fields["sysvalue"].Value.ToString();

                            // The trimmed value must be exactly 2; anything else leaves
                            // serviceVersion unchanged.
                            if (serviceVersionStr.Trim() == "2")
                                serviceVersion = VIETTEL_SERVICE_VERSION.V2;
                            break;
                        default:
                            // Any key starting with viettel_meta_, in any case, is a metadata
                            // add-on; an empty value is skipped.
                            if (RS.Fields["C"].Value.ToString().StartsWith("viettel_meta_", StringComparison.CurrentCultureIgnoreCase))
                            {
                                string lstr = RS.Fields["sysvalue"].Value.ToString();
                                if (!string.IsNullOrEmpty(lstr))
                                {
                                    // The stored value is decompressed by AyDeCompress, its
                                    // COMPANY and POS tokens are filled from fields loaded
                                    // earlier, and the JSON is deserialized into a Metadata object
                                    // appended to listMetadataAddon.
                                    try
                                    {
                                        //Decode
                                        lstr = BosBase.BUtils.AyDeCompress(ref lstr).Replace("[=COMPANY]", COMPANY)
                                            .Replace("[=POSNAME]", posName)
                                            .Replace("[=POSADDR]", posAddr)
                                            .Replace("[=POSCODE]", posC)
                                            .Replace("[=POSID]", POS);

                                        if (!string.IsNullOrEmpty(lstr))
                                        {
                                            Metadata addon = JsonConvert.DeserializeObject<Metadata>(lstr);
                                            listMetadataAddon.Add(addon);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Rethrown with only the message, so the original
                                        // exception type and stack trace are lost; the outer catch
                                        // then records it and the remaining parameter rows are not
                                        // read.
                                        throw new Exception(ex.Message);
                                    }
                                }
                            }
                            break;
                    }
                    RS.MoveNext();
                }
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();

                // einvinfo supplies the timeout and may rename the provider; a non-numeric
                // einv_timeout makes int.Parse throw, and the outer catch then skips every
                // validation below.
                RS.Open("Select C, N From einvinfo ");

                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "einv_timeout":
                            timeOut = int.Parse(RS.Fields["N"].Value.ToString());
                            break;
                        case "einv_service":
                            EINVService = RS.Fields["N"].Value.ToString();
                            break;
                    }
                    RS.MoveNext();
                }
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();

                // Throws when user or password is null or empty, or when taxCode is null or empty;
                // the message names the store from posName.
                if (!(user != null && user != "" && password != null && password != "" && taxCode != null) || taxCode == "")
                {
                    throw new Exception("Chưa khai báo chữ ký số cho cửa hàng " + posName);
                }

                // The token URL is required only for version V2.
                if (serviceVersion == VIETTEL_SERVICE_VERSION.V2 && (endPointToken == null || endPointToken == ""))
                {
                    throw new Exception("Chưa khai báo url lấy Token!");
                }

                // Each remaining URL is checked in turn; the first one that is null or empty
                // throws, and the later checks do not run.
                if (endPointPublish == null || endPointPublish == "")
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }

                if (endPointCancel == null || endPointCancel == "")
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }
                if (endPointGetListInvoiceDataControl == null || endPointGetListInvoiceDataControl == "")
                {
                    throw new Exception("Chưa khai báo url endPointGetListInvoiceDataControl!");
                }
                if (searchInvoiceByTransactionUuid == null || searchInvoiceByTransactionUuid == "")
                {
                    throw new Exception("Chưa khai báo url searchInvoiceByTransactionUuid!");
                }
                if (endPointRepresentationFile == null || endPointRepresentationFile == "")
                {
                    throw new Exception("Chưa khai báo url endPointRepresentationFile!");
                }
            }
            catch (Exception ex)
            {
                // Errors are printed and kept in exception but not rethrown, so the constructor
                // still completes.
                Console.WriteLine("lần 1" + ex.Message + " " + ex.StackTrace);
                exception = ex.Message;
            }
            finally
            {
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
            }
        }

        /// <summary>
        /// Scans the class-79 rows of sysparams and keeps the sysvalue of VNPT_TT_MTT in
        /// listTransactionTypeMTT; with duplicate keys the last row wins, and with none the field
        /// keeps its previous value. Failures are printed and stored in exception.
        /// </summary>
        public void readConfigVNPT_MTT()
        {
            try
            {
                string strSql = "Select C,sysvalue From sysparams where paramClass=79";
                RS.Open(strSql);

                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {

                        case "VNPT_TT_MTT":
                            listTransactionTypeMTT = RS.Fields["sysvalue"].Value.ToString();
                            break;
                    }
                    RS.MoveNext();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("lấy config máy tính tiền lỗi:" + ex.Message + " " + ex.StackTrace);
                exception = ex.Message;
            }
            finally
            {
                // No close happens inside the try here, so this finally is where RS is released
                // for the next reader.
                if (RS.State != (int)ObjectStateEnum.adStateClosed) RS.Close();
            }
        }

    }
}
