/*
 * Turns sales documents read through ADODB into electronic-invoice requests, posts them to an
 * external e-invoice service over HTTP, and writes the outcome back into the transaction tables
 * and EINVLog. The constructor resolves the company and the configured service type, then loads
 * credentials, endpoint URLs and metadata for the 'VIETTEL'/'PIACOM' branch, or builds a separate
 * service object for 'VNPT'. Creation fills placeholders such as [=DBYEAR], [=B] and [=POS] in a
 * stored or built-in SQL text, groups the returned rows by RefKey into invoice objects, and posts
 * the first one. It then stores U4, series, number and reservation code on the document row. All
 * methods share the RS, RS1 and RS2 recordsets on one connection, so calls on one instance must
 * not overlap, and results come back as "||" or "|" delimited strings whose field positions
 * callers index directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BOSL;
using System.Globalization;
using SInvoice.Model;
using ADODB;
using SInvoice.Utilities;
using BRITENIX;
using System.Web;
using Strings = Microsoft.VisualBasic.Strings;
using Conversion = Microsoft.VisualBasic.Conversion;
using Conversions = Microsoft.VisualBasic.CompilerServices.Conversions;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;

namespace SInvoice
{
    /// <summary>
    /// One instance is bound to one POS, one user id and one connection. The configuration read in
    /// the constructor governs every later call, including any failure message kept in exception.
    /// </summary>
    public class ServiceEinvZaltalioTNNQ
    {

        /// <summary>
        /// Tax code of the signing account, taken from column C of the chosen EINVSign row. It
        /// replaces the [=SIGN] marker in every endpoint URL and is sent as supplierTaxCode, so it
        /// must be loaded before the endpoint rows are read.
        /// </summary>
        public string taxCode;
        /// <summary>
        /// Login name from EINVSign VAR2 (alias UserN). Depending on serviceVersion, it is sent
        /// inside the token request body or inside the Base64 basic header.
        /// </summary>
        public string user;
        /// <summary>
        /// Holds the value after BosBase.BUtils.TBTDecrypt, i.e. the form sent to the service
        /// rather than the stored VAR3 text.
        /// </summary>
        public string password;
        /// <summary>
        /// URL of the token call. It is required only when serviceVersion is V2, which the checks
        /// at the end of readConfigEINV enforce.
        /// </summary>
        public string endPointToken;
        /// <summary>
        /// URL that both invoice builders post the invoice JSON to.
        /// </summary>
        public string endPointPublish;
        /// <summary>
        /// URL that CancelInvoiceLogUseID posts its form-encoded cancel body to.
        /// </summary>
        public string endPointCancel;
        /// <summary>
        /// URL used by RepresentationFileLog to fetch the PDF rendering of an invoice.
        /// </summary>
        public string endPointRepresentationFile;
        /// <summary>
        /// URL that asks the service whether an invoice exists for a zero-padded transaction id. It
        /// drives the create-or-update choice in CreateInvoiceSQLUseIDLog and the whole cancel
        /// flow.
        /// </summary>
        public string searchInvoiceByTransactionUuid;
        /// <summary>
        /// URL shared by the three list-query methods; its replies are read as ResponseGetListData.
        /// </summary>
        public string endPointGetListInvoiceDataControl;
        /// <summary>
        /// POS code, name and address from the POS table. They fill [=POSCODE], [=POSNAME] and
        /// [=POSADDR] in metadata add-ons, and posName also appears in the missing-signature
        /// message.
        /// </summary>
        public string posC;
        public string posName;
        public string posAddr;
        /// <summary>
        /// Company name and address read by readConfigEINV. They stay null when no company row
        /// matches COMPANY.
        /// </summary>
        public string CompName;
        public string CompAddr;
        public string CompParent;
        /// <summary>
        /// User id given to the constructor. It is written as SysU in every EINVLog row and passed
        /// to the transaction step of createTT_EinvTNNQ.
        /// </summary>
        public string U;
        /// <summary>
        /// POS id as text. It is concatenated straight into many SQL strings and replaces [=POS] in
        /// the templates, so it has to be numeric.
        /// </summary>
        public string POS;
        /// <summary>
        /// Company id found by getCompanyIdByPosId; empty when the POS maps to no company. It is
        /// written as cc in the EINVLog rows of the builders and of the cancel flow.
        /// </summary>
        public string COMPANY;
        /// <summary>
        /// Company code passed in by the caller. It selects the Sysparams paramClass for the
        /// service type and is the cc value in the code-29 error rows of CreateInvoice and
        /// CreateInvoiceTNNQ.
        /// </summary>
        public string COMPANYC;

        /// <summary>
        /// Main recordset, shared by almost every method. Because one Recordset cannot be opened
        /// twice, each method checks State before opening and closes it in finally, and a method
        /// that leaves it open makes the next Open on this instance fail.
        /// </summary>
        Recordset RS;
        /// <summary>
        /// Second recordset, used only for the pump-log query while RS is still positioned on the
        /// invoice rows.
        /// </summary>
        Recordset RS1;
        /// <summary>
        /// Third recordset, used where RS must stay free: the document lookup in
        /// CreateInvoiceSQLUseIDLog, whose inner builder opens RS itself, and the pattern lookup
        /// during a PIACOM cancel.
        /// </summary>
        Recordset RS2;
        /// <summary>
        /// Connection that all three recordsets are bound to. It is supplied and owned by the
        /// caller.
        /// </summary>
        Connection connect;
        /// <summary>
        /// Message of the last configuration failure. CreateInvoiceSQLUseID, CreateInvoice and
        /// CreateInvoiceTNNQ refuse to post while it is non-empty, so a failed load in the
        /// constructor blocks every creation on this instance.
        /// </summary>
        string exception;
        /// <summary>
        /// Metadata entries built from the viettel_meta_ parameters and attached as-is to every V2
        /// invoice. readConfigEINV only appends to it, so a second call adds the same entries
        /// again.
        /// </summary>
        List<Model.Metadata> listMetadataAddon;

        /// <summary>
        /// Created only when the service type is 'VNPT', and null otherwise. Only the VNPT branch
        /// of createTT_EinvTNNQ calls it.
        /// </summary>
        BRITENIX.Tools.VNPT.EInvoiceServiceTNNQ Services;
        /// <summary>
        /// Shift id given to the constructor and forwarded to the VNPT service object.
        /// </summary>
        public string WShiftId;
        /// <summary>
        /// Text of the VNPT_TT_MTT parameter. In createTT_EinvTNNQ, a transaction type contained in
        /// this text goes to CreateInvoiceMTT; when the text is null or empty, every type goes to
        /// CreateInvoice.
        /// </summary>
        public string listTransactionTypeMTT;
        /// <summary>
        /// Per-line invoice query for one batch. S0 is the ET=3 header and turns i4 (or, when i4 is
        /// null, the type T) into payment text; S1 adds vehicle and phone; PriGrp and PriGrp1 give
        /// the pricing group. PVAT is -1 for group '90' with zero i3, 0 for group '91', and i3*100
        /// otherwise, so i3 = 0.1 gives 10. PVATAmount is Round((i1+i4)*i3*Dispamt/i7), e.g.
        /// 20000*0.1*200000/20000 = 20000, and PTotal is Dispamt minus that.
        /// </summary>
        const string SqlEInv = "Select InvKey, TR.B, TR.T, TR.WShift, C0.I As CusCode, C0.EinvCustCode, C1.I As MDCusCode, Coalesce(S0.i13, C0.N, '') As CusName, Coalesce(S0.i16, '') As Buyer, S1.VehicleNo, Coalesce(S0.i15, C0.Address) As CusAddr, Coalesce(S1.SoDT, C0.tel, '') As CusPhone, Coalesce(S0.i14, C0.TaxCode) As CusTaxCode, P0.C As PCode, P0.N As PName, UoM.N As PUnit, Sum(TR.i6) As PQty, (TR.i1+TR.i4) As PPrice, Sum(Round((TR.i1+TR.i4)*TR.i3*TR.Dispamt/TR.i7, 0)) As PVATAmount, Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*TR.Dispamt/TR.i7, 0)) As PTotal, Sum(TR.Dispamt) As PAmount, Case When (PriGrp.C='90' And TR.i3=0) Or (PriGrp1.C='90' And TR.i3=0) Then -1 Else Case When PriGrp.C='91' Then 0 Else TR.i3*100 End End As PVAT, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PayMethod, Coalesce(Email, C0.Nationality, '') As Email, S0.Remarks, 1 As STT, 0 As isSum, 1 As PType, TR.N From T[=DBYEAR] TR Inner Join("
                                                + " Select I As InvKey, B, i2 As InvDate, i13, i14, i15, i16, i17 As Email, Remarks, "
                                                                + " Case When i4 Is Null Then "
                                                                        + @" Case When T='406' Then N'Thẻ' "
                                                                        + @"When T='411' Then N'TM/CK' "
                                                                        + @"When T='416' Then N'TM/CK/Thẻ' "
                                                                        + @"When T='IV1' Or T='IV2' Then N'Chuyển khoản' "
                                                                        + @"Else N'Tiền mặt' "
                                                                        + @"End "
                                                                + @"When i4=1 Then N'Tiền mặt' "
                                                                + @"When i4=2 Then N'Chuyển khoản' "
                                                                + @"When i4=3 Then N'Sec' "
                                                                + @"When i4=4 Then N'Thẻ' "
                                                                + @"When i4=5 Then N'PTT' "
                                                                + @"When i4=6 Then N'TM/CK/Thẻ' "
                                                                + @"When i4=7 Then N'Bù trừ công nợ' "
                                                                + @"When i4=9 Then N'Khác' "
                                                                + @"Else N'N/A' "
                                                        + @"End As PayMethod "
                                                + @"From T[=DBYEAR] Where ET=3 And COALESCE(U4,-9)<>22 And ((T <> 'KM01' And Fin=1) Or 1=1) And B=[=B] "
                                            + ")S0 On TR.B=S0.B "
                                            + "Left Join( "
                                                + @"Select B, i11 As VehicleNo, Cast(i16 As Varchar(20)) As SoDT "
                                                + @"From T[=DBYEAR] Where E=7201 And B = [=B] "
                                            + @")S1 On TR.B = S1.B "
                                            + "Left Join Customer C0 On C0.I=TR.SrcID Left Join MD.Customer C1 On C1.I=TR.SrcID "
                                            + "Left Join v_P P0 On P0.I=TR.WaterID Left Join MD.UoM On UoM.I=P0.UoM "
                                            + "Left Join ( " +
                                                "Select Distinct TR.B, Case When PricingGroup.C Not In ('90', '91') Then '-1' Else PricingGroup.C End As C " +
                                                "From T[=DBYEAR] TR " +
                                                "Inner Join TPrice On TR.I8=TPrice.I " +
                                                "Inner Join MD.PricingGroup On TPrice.srcID=PricingGroup.I " +
                                                @"Where TR.ET=1 And TR.Fin=1 And TR.B=[=B] " +
                                                "Group By TR.B, PricingGroup.C "
                                            + ") PriGrp On TR.B=PriGrp.B "
                                            + "Left Join ( " +
                                                "Select Distinct TR.B, Case When Customer.PRICINGGRP<>90 Then '-1' Else '90' End As C " +
                                                "From T[=DBYEAR] TR " +
                                                "Inner Join Customer On TR.SRCID=Customer.I " +
                                                @"Where TR.ET=1 And TR.B=[=B] " +
                                                "Group By TR.B, Customer.PRICINGGRP " +
                                            ") PriGrp1 On TR.B=PriGrp1.B " +
                                            @"Where TR.ET=1 And TR.Dir>0 And TR.T Not In ('D1', 'D10', 'CK1') " +
                                            "Group By TR.B, PriGrp.C, PriGrp1.C, TR.D, InvKey, TR.T, TR.WShift, C0.I, C0.EinvCustCode, C1.I, S0.i13, C0.N, S0.i16, S1.VehicleNo, S0.i15, C0.Address, SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.i1+TR.i4, TR.i3, PayMethod, Email, C0.Nationality, S0.Remarks, TR.N " +
                                            "Order By STT, B";

        /// <summary>
        /// Default creation query, used when MD.RptTemps holds no template for the type. The
        /// builders read its columns by name (RefKey, InvID, DocNo, PCode, PName, PUnit, PQty,
        /// PPrice, PVat, PAmount, PTotal, VatPerc, DocDate, PAYMETHOD, CusEmail, SOHD, NGAYHD), so
        /// any stored template must expose the same names. The inner union takes ET=1 lines,
        /// E='611' lines and negative E=413 lines; further unions add D1/D10 and CK1 rows with zero
        /// quantity. Ordering by InvID keeps each invoice's rows adjacent, which the grouping loop
        /// needs.
        /// </summary>
        const string SqlEInvCreat = "Select InvID, TR.N, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, P0.C As PCode, " +
                                        "Case when E=413 then remark else P0.N end As PName" +
                                        ", UoM.N As PUnit, Sum(TR.Qty) As PQty, Round(TR.Price,4) As PPrice, Sum(TR.Dir*TR.Tvat) As PVat, Sum(TR.Dir*TR.THHOA) As PAmount, Sum(TR.Dir*TR.TTIEN) As PTotal, " +
                                        "TR.VatPerc As VatPerc, TR.InvDate As InvDate, TR.DocDate As DocDate, TR.B As DocNo, " +
                                        "PAYMETHOD, S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As CusEmail, S0.BankName, S0.BankAcct, S0.Remarks, '' As SOHD, '' As NGAYHD From ( " +
                                            "Select TT,Dir,N,B,T,E,NULL as remark,SrcID,WaterID,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, Sum(TR.Dispamt) As TTIEN, Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, TR.D As InvDate, TR.D As DocDate, " +
                                            " TR.B As DocNo " +
                                            " From T[=DBYEAR] TR " +
                                            "Where TR.ET=1 And TR.Dir>0 " +
                            "Group By TT,N,Dir,B,D,E,T,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 " +
                            "Union All " +
                            "Select TT,Dir,N,B,T,E,NULL as remark,SrcID,WaterID,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, Sum(TR.Dispamt) As TTIEN, Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, TR.D As InvDate, TR.D As DocDate, " +
                            " TR.B As DocNo " +
                            " From T[=DBYEAR] TR " +
                            "Where TR.E='611' And TR.T Not In ('KM02') And TR.Dir>0 " +
                            "Group By TT,Dir,N,B,D,T,E,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 " +
                            "Union All " +
                            "Select TT,Dir,N,B,T,E,i11 as remark,SrcID,NULL,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, Sum(TR.DispAmt-TR.amt) As TVAT, Sum(TR.Amt) As THHOA, Sum(TR.Dispamt) As TTIEN, Case When TR.T In ('411','IV1') And TR.i3=0 Then 0 Else TR.i3*100 End As VatPerc, TR.D As InvDate, TR.D As DocDate, " +
                            " TR.B As DocNo " +
                            " From T[=DBYEAR] TR " +
                            "Where TR.E=413 And TR.Dir<0 and TR.T not in ('CK1') " +
                            "Group By TT,Dir,N,B,D,E,i11,T,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 " +
                            ") TR Inner Join( " +
                                        "Select Distinct TR.I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email, null SoDT, Remarks, TAX_CODES.BankName, TAX_CODES.BankAcct, "
                                                + " Case When i4 Is Null Then "
                                                        + @"Case When T In ('406','416') Then N'THE' "
                                                                + @"When T='411' Or T='IV1' Or T='IV2' Then N'CK' "
                                                                + @"Else N'TM/CK' "
                                                                + @"End "
                                                        + @"When i4=1 Then N'TM' "
                                                        + @"When i4=2 Then N'CK' "
                                                        + @"When i4=3 Then N'PHIEU' "
                                                        + @"When i4=4 Then N'THE' "
                                                        + @"When i4=5 Then N'PTT' "
                                                        + @"When i4=6 Then N'TM/CK' "
                                                        + @"When i4=7 Then N'Bù trừ công nợ' "
                                                        + @"When i4=9 Then N'KHAC' "
                                                        + @"Else N'N/A' "
                                                + @"End As PAYMETHOD "
                                                + @"From T[=DBYEAR] TR Left Join TAX_CODES on TAX_CODES.C=I18 Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=[=B]"
                                    + ")S0 On TR.B=S0.B "
                                    + "Left Join (" +
                                        "Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp " +
                                        "From EINVSeri SN1 " +
                                            "Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N " +
                                            "Where SN1.einvtype=1 And SN1.POS=[=POS] "
                                            + ")S1 On TR.TT=S1.TT "
                                            + "Left Join Customer C0 On C0.I=TR.SrcID "
                                            + "Left Join v_P P0 On P0.I=TR.WaterID "
                                            + "Left Join MD.UoM On UoM.I=P0.UoM "
                                            + "Where TR.T Not In ('D1','D10') " +
                                            "Group By TR.N, TR.B, TR.InvDate, InvID, TR.T, C0.I, S0.i13, C0.N, S0.i16, S0.i15, C0.Address,Round(TR.Price,4), " +
                                            "SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.VatPerc,TR.DocDate, Tr.DocNo, S1.INVMaster, PAYMETHOD, " +
                                            "S1.Seri, S1.SeriOp, S1.INVType, Email, S0.BankName, S0.BankAcct, C0.NATIONALITY, S0.Remarks,E,remark " +
                                            "Union All " +
                                            "Select InvID, TR.N, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, P0.C As PCode, P0.N As PName, '' As PUnit, " +
                                            "0 As Qty, 0 As Price, TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, " +
                                            "PAYMETHOD, S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, '' BankName, '' BankAcct, S0.Remarks, '' As SOHD, '' As NGAYHD From T[=DBYEAR] TR Inner Join( " +
                                            " Select I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, "
                                                + " Case When i4 Is Null Then "
                                                        + @"Case When T In ('406','416') Then N'THE' "
                                                                + @"When T='411' Or T='IV1' Or T='IV2' Then N'CK' "
                                                                + @"Else N'TM/CK' "
                                                                + @"End "
                                                        + @"When i4=1 Then N'TM' "
                                                        + @"When i4=2 Then N'CK' "
                                                        + @"When i4=3 Then N'PHIEU' "
                                                        + @"When i4=4 Then N'THE' "
                                                        + @"When i4=5 Then N'PTT' "
                                                        + @"When i4=6 Then N'TM/CK' "
                                                        + @"When i4=7 Then N'Bù trừ công nợ' "
                                                        + @"When i4=9 Then N'KHAC' "
                                                        + @"Else N'N/A' "
                                                + @"End As PAYMETHOD "
                                                + @"From T[=DBYEAR] Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=[=B]"
                                    + ")S0 On TR.B=S0.B "
                                        + "Left Join (" +
                                            "Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp " +
                                            "From EINVSeri SN1 " +
                                                "Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N " +
                                                "Where SN1.einvtype=1 And SN1.POS=[=POS] "
                                                + ")S1 On TR.TT=S1.TT "
                                                + "Left Join Customer C0 On C0.I=TR.SrcID "
                                                + "Left Join BOS.AY P0 On P0.C=TR.WaterClass " +
                                                "Where TR.ET=1 And TR.Dir>0 And TR.T In ('D1','D10') " +
                                                "Union All " +
                                                "Select InvID, TR.N, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, P0.C As PCode, Coalesce(TR.i11, P0.N) As PName, '' As PUnit, " +
                                            @"0 As Qty, 0 As Price, TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, " +
                                            "PAYMETHOD, S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, '' BankName, '' BankAcct, S0.Remarks, '' As SOHD, '' As NGAYHD From T[=DBYEAR] TR Inner Join( " +
                                            " Select I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, "
                                                + " Case When i4 Is Null Then "
                                                        + @"Case When T In ('406','416') Then N'THE' "
                                                                + @"When T='411' Or T='IV1' Or T='IV2' Then N'CK' "
                                                                + @"Else N'TM/CK' "
                                                                + @"End "
                                                        + @"When i4=1 Then N'TM' "
                                                        + @"When i4=2 Then N'CK' "
                                                        + @"When i4=3 Then N'PHIEU' "
                                                        + @"When i4=4 Then N'THE' "
                                                        + @"When i4=5 Then N'PTT' "
                                                        + @"When i4=6 Then N'TM/CK' "
                                                        + @"When i4=7 Then N'Bù trừ công nợ' "
                                                        + @"When i4=9 Then N'KHAC' "
                                                        + @"Else N'N/A' "
                                                + @"End As PAYMETHOD "
                                                + @"From T[=DBYEAR] TR Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B=[=B]"
                                    + ")S0 On TR.B=S0.B "
                                        + "Left Join (" +
                                            "Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp " +
                                            "From EINVSeri SN1 " +
                                                "Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N " +
                                                "Where SN1.einvtype=1 And SN1.POS=[=POS] "
                                                + ")S1 On TR.TT=S1.TT "
                                                + "Left Join Customer C0 On C0.I=TR.SrcID "
                                                + "Left Join BOS.AY P0 On P0.C=TR.WaterClass " +
                                                "Where TR.ET=1 And TR.Dir<0 And TR.T In ('CK1') " +
                                                "Order By InvID";

        /// <summary>
        /// Query for the 'VNPT' branch, filled with [=DBYEAR], [=BATCH] and [=POS] in
        /// createTT_EinvTNNQ. It mirrors SqlEInvCreat and adds WSHIFT, extRow, STT and rowType:
        /// item lines get STT 1 and E=413 discount lines get STT 10. Each discount group gets a
        /// second row with extRow 1, zero VAT and total, and THHOA = Sum(Amt)*-2, so an Amt sum of
        /// -5000 gives 10000. Order By STT,B puts discount rows after item rows.
        /// </summary>
        const string sql2VNPT = @"
        Select InvKey,TR.N, TR.B, TR.T, TR.WSHIFT, C0.I As CusCode,Coalesce(S0.i13,C0.N,'') As CusName, 
        Coalesce(S0.i16,'') As Buyer, Coalesce(S0.i15,C0.Address) As CusAddr, 
        Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, Case when E=413 then remark else P0.N end As PName, UoM.N As PUnit, 
        Sum(Qty) As Qty,Round(Price,4) As Price,Sum(Tr.Dir*Tvat) As TVAT,Sum(THHOA)As THHOA, 
        Sum(TR.Dir*TR.TTIEN) As TTIEN,VatPerc,TR.InvDate,DocDate,TR.DocNo, 
        PAYMETHOD, S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, 
        coalesce(Email,C0.NATIONALITY,'') As email,S0.Remarks,extRow As extRow,STT, 0 As rowType 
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
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join v_P P0 On P0.I=TR.WaterID 
        Left Join MD.UoM On UoM.I=P0.UoM 
        Where TR.T Not In ('D1','D10','CK1') 
        Group By TR.N, TR.B, TR.InvDate, InvKey, TR.T, TR.WSHIFT, C0.I, S0.i13, C0.N, S0.i16, S0.i15, 
        C0.Address,Round(TR.Price,4), 
        SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.VatPerc,TR.DocDate, Tr.DocNo, 
        S1.INVMaster, PAYMETHOD, S1.Seri, S1.SeriOp, S1.INVType, Email, C0.NATIONALITY, 
        S0.Remarks,E,TR.remark,extRow,STT 
        Union All 
        Select InvKey, TR.N, TR.B, TR.T, TR.WSHIFT, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
        Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, P0.N As PName, '' As PUnit, 0 As Qty, 0 As Price, 
        TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
        TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
        S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks,NULL as extRow,1, 0 As rowType 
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
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join BOS.AY P0 On P0.C=TR.WaterClass 
        Where TR.ET=1 And TR.Dir>0 And TR.T In ('D1','D10') 
        Union All 
        Select InvKey,TR.N,TR.B, TR.T, TR.WSHIFT, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
        Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(SoDT,C0.tel,'') As CusPhone, Coalesce(S0.i14,'') As CusTaxCode, 
        P0.C As PCode, i11 As PName, '' As PUnit, 0 As Qty, 0 As Price, 
        TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
        TR.Dispamt As TTIEN, Case When TR.i3=-1 Then -1 Else TR.i3*100 End As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
        S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks,NULL as extRow,1, 0 As rowType 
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
        Left Join Customer C0 On C0.I=TR.SrcID 
        Left Join BOS.AY P0 On P0.C=TR.WaterClass 
        Where TR.ET=1 And TR.Dir<0 And TR.T In ('CK1') 
        Order By STT,B ";

        /// <summary>
        /// Picks pattern and series for a POS and transaction-type code. SR joins active series
        /// groups (Status=0) to their main, extra and backup series, taking the later of the two
        /// effective dates. MD keeps, per POS and TT, the latest such date not after the D of batch
        /// [=B] in T2011. Top 1 then returns the row for the TT whose code equals [=TT]. A batch
        /// dated before every effective date yields no row.
        /// </summary>
        const string SQLSERI_TNNQ = "With                                                                                                               SR As (                                                                                                                Select IM.N As Pattern, IM.C As Seri, IM.I As SeriId,                                                              ExtIM.N As ExtPattern, ExtIM.C As ExtSeri, ExtIM.I As ExtSeriId,                                                   BkpIM.N As BkpPattern, BkpIM.C As BkpSeri, BkpIM.I As BkpSeriId,                                                   ES.POS, ES.TT, ESG.I As SeriGrpId,                                                                                 Case When ES.EffDate IS NOT NULL And ES.EffDate > ESM.EffDate Then ES.EffDate Else ESM.EffDate End As EffDate      From EInvSeriMaster ESM                                                                                        \tInner Join InvMaster IM On ESM.Seri=IM.I                                                                            Left Join InvMaster ExtIM On ESM.ExtSeri=ExtIM.I                                                                   Left Join InvMaster BkpIM On ESM.BkpSeri=BkpIM.I                                                                   Inner Join EInvSeriGrp ESG On ESG.I=ESM.SeriGrp                                                                    Inner Join EInvSeri_Remake ES On ESG.I=ES.SeriGrp                                                                  Where ESG.Status=0 And ES.POS= [=POS]                                                                          ),                                                                                                                 MD As (                                                                                                            \tSelect POS, TT, Max(EffDate) As EffDate                                                                         \tFrom SR                                                                                                         \tWhere EffDate <= (Select Distinct D From T2011 where B=[=B])                                                    \tGroup By POS, TT                                                                                                )                                                                                                                  Select Top 1 Pattern, Seri, SeriId, ExtPattern, ExtSeri, ExtSeriId, BkpPattern, BkpSeri, BkpSeriId, SeriGrpId      From SR                                                                                                            Inner Join MD On SR.POS=MD.POS And SR.TT=MD.TT And SR.EffDate=MD.EffDate                                           Where SR.TT=(select I from BOS.TT where C='[=TT]')                                                                   ";

        /// <summary>
        /// Same selection as SQLSERI_TNNQ, except that both the cut-off date and the TT come from
        /// the batch's ET=3 row. Only [=POS] and [=B] need filling.
        /// </summary>
        const string SQLSERI_TNNQ_B = "With                                                                                                               SR As (                                                                                                                Select IM.N As Pattern, IM.C As Seri, IM.I As SeriId,                                                              ExtIM.N As ExtPattern, ExtIM.C As ExtSeri, ExtIM.I As ExtSeriId,                                                   BkpIM.N As BkpPattern, BkpIM.C As BkpSeri, BkpIM.I As BkpSeriId,                                                   ES.POS, ES.TT, ESG.I As SeriGrpId,                                                                                 Case When ES.EffDate IS NOT NULL And ES.EffDate > ESM.EffDate Then ES.EffDate Else ESM.EffDate End As EffDate      From EInvSeriMaster ESM                                                                                        \tInner Join InvMaster IM On ESM.Seri=IM.I                                                                            Left Join InvMaster ExtIM On ESM.ExtSeri=ExtIM.I                                                                   Left Join InvMaster BkpIM On ESM.BkpSeri=BkpIM.I                                                                   Inner Join EInvSeriGrp ESG On ESG.I=ESM.SeriGrp                                                                    Inner Join EInvSeri_Remake ES On ESG.I=ES.SeriGrp                                                                  Where ESG.Status=0 And ES.POS=[=POS]                                                                           ),                                                                                                                 MD As (                                                                                                            \tSelect POS, TT, Max(EffDate) As EffDate                                                                         \tFrom SR                                                                                                         \tWhere EffDate <= (Select D From T2011 where B=[=B] And ET=3)\t\t\t\t\t\t\t\t                    \tGroup By POS, TT                                                                                                )                                                                                                                  Select Top 1 Pattern, Seri, SeriId, ExtPattern, ExtSeri, ExtSeriId, BkpPattern, BkpSeri, BkpSeriId, SeriGrpId      From SR                                                                                                            Inner Join MD On SR.POS=MD.POS And SR.TT=MD.TT And SR.EffDate=MD.EffDate                                           Where SR.TT=(Select TT From T2011 where B=[=B] And ET=3) ";


        /// <summary>
        /// Timeout handed to every CreateRequest call. A numeric einv_timeout row in einvinfo
        /// replaces it.
        /// </summary>
        private int timeOut = 6000;

        private string einvExseri = "0";

        /// <summary>
        /// Starts as 'VIETTEL', but the constructor overwrites it with the EINVTYPE parameter,
        /// which is "" when absent, so the constructor's switch then loads nothing. readConfigEINV
        /// may overwrite it again from einvinfo; that change only affects the branch
        /// createTT_EinvTNNQ takes later.
        /// </summary>
        private string EINVService = "VIETTEL";

        /// <summary>
        /// Schema prefix put in front of EINVSign in the credential query. The constructor runs
        /// readConfigEINV before a caller can assign this, so a prefix set afterwards only takes
        /// effect on a later explicit call to readConfigEINV.
        /// </summary>
        public string Schemal = "";

        /// <summary>
        /// Chooses authentication and formats. V2 uses a token and epoch-millisecond dates; V1 uses
        /// a basic header, text dates and CheckError's fixed code table. The only version parameter
        /// handled, viettel_serviceVersion = "2", sets V2, which is already the default.
        /// </summary>
        private VIETTEL_SERVICE_VERSION serviceVersion = VIETTEL_SERVICE_VERSION.V2;

        System.Exception exception2 = null;
        /// <summary>
        /// Series and pattern found by CreateInvoice or CreateInvoiceTNNQ. They are public so
        /// createTT_EinvTNNQ can echo them in its OK reply, and a lookup that finds no row leaves
        /// the values from the previous call.
        /// </summary>
        public string SeriAuto = "";
        public string TemplateAuto = "";
        /// <summary>
        /// Decimal places for item quantity in CreateInvoiceViettelLogUseID. Defaults to 2 and is
        /// replaced by a non-blank value from Utils.GetEInvVersionConfig.
        /// </summary>
        private int soThapPhan = 2;
        /// <summary>
        /// Instance log passed to the VNPT service object and to Utils.ViettelDateTimeV2. It is
        /// separate from the StringBuilder each public method receives.
        /// </summary>
        private StringBuilder sbLog = new StringBuilder();

        /// <summary>
        /// The order matters. The recordsets must exist before getCompanyIdByPosId uses RS,
        /// COMPANYC must be set before GetInfoInvoiceService reads it, and WShiftId must be set
        /// before the VNPT service is built. Configuration errors are not thrown; they are kept in
        /// exception and surface on the next creation call.
        /// </summary>
        public ServiceEinvZaltalioTNNQ(string U, string POS, string CC, Connection conn, string wsId = null)
        {
            this.U = U;
            this.POS = POS;
            this.COMPANYC = CC;
            connect = conn;
            // Each recordset is only bound to the connection here; nothing is opened yet.
            RS = new Recordset() { ActiveConnection = conn };
            RS1 = new Recordset() { ActiveConnection = conn };
            RS2 = new Recordset() { ActiveConnection = conn };
            listMetadataAddon = new List<Model.Metadata>();
            // Empty when the first three characters of the POS code match no company code. The
            // later company lookup then finds no row.
            this.COMPANY = getCompanyIdByPosId(this.POS, RS);
            this.EINVService = GetInfoInvoiceService(POS);
            // Assigned after the service type is known and before the VNPT branch hands it to the
            // service object.
            this.WShiftId = wsId;
            // Only 'VIETTEL', 'PIACOM' and 'VNPT' load anything. Any other value, including an
            // empty one, leaves credentials and endpoints null and makes createTT_EinvTNNQ answer
            // with its no-provider error.
            switch (this.EINVService)
            {
                // Both labels share one configuration reader and later one creation path.
                case "VIETTEL":
                case "PIACOM":
                    readConfigEINV();
                    break;
                case "VNPT":
                    // The VNPT object receives user, POS, company id, shift, connection and the
                    // instance log, and handles its own configuration.
                    this.Services = new BRITENIX.Tools.VNPT.EInvoiceServiceTNNQ(this.U, this.POS, this.COMPANY, this.WShiftId, conn, sbLog);
                    // Reads only the list of transaction types that use the MTT creation path.
                    readConfigVNPT_MTT();
                    break;
            }
            Console.WriteLine("done ");
        }

        /// <summary>
        /// Only drops the reference to RS. RS1, RS2 and the connection are left to the caller and
        /// the runtime.
        /// </summary>
        ~ServiceEinvZaltalioTNNQ()
        {
            if (RS != null)
            { RS = null; }
        }

        /// <summary>
        /// Reads the service type for the company code in COMPANYC from MD.Sysparams row C =
        /// 'EINVTYPE', compared in upper case; the POS argument does not enter the query. Returns
        /// "" when the row is missing, the value is null, or the query fails. A failure also stores
        /// its message in exception, which later blocks creation.
        /// </summary>
        public string GetInfoInvoiceService(string POS)
        {
            string EINV_SERVICE = "";
            try
            {
                //Lấy danh sách hóa đơn
                string strSqlRP = "Select sysvalue From MD.Sysparams Where paramClass = '" + this.COMPANYC + "' And UPPER(C)= 'EINVTYPE'";
                RS.Open(strSqlRP);


                if (!RS.EOF)
                {
                    // Both DBNull and a null Value become "".
                    EINV_SERVICE = RS.Fields["sysvalue"].Value is DBNull ? "" : RS.Fields["sysvalue"].Value?.ToString() ?? "";
                }
                // Closing here and again in finally is harmless because both calls check State
                // first.
                if (RS.State != 0) RS.Close();
            }
            catch (Exception e)
            {
                System.Console.WriteLine("lần 1" + e.Message + " " + e.StackTrace);
                // Storing the message rather than throwing lets the constructor finish; the
                // creation methods report it later.
                this.exception = e.Message;
            }
            finally { if (RS.State != 0) RS.Close(); }
            return EINV_SERVICE;
        }

        /// <summary>
        /// Loads everything the 'VIETTEL'/'PIACOM' calls need, in a fixed order: POS row, company
        /// row, signing credentials and tax code, endpoint URLs (which embed the tax code),
        /// metadata add-ons, timeout, decimals, and finally presence checks. Any exception,
        /// including those thrown by the checks, ends the load and is stored in exception rather
        /// than thrown. The constructor therefore always completes.
        /// </summary>
        public void readConfigEINV()
        {
            try
            {
                // POS is concatenated into the SQL text, so it must be a numeric id.
                string strSqlRP = "Select * From POS Where I=" + this.POS;
                RS.Open(strSqlRP);
                if (!RS.EOF)
                {
                    // Each value falls back to "" when null; a missing POS row leaves all three
                    // null.
                    this.posC = RS.Fields["C"].Value is DBNull ? "" : (RS.Fields["C"].Value).ToString();
                    this.posName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    this.posAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();

                }
                if (RS.State != 0) RS.Close();
                // Reads the company row for COMPANY and, through PARENT, its parent company; name
                // and address are copied below.
                strSqlRP = "Select C1.*, Coalesce(C2.N,'') As N9 " +
                        "From MD.Company C1 Left Join MD.Company C2 On C1.PARENT=C2.I " +
                        "Where C1.C=" + this.COMPANY;
                System.Console.WriteLine(strSqlRP);
                RS.Open(strSqlRP);

                if (!RS.EOF)
                {
                    this.CompName = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value?.ToString() ?? "";
                    this.CompAddr = RS.Fields["Address"].Value is DBNull ? "" : RS.Fields["Address"].Value.ToString();
                }
                // Closed before each new query, since the same RS is reopened several times in
                // this method.
                if (RS.State != 0) RS.Close();
                //Lấy config đã chuyển lên server
                strSqlRP = "Select Coalesce(S1.C, S2.C, '') As C, Coalesce(S1.N, S2.N) As AcctN, Coalesce(S1.VAR1, S2.VAR1, '') As AcctP, Coalesce(S1.VAR2, S2.VAR2, '') As UserN, Coalesce(S1.VAR3, S2.VAR3, '') As UserP " +
                        "From(Select C, N, VAR1, VAR2, VAR3, 1 As TT from " + this.Schemal + "EINVSign where T is null and pos =" + this.POS + ") S1 " +
                        "Full Join(Select C, N, VAR1, VAR2, VAR3, 1 As TT From " + this.Schemal + "EINVSign Where T is null and pos is null)S2 On S1.TT = S2.TT";
                System.Console.WriteLine(strSqlRP);
                // Both subqueries carry a constant TT of 1, so the full join pairs the
                // POS-specific EINVSign row with the row that has no POS, and each Coalesce
                // prefers the POS-specific value. With neither row present, nothing comes back and
                // the final check reports the missing signature.
                RS.Open(strSqlRP);
                // If several rows come back, the values of the last one read are kept.
                while (!RS.EOF)
                {
                    this.user = RS.Fields["UserN"].Value.ToString();
                    // Only the decrypted form is kept; the token body and the basic header are
                    // built from it.
                    this.password = BosBase.BUtils.TBTDecrypt(RS.Fields["UserP"].Value.ToString());
                    this.taxCode = RS.Fields["C"].Value.ToString();
                    RS.MoveNext();
                }
                if (RS.State != 0) RS.Close();
                // First pass over paramClass 79 in the MD schema. The second pass below reads the
                // unqualified sysparams table and overwrites any key it also holds.
                strSqlRP = "Select C,sysvalue From MD.sysparams where paramClass=79";
                RS.Open(strSqlRP);
                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "viettel_v2_getToken":
                            // Replacing [=SIGN] here is why the tax code has to be loaded first; a
                            // null tax code would make Replace throw.
                            this.endPointToken = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_create":
                            this.endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_cancel":
                            this.endPointCancel = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_representationFile":
                            this.endPointRepresentationFile = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_getListInvoiceDataControl":
                            this.endPointGetListInvoiceDataControl = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_searchInvoiceByTransactionUuid":
                            this.searchInvoiceByTransactionUuid = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                    }
                    RS.MoveNext();
                }
                if (RS.State != 0) RS.Close();
                // Second pass over paramClass 79. Only this pass also handles
                // viettel_serviceVersion and the viettel_meta_ add-ons.
                strSqlRP = "Select C,sysvalue From sysparams where paramClass=79";
                RS.Open(strSqlRP);
                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "viettel_v2_getToken":
                            this.endPointToken = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_create":
                            this.endPointPublish = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_cancel":
                            this.endPointCancel = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_representationFile":
                            this.endPointRepresentationFile = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_getListInvoiceDataControl":
                            this.endPointGetListInvoiceDataControl = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_searchInvoiceByTransactionUuid":
                            this.searchInvoiceByTransactionUuid = RS.Fields["sysvalue"].Value.ToString().Replace("[=SIGN]", this.taxCode);
                            break;
                        case "viettel_serviceVersion":
                            string serVer = RS.Fields["sysvalue"].Value.ToString();
                            // Only "2" is acted on; any other value keeps the current version.
                            if (serVer.Trim() == "2") this.serviceVersion = VIETTEL_SERVICE_VERSION.V2;
                            break;
                        default:
                            // Each key starting with viettel_meta_ (any case) holds a compressed
                            // JSON Metadata object. It is decompressed, its [=COMPANY],
                            // [=POSNAME], [=POSADDR], [=POSCODE] and [=POSID] markers are filled
                            // from this instance, and the result is deserialized and appended.
                            // Empty values are skipped.
                            if (RS.Fields["C"].Value.ToString().StartsWith("viettel_meta_", StringComparison.CurrentCultureIgnoreCase))
                            {
                                //Lấy thông tin metadata addon;
                                string mtdAddon = RS.Fields["sysvalue"].Value.ToString();
                                if (!string.IsNullOrEmpty(mtdAddon))
                                {
                                    try
                                    {
                                        mtdAddon = BosBase.BUtils.AyDeCompress(ref mtdAddon)
                                            .Replace("[=COMPANY]", this.COMPANY)
                                            .Replace("[=POSNAME]", this.posName)
                                            .Replace("[=POSADDR]", this.posAddr)
                                            .Replace("[=POSCODE]", this.posC)
                                            .Replace("[=POSID]", this.POS);

                                        if (!string.IsNullOrEmpty(mtdAddon))
                                        {
                                            SInvoice.Model.Metadata mt = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.Metadata>(mtdAddon);
                                            this.listMetadataAddon.Add(mt);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Rethrowing with the message only ends the whole load;
                                        // the outer catch keeps that message in exception.
                                        throw new Exception(ex.Message);
                                    }
                                }
                            }
                            break;
                    }
                    RS.MoveNext();
                }
                if (RS.State != 0) RS.Close();
                // einvinfo rows can override the timeout and the service type after the
                // constructor has already chosen its branch.
                RS.Open("Select C, N From einvinfo ");
                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "einv_timeout":
                            // int.Parse throws on non-numeric text, which ends the load with that
                            // error stored.
                            this.timeOut = int.Parse(RS.Fields["N"].Value.ToString());
                            break;
                        case "einv_service":
                            // This replaces the type the constructor switched on. It matters only
                            // for the branch createTT_EinvTNNQ takes later.
                            this.EINVService = RS.Fields["N"].Value.ToString();
                            break;
                    }
                    RS.MoveNext();
                }
                if (RS.State != 0) RS.Close();
                // The decimals setting is read through the same RS, which is closed just before.
                string sThapPhan = Utils.GetEInvVersionConfig(RS, this.POS);
                if (!string.IsNullOrEmpty(sThapPhan.Trim()))
                {

                    // A blank setting keeps two decimals; non-numeric text throws and ends the
                    // load.
                    this.soThapPhan = int.Parse(sThapPhan);
                }
                // These checks run last so that every source has had its chance to fill the
                // values. A missing value becomes the stored exception message.
                if (this.user == null || this.user == "" || this.password == null || this.password == "" || this.taxCode == null || this.taxCode == "")
                {
                    throw new Exception("Chưa khai báo chữ ký số cho cửa hàng " + this.posName);
                }
                // The token URL is needed only for V2; V1 builds a basic header instead.
                if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 && (this.endPointToken == null || this.endPointToken == ""))
                {
                    throw new Exception("Chưa khai báo url lấy Token!");
                }
                if (this.endPointPublish == null || this.endPointPublish == "")
                {
                    throw new Exception("Chưa khai báo url tạo EInvoice!");
                }
                if (this.endPointCancel == null || this.endPointCancel == "")
                {
                    throw new Exception("Chưa khai báo url hủy EInvoice!");
                }
                if (this.endPointGetListInvoiceDataControl == null || this.endPointGetListInvoiceDataControl == "")
                {
                    throw new Exception("Chưa khai báo url endPointGetListInvoiceDataControl!");
                }
                if (this.searchInvoiceByTransactionUuid == null || this.searchInvoiceByTransactionUuid == "")
                {
                    throw new Exception("Chưa khai báo url searchInvoiceByTransactionUuid!");
                }
                if (this.endPointRepresentationFile == null || this.endPointRepresentationFile == "")
                {
                    throw new Exception("Chưa khai báo url endPointRepresentationFile!");
                }
            }
            catch (Exception e)
            {
                System.Console.WriteLine("lần 1" + e.Message + " " + e.StackTrace);
                this.exception = e.Message;
            }
            finally { if (RS.State != 0) RS.Close(); }
        }

        /// <summary>
        /// Reads the VNPT_TT_MTT parameter (paramClass 79) from the unqualified sysparams table.
        /// The last matching row wins, and a missing row leaves listTransactionTypeMTT null, so
        /// every type then uses the normal VNPT creation. Failures are stored in exception, as in
        /// the other loaders.
        /// </summary>
        public void readConfigVNPT_MTT()
        {
            try
            {
                string strSqlRP = "Select C,sysvalue From sysparams where paramClass=79";
                RS.Open(strSqlRP);
                while (!RS.EOF)
                {
                    switch (RS.Fields["C"].Value.ToString())
                    {
                        case "VNPT_TT_MTT":
                            this.listTransactionTypeMTT = RS.Fields["sysvalue"].Value.ToString();
                            break;
                    }
                    RS.MoveNext();
                }
            }
            catch (Exception e)
            {
                System.Console.WriteLine("lấy config máy tính tiền lỗi:" + e.Message + " " + e.StackTrace);
                this.exception = e.Message;
            }
            finally { if (RS.State != 0) RS.Close(); }
        }

        /// <summary>
        /// Runs the caller's query and maps each row to a DataDSInfo. The query must return B,
        /// searchID, POSN, SeriNo, InvNo, G_S and PR, because reading a missing column throws. Null
        /// text columns become "" and a null G_S becomes 0. Open is called before the try, so a
        /// failing query propagates without passing through the finally.
        /// </summary>
        public List<DataDSInfo> GetZaltalioData(string szsql, string fromdate, string todate)
        {
            List<Model.DataDSInfo> listInvInfo = new List<Model.DataDSInfo>();
            System.Console.WriteLine(listInvInfo.Count);

            RS.Open(szsql);
            try
            {
                while (!RS.EOF)
                {
                    SInvoice.Model.DataDSInfo DataDSInfo = new Model.DataDSInfo();
                    DataDSInfo.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    DataDSInfo.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    DataDSInfo.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    DataDSInfo.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    DataDSInfo.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    // long.Parse is applied to the text form, so G_S must hold a whole number;
                    // anything else throws and is rethrown after printing.
                    DataDSInfo.g_S = !(RS.Fields["G_S"].Value is DBNull) ? long.Parse(RS.Fields["G_S"].Value.ToString()) : 0;
                    DataDSInfo.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    listInvInfo.Add(DataDSInfo);
                    RS.MoveNext();
                }
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e);
                throw;
            }
            finally { if (RS.State != 0) RS.Close(); }

            return listInvInfo;
        }

        /// <summary>
        /// Fetches the provider's invoice list for the tax code and date range. For V2 it first
        /// gets a token and sends "access_token=" plus the token; a token failure is swallowed and
        /// leaves the credential empty. For V1 it sends the Base64 of "user:password". Any failure
        /// in the request or in parsing returns the response object as far as it got, starting from
        /// a new empty one.
        /// </summary>
        public SInvoice.Model.ResponseGetListData GetListInvoiceDataControl(string fromdate, string todate)
        {
            SInvoice.Model.ResponseGetListData res = new ResponseGetListData();
            string httpResult = "";
            string messageErr = "";
            long ercode = -1;
            string request = "";

            if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
            {
                string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                try
                {
                    // The token request body is a JSON object with username and password built by
                    // concatenation.
                    string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                    SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                    request = "access_token=" + resultToken.access_token;
                }
                catch (Exception ex)
                {

                }
            }
            else
            {
                request = CreateRequest.Base64Encode(this.user + ":" + this.password);
            }
            string contentType = "application/json";
            try
            {
                SInvoice.Model.GetListInvoiceDataControIInfo GetInfo = new SInvoice.Model.GetListInvoiceDataControIInfo();
                GetInfo.supplierTaxCode = this.taxCode;
                GetInfo.fromDate = fromdate;
                GetInfo.toDate = todate;
                System.Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo));
                // The JSON body carries supplierTaxCode, fromDate and toDate; the credential and
                // version are passed through to CreateRequest.webRequest.
                httpResult = CreateRequest.webRequest(this.endPointGetListInvoiceDataControl, Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo), request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                res = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.ResponseGetListData>(httpResult);
                // The list arrives either as lstInvoiceBO or as invoices. When the first is empty,
                // the second is copied into it so callers read one field.
                if (res.lstInvoiceBO.Count == 0)
                    res.lstInvoiceBO = res.invoices;
                return res;
            }
            catch (Exception ex)
            {
                return res;
            }
        }

        /// <summary>
        /// Same request as GetListInvoiceDataControl, but it returns the raw reply body, or "" when
        /// the request itself throws.
        /// </summary>
        public string GetListInvoiceDataControlLog(string fromdate, string todate)
        {
            SInvoice.Model.ResponseGetListData res = new ResponseGetListData();
            string httpResult = "";
            string messageErr = "";
            long ercode = -1;
            string request = "";

            if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
            {
                string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                try
                {
                    string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                    SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                    request = "access_token=" + resultToken.access_token;
                }
                catch (Exception ex)
                {

                }
            }
            else
            {
                request = CreateRequest.Base64Encode(this.user + ":" + this.password);
            }
            string contentType = "application/json";
            try
            {
                SInvoice.Model.GetListInvoiceDataControIInfo GetInfo = new SInvoice.Model.GetListInvoiceDataControIInfo();
                GetInfo.supplierTaxCode = this.taxCode;
                GetInfo.fromDate = fromdate;
                GetInfo.toDate = todate;
                System.Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo));
                httpResult = CreateRequest.webRequest(this.endPointGetListInvoiceDataControl, Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo), request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                return httpResult;
            }
            catch (Exception ex)
            {
                return httpResult;
            }
        }


        /*
         HÀM NÀY GỌI CREATEINVOICE
         */
        public string CreateInvoiceSQLUseID(string sqlCommand, string TrType, string Inv, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            // Entry point for creation from a ready SQL text. It refuses to run while a
            // configuration error is stored, then delegates to CreateInvoiceViettelLogUseID, and
            // on any exception marks the document as failed. The failure result is
            // "||||||false||99||message"; split on "||", the fourth field is the status and the
            // fifth the code.
            string ret = "";
            try
            {
                // Throwing sends the stored configuration message through the same failure
                // handling as a runtime error.
                if (this.exception != null && this.exception != "")
                {
                    ret = this.exception;
                    throw new Exception(this.exception);
                }

                // The builder's own result string is returned unchanged on success and on handled
                // service errors.
                ret = CreateInvoiceViettelLogUseID(sqlCommand, TrTab, Template, Seri, Log);
            }
            catch (Exception ex)
            {
                string invstatus;
                string ercode;
                try
                {
                    // cập nhật lại trạng thái chưa có hóa đơn là -3 / Tạo hóa đơn lỗi 
                    if (RS.State != 0)
                        RS.Close();
                    // Re-runs the invoice query only to learn the RefKey of its first row, which
                    // is the id of the ET=3 document row.
                    RS.Open(sqlCommand);
                    if (!RS.EOF)
                    {
                        string RefKey = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        if (RS.State != 0) RS.Close();
                        // Confirms that the id belongs to an ET=3 document whose WaterClass starts
                        // with '333' before touching it. Its B column supplies the batch passed to
                        // SQLExec.
                        string updSql = "Select * From " + TrTab + " Where ET=3 And Left(WaterClass,3) = '333' And I = " + RefKey;
                        RS.Open(updSql);
                        if (!RS.EOF)
                        {

                            string Inv2 = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                            long batch;
                            // A B value that is not numeric leaves batch at 0, since TryParse
                            // reports failure through its return value only.
                            long.TryParse(Inv2, out batch);
                            if (RS.State != 0) RS.Close();
                            // The U4 is null condition keeps any status already written by the
                            // builder, such as 3, 4 or 5.
                            string sqlCommandUpdate = "Update " + TrTab + " Set U4 = 3 Where I In (" + RefKey + ") And ET = 3 And U4 is null";
                            bool isPrivate = false;
                            string seqName = "";
                            string schemaName = "";
                            string op = "U";
                            databasesys.SQLExec(ref RS, ref sqlCommandUpdate, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref batch, ref op);
                        }
                    }
                }
                catch (Exception ex1)
                {

                    // A failure during this recovery is only logged; the failure result below is
                    // still returned.
                    Log.AppendLine(ex1.ToString());
                }
                invstatus = "false";
                ercode = "99";
                // Message and stack trace share the last field.
                ret = "||||||" + invstatus + "||" + ercode + "||" + ex.Message + ex.StackTrace;
            }
            finally
            {
                // Closes RS after the recovery queries, whichever path was taken.
                if (RS.State != 0) RS.Close();
            }
            return ret;
        }

        /// <summary>
        /// Builds invoice requests from the query rows and posts one. Consecutive rows with the
        /// same RefKey form one invoice: item lines and running totals accumulate, while header,
        /// buyer, payment and summary fields are rewritten on every row, so the group's last row
        /// sets them. The reply decides the document update (U4, series, number, reservation code)
        /// and an EINVLog row. Returns the "||" string callers split, or throws when the query
        /// returns no row.
        /// </summary>
        private string CreateInvoiceViettelLogUseID(string sqlCommand, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            string res = "";
            string httpResult = "";
            string messageErr = "";
            string sql = "";
            int status = -100;

            CreateInvoiceOutput resultCreateInvoice = new CreateInvoiceOutput();
            Model.Response res1 = new Model.Response();
            Model.CommonInvoiceInput minvoice = new Model.CommonInvoiceInput();

            long ercode1 = -1;

            // Opened outside any try, so exceptions reach CreateInvoiceSQLUseID, which marks the
            // document failed.
            RS.Open(sqlCommand);
            string RefKey1 = "0";
            decimal VatPerc = 0;
            if (!RS.EOF)
            {
                // Key of the group being built. It is compared with the next row's RefKey to
                // decide where an invoice ends.
                string RefKey = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                decimal totalAmountWithoutTax = 0;
                decimal sumOfTotalLineAmountWithoutTax = 0;
                decimal totalTaxAmount = 0;
                decimal totalAmountWithTax = 0;

                Model.PaymentMethodName payment = new Model.PaymentMethodName();
                int i = 0;
                // Items of the current invoice only; a new list starts when RefKey changes.
                List<Model.ItemInfo> lstItemInfo = new List<Model.ItemInfo>();
                Model.InvoiceInfo invInfo = new Model.InvoiceInfo();
                // Every finished invoice is collected here, in query order.
                List<Model.InvoiceInfo> lstInvoiceInfo = new List<Model.InvoiceInfo>();

                //9. Thông tin chi tiết hàng hóa
                while (!RS.EOF)
                {
                    i++;
                    Model.ItemInfo itemInfo = new Model.ItemInfo();
                    // Line numbers restart at 1 for each invoice, because i is reset together with
                    // the group.
                    itemInfo.lineNumber = i;
                    itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                    itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                    itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                    // Unit price is rounded to four places with the default banker's rounding for
                    // decimal. Quantity below uses away-from-zero rounding to soThapPhan places,
                    // so with two places 1.235 becomes 1.24.
                    itemInfo.unitPrice = Math.Round(!(RS.Fields["PPrice"].Value is DBNull) ? (decimal)RS.Fields["PPrice"].Value : 0, 4);
                    itemInfo.quantity = Math.Round(!(RS.Fields["PQty"].Value is DBNull) ? (decimal)RS.Fields["PQty"].Value : 0, soThapPhan, MidpointRounding.AwayFromZero);
                    // These (decimal) casts unbox the field value, so the columns must come back
                    // as decimal; a double or int column makes the cast throw.
                    itemInfo.taxPercentage = !(RS.Fields["VatPerc"].Value is DBNull) ? (decimal)RS.Fields["VatPerc"].Value : 0;
                    itemInfo.taxAmount = !(RS.Fields["PVat"].Value is DBNull) ? (decimal)RS.Fields["PVat"].Value : 0;
                    // PAmount feeds both the amount without tax and the amount after discount, and
                    // PTotal feeds the amount with tax. In SqlEInvCreat these are the sums of
                    // THHOA and TTIEN.
                    itemInfo.itemTotalAmountWithoutTax = !(RS.Fields["PAmount"].Value is DBNull) ? (decimal)RS.Fields["PAmount"].Value : 0;
                    itemInfo.itemTotalAmountWithTax = !(RS.Fields["PTotal"].Value is DBNull) ? (decimal)RS.Fields["PTotal"].Value : 0;
                    itemInfo.itemTotalAmountAfterDiscount = !(RS.Fields["PAmount"].Value is DBNull) ? (decimal)RS.Fields["PAmount"].Value : 0;
                    // Group totals stay unrounded here and are rounded only when copied into
                    // summarizeInfo.
                    totalTaxAmount = totalTaxAmount + itemInfo.taxAmount;
                    totalAmountWithoutTax = totalAmountWithoutTax + itemInfo.itemTotalAmountWithoutTax;
                    sumOfTotalLineAmountWithoutTax = sumOfTotalLineAmountWithoutTax + itemInfo.itemTotalAmountWithoutTax;
                    totalAmountWithTax = totalAmountWithTax + itemInfo.itemTotalAmountWithTax;
                    lstItemInfo.Add(itemInfo);
                    RefKey1 = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();

                    //Thông tin chung của hóa đơn
                    invInfo.generalInvoiceInfo.templateCode = Template;
                    // invoiceType comes from the template. For V2 it is the text before the first
                    // "/", so "1/001" gives "1", and a template without a slash leaves it unset.
                    // Otherwise it is the first six characters of a template longer than six, or
                    // the first character of a five-character one.
                    if (invInfo.generalInvoiceInfo.templateCode != null && this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                    {
                        int postn = Template.IndexOf("/");
                        if (postn != -1)
                        {
                            invInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, postn);
                        }
                    }
                    else if (invInfo.generalInvoiceInfo.templateCode != null && invInfo.generalInvoiceInfo.templateCode.Length > 6)
                    {
                        invInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6).Trim();
                    }
                    else if (invInfo.generalInvoiceInfo.templateCode != null && invInfo.generalInvoiceInfo.templateCode.Length == 5)
                    {
                        invInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                    }
                    // RefKey, left-padded with zeros to ten characters by GenerateUUID, becomes
                    // the transaction id. The later updates use it as the row id I; the leading
                    // zeros do not change it numerically.
                    invInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["RefKey"].Value.ToString());
                    // The caller's series applies to every invoice built in this call.
                    invInfo.generalInvoiceInfo.invoiceSeries = Seri;
                    object fDocdate = RS.Fields["DocDate"].Value is DBNull ? null : RS.Fields["DocDate"].Value;
                    // V2 expects epoch milliseconds shifted by seven hours (TotalMilliseconds),
                    // while V1 expects the "+07:00" text from DateTimeStrVN.
                    invInfo.generalInvoiceInfo.invoiceIssuedDate = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? TotalMilliseconds(fDocdate) : DateTimeStrVN(fDocdate);
                    invInfo.generalInvoiceInfo.currencyCode = "VND";
                    invInfo.generalInvoiceInfo.exchangeRate = "1";
                    // The raw DocDate number travels as the note and is written back into i2 on
                    // success.
                    invInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                    invInfo.generalInvoiceInfo.adjustmentType = "1";
                    try
                    {
                        // The adjustmentType column is optional. When the query lacks it, reading
                        // the field throws and the catch keeps "1"; when it is present and not
                        // null, its value replaces "1".
                        if (!(RS.Fields["adjustmentType"].Value is DBNull) || RS.Fields["adjustmentType"].Value.ToString() != "")
                        {
                            invInfo.generalInvoiceInfo.adjustmentType = RS.Fields["adjustmentType"].Value is DBNull ? "" : RS.Fields["adjustmentType"].Value.ToString();
                        }
                    }
                    catch (Exception ex)
                    {

                    }
                    // Every invoice is sent as paid, with the customer entitled to receive it.
                    invInfo.generalInvoiceInfo.paymentStatus = true;
                    // The PAYMETHOD text from the query fills both payment fields and the payment
                    // entry below.
                    invInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    invInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    invInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                    invInfo.generalInvoiceInfo.userName = "";
                    invInfo.generalInvoiceInfo.validation = "0";
                    // Buyer is the contact name and CusName the legal name; each falls back to "".
                    invInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                    invInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                    invInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                    invInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                    invInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                    // Dots are removed from the phone number before sending.
                    if (invInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                        invInfo.buyerInfo.buyerPhoneNumber = invInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");
                    invInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();
                    // A buyer with no address is flagged as not receiving the invoice.
                    if (string.IsNullOrEmpty(invInfo.buyerInfo.buyerAddressLine)) invInfo.buyerInfo.buyerNotGetInvoice = 1;

                    // One payment entry per invoice, rebuilt on each row, so the last row's method
                    // is sent.
                    payment = new Model.PaymentMethodName();
                    payment.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                    List<Model.PaymentMethodName> lstPayment = new List<Model.PaymentMethodName>();
                    lstPayment.Add(payment);
                    invInfo.payments = lstPayment;
                    // Overwritten on every row, so the tax breakdown carries the rate of the
                    // group's last row.
                    VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                    // Summary amounts are rounded to whole units with banker's rounding, so 1234.5
                    // becomes 1234 and 1235.5 becomes 1236. The tax breakdown below keeps the
                    // unrounded sums.
                    invInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sumOfTotalLineAmountWithoutTax, 0);
                    invInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(totalAmountWithoutTax, 0);
                    invInfo.summarizeInfo.totalTaxAmount = Math.Round(totalTaxAmount, 0);
                    invInfo.summarizeInfo.totalAmountWithTax = Math.Round(totalAmountWithTax, 0);
                    invInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(totalAmountWithoutTax, 0);
                    // The amount in words is built from the text of the rounded total.
                    invInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(invInfo.summarizeInfo.totalAmountWithTax.ToString());
                    List<Model.TaxBreakdowns> lstTaxBreakdowns = new List<Model.TaxBreakdowns>();
                    // A single breakdown per invoice: the last row's rate, the summed taxable
                    // amount and the summed tax.
                    Model.TaxBreakdowns taxBreakdowns = new Model.TaxBreakdowns();
                    taxBreakdowns.taxPercentage = VatPerc;
                    taxBreakdowns.taxableAmount = sumOfTotalLineAmountWithoutTax;
                    taxBreakdowns.taxAmount = totalTaxAmount;
                    lstTaxBreakdowns.Add(taxBreakdowns);
                    invInfo.taxBreakdowns = lstTaxBreakdowns;

                    // The two contract fields (ids 963 and 964) are sent only for V1; V2 sends the
                    // configured add-on list instead.
                    List<Model.Metadata> metaDa = new List<Model.Metadata>();
                    Model.Metadata meta1 = new Model.Metadata();
                    meta1.invoiceCustomFieldId = 963;
                    meta1.keyTag = "contractNo"; meta1.keyLabel = "Số hợp đồng"; meta1.valueType = "text";
                    meta1.isRequired = false; meta1.isSeller = false;
                    meta1.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                    metaDa.Add(meta1);
                    Model.Metadata meta2 = new Model.Metadata();
                    meta2.invoiceCustomFieldId = 964;
                    meta2.keyTag = "contractDate"; meta2.keyLabel = "Ngày hợp đồng"; meta2.valueType = "text";
                    meta2.isRequired = false; meta2.isSeller = false;
                    try
                    {
                        string ngayHopDong = "0";
                        if (!(RS.Fields["NGAYHD"].Value is DBNull))
                            ngayHopDong = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];
                        // NGAYHD is cut at the first '.', parsed as a long, expanded by
                        // DateTimeStrVN and reformatted as dd/MM/yyyy. A value that is not a whole
                        // number lands in the catch, which sets dateValue to 0 and leaves
                        // stringValue unset.
                        meta2.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(ngayHopDong))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                    }
                    catch (Exception)
                    {
                        meta2.dateValue = 0;
                    }
                    metaDa.Add(meta2);
                    if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                    {
                        invInfo.metadata = metaDa;
                    }
                    if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                    {
                        // The same list object is attached to every V2 invoice.
                        invInfo.metadata = this.listMetadataAddon;
                    }

                    // After the move, a row with the same RefKey continues the current invoice
                    // through the continue. A different RefKey closes it and starts a fresh one
                    // with zeroed totals and line numbers, and the end of the rows closes the last
                    // one. Rows keyed 7, 7, 9 give invoice 7 with two lines and invoice 9 with
                    // one.
                    RS.MoveNext();
                    if (!RS.EOF)
                    {
                        string RefKey2 = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        if (RefKey != RefKey2)
                        {
                            invInfo.itemInfo = lstItemInfo;
                            lstInvoiceInfo.Add(invInfo);
                            RefKey = RefKey2;
                            invInfo = new Model.InvoiceInfo();
                            totalAmountWithoutTax = 0;
                            sumOfTotalLineAmountWithoutTax = 0;
                            totalTaxAmount = 0;
                            totalAmountWithTax = 0;
                            i = 0;
                            lstItemInfo = new List<Model.ItemInfo>();
                        }
                        else continue;
                    }
                    else
                    {
                        invInfo.itemInfo = lstItemInfo;
                        lstInvoiceInfo.Add(invInfo);
                    }
                }
                // All groups are attached even though only the first is posted below.
                minvoice.commonInvoiceInputs = lstInvoiceInfo;
                if (RS.State != 0) RS.Close();
                System.Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(minvoice, Newtonsoft.Json.Formatting.Indented));//convert class sang dữ liệu Json

                //Gửi request hóa đơn
                if (minvoice.commonInvoiceInputs.Count > 0)
                {
                    // From here invInfo refers to the first invoice, whose transaction id and
                    // series drive the updates. Any further groups are built but not posted.
                    invInfo = minvoice.commonInvoiceInputs[0];
                    string head = "";
                    // V1 authenticates with a Base64 "user:password" header. V2 first calls the
                    // token endpoint and sends "access_token=" plus the token; a token failure
                    // throws, so nothing is posted.
                    if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                    {
                        head = CreateRequest.Base64Encode(this.user + ":" + this.password);
                    }
                    else
                    {
                        //Xử lý token
                        string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                        try
                        {
                            string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                            // messageErr is filled by the token call through its ref parameter.
                            Log.AppendLine("Msg Token: " + messageErr);

                            SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                            head = "access_token=" + resultToken.access_token;

                        }
                        catch (Exception ex)
                        {

                            Log.AppendLine("Có lỗi xảy ra khi lấy Token (" + this.endPointToken + "): " + this.user + " [" + ex.Message + "]");
                            throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");
                        }
                    }
                    string contentType = "application/json";

                    Log.AppendLine("URL: " + this.endPointPublish);
                    Log.AppendLine("User: " + this.user);
                    // Password and header are masked in the log; the full invoice JSON is written.
                    Log.AppendLine("Pass: ******");
                    Log.AppendLine("Head: ******");
                    Log.AppendLine("Data: " + Newtonsoft.Json.JsonConvert.SerializeObject(minvoice.commonInvoiceInputs[0]));

                    // The first invoice is serialized again for the POST. Header, timeout and
                    // version are passed through to CreateRequest.webRequest.
                    httpResult = CreateRequest.webRequest(this.endPointPublish, Newtonsoft.Json.JsonConvert.SerializeObject(minvoice.commonInvoiceInputs[0]), head, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);

                    Log.AppendLine("Msg Create: " + messageErr);
                    Log.AppendLine("Response: " + httpResult);
                    System.Console.WriteLine("result " + httpResult);

                    //getErrValue
                    bool errorVt = false;
                    // errorVt becomes true only when the reply parses as JSON with a
                    // result.reservationCode lacking "ERR". A missing token makes SelectToken
                    // return null, the ToString call throws, and the flag stays false. Combined
                    // with "ERR" appearing elsewhere in the body, this marks the document U4 = 3,
                    // logs code 11 and returns early.
                    try
                    {
                        Newtonsoft.Json.Linq.JObject jsonobj = Newtonsoft.Json.JsonConvert.DeserializeObject<Newtonsoft.Json.Linq.JObject>(httpResult);
                        string reservationCode = jsonobj.SelectToken("result.reservationCode").ToString();
                        if (reservationCode != null) if (!reservationCode.Contains("ERR"))
                            {
                                errorVt = true;
                            }
                    }
                    catch
                    {
                    }
                    if (errorVt && httpResult.Contains("ERR"))
                    {
                        string invstatus = "false";
                        ercode1 = 11;
                        string invoiceSeries = invInfo.generalInvoiceInfo.invoiceSeries;
                        string templateCode = invInfo.generalInvoiceInfo.templateCode;
                        string transactionUuid = invInfo.generalInvoiceInfo.transactionUuid;
                        status = 3;
                        System.Console.WriteLine("transactionUuid " + transactionUuid);
                        // Status 3 marks the document failed; the series is kept in i11 and U5 is
                        // cleared.
                        sql = "Update " + TrTab + " Set U4 =" + status + ", i11 = '" + invoiceSeries + "',U5 = null Where I = " + transactionUuid;
                        long WShiftUpd = 0;
                        if (sql != "")
                        {
                            try
                            {

                                bool isPrivate = false;
                                string seqName = "";
                                string schemaName = "";
                                string op = "U";
                                // SQLExec receives batch 0 for this update.
                                databasesys.SQLExec(ref RS, ref sql, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpd, ref op);

                            }
                            catch (System.Exception ex)
                            {

                                Log.AppendLine(ex.ToString());
                            }
                        }
                        try
                        {
                            // The EINVLog row stores the literal text 'null' as invoice number,
                            // the status, the transaction id as B, the code, the raw reply with
                            // quotes doubled, T = 2 and operation 'I'.
                            sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) " +
                                    "Values('null'," + status + "," +
                                    minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode1.ToString() + "," +
                                    BOSL.localsetting.SQLgetDate().ToString() + "," +
                                    "N'" + httpResult.Replace("'", "''") + "',2," + COMPANY + "," + POS + ",'I'," +
                                    U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                            bool isPrivate1 = false;
                            string seqName1 = "";
                            string schemaName1 = "";
                            string op1 = "I";
                            string logTable = "EINVLog";
                            long logBatch = -1;
                            databasesys.SQLExec(ref RS, ref sql, ref isPrivate1, ref seqName1, ref schemaName1, ref logTable, ref logBatch, ref op1);

                        }
                        catch (System.Exception ex)
                        {

                            Log.AppendLine(ex.ToString());
                        }
                        // Split on "||", the fourth field is "false" and the fifth is 11.
                        return "||||||" + invstatus + "||" + ercode1.ToString() + "||" + httpResult + "||";
                    }
                    // From here the reply is read as a Model.Response; a body that is not such
                    // JSON throws to the caller.
                    res1 = Newtonsoft.Json.JsonConvert.DeserializeObject<Model.Response>(httpResult);
                    // Cleared so the result text below is built from scratch rather than appended
                    // to the raw reply.
                    httpResult = "";


                    // CheckError also sets ercode1 from the reply; the text built here only goes
                    // to the console.
                    res = minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + CheckError(res1, ref ercode1);
                    System.Console.WriteLine("resultEX " + res);

                    string invoiceIssuedDate = invInfo.generalInvoiceInfo.invoiceIssuedDate;
                    string invoiceNote = invInfo.generalInvoiceInfo.invoiceNote;
                    string templateCode1 = invInfo.generalInvoiceInfo.templateCode;
                    string invoiceSeries1 = invInfo.generalInvoiceInfo.invoiceSeries.Trim();
                    string tuNgayHD = BOSL.localsetting.AyDateTime();
                    // Current local date and time in the BOSL numeric form, recorded as i5 on
                    // success.
                    long TuNgay = BOSL.localsetting.DateTimeParse(ref tuNgayHD);
                    string invoiceNo = "";
                    // In this builder, success means errorCode is null.
                    if (res1.errorCode == null)
                    {
                        // The series is the prefix of the returned invoiceNo with the configured
                        // series' length; removing it leaves the number. Series "AA" and invoiceNo
                        // "AA0000123" give series "AA" and number "0000123".
                        invoiceSeries1 = Strings.Left(res1.result.invoiceNo, invoiceSeries1.Length);
                        string invstatus = "true";
                        invoiceNo = res1.result.invoiceNo.Replace(invoiceSeries1, "");
                        Log.AppendLine("InvNumber " + invoiceNo);
                        Log.AppendLine("invoiceSeries " + invInfo.generalInvoiceInfo.invoiceSeries);
                        string reservationCode = res1.result.reservationCode;
                        int mTt = 0;
                        switch (invInfo.payments[0].paymentMethodName)
                        {
                            case "TM":
                                mTt = 1;
                                break;
                            case "CK":
                                mTt = 2;
                                break;
                            case "TM/CK":
                                mTt = 3;
                                break;
                            case "PHIEU":
                                mTt = 4;
                                break;
                            case "KHAC":
                                mTt = 9;
                                break;
                            default:
                                mTt = 0;
                                break;
                        }
                        status = 0;
                        // Success writes U4 = 0, i2 = the raw DocDate, i5 = now, i11 and i12 =
                        // series and number, and U5 = reservation code. SqlText doubles any quote
                        // in the text values.
                        sql = "Update " + TrTab + " Set U4 = " + status + ", i2 =" + invoiceNote +
                                ", i5 =" + TuNgay + ", i11 ='" + SqlText(invoiceSeries1) + "', i12 ='" + SqlText(invoiceNo) +
                                "', U5 ='" + SqlText(reservationCode) + "' Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                        // Success result: reservation code, number, an empty field, "true", the
                        // code, the message and the reservation code again, joined by "||".
                        httpResult = httpResult + reservationCode + "||" + invoiceNo + "||||" + invstatus + "||" + ercode1.ToString() + "||" + CheckError(res1, ref ercode1) + "||" + reservationCode;
                        res1.errorCode = "OK";
                    }
                    else
                    {
                        string invstatus = "false";
                        // Codes 4 and 5 (the issued-date errors in CheckError's V1 table) are
                        // written as U4 themselves, and status stays -100 for the log row. Every
                        // other error writes U4 = 3.
                        if (ercode1 == 4 || ercode1 == 5)
                        {
                            res1.result = new SInvoice.Model.Result();
                            sql = "Update " + TrTab + " Set U4 = " + ercode1 + ", i11 = '" + invoiceSeries1 + "', U5 = null Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                            httpResult = httpResult + "||||||" + invstatus + "||" + ercode1.ToString() + "||" + CheckError(res1, ref ercode1) + "||";
                        }
                        else
                        {
                            status = 3;
                            res1.result = new SInvoice.Model.Result();
                            sql = "Update " + TrTab + " Set U4 =" + status + ", i11 = '" + invoiceSeries1 + "', U5 = null Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                            httpResult = httpResult + "||||||" + invstatus + "||" + ercode1.ToString() + "||" + CheckError(res1, ref ercode1) + "||";
                        }

                    }

                    long WShiftUpd1 = 0;
                    // An update failure is only logged; the log insert and the return still
                    // happen.
                    if (sql != "")
                    {
                        try
                        {
                            bool isPrivate = false;
                            string seqName = "";
                            string schemaName = "";
                            string op = "U";
                            databasesys.SQLExec(ref RS, ref sql, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpd1, ref op);
                        }
                        catch (System.Exception ex)
                        {

                            Log.AppendLine(ex.ToString());
                        }
                    }

                    // The EINVLog row is written on every path that reaches here, with an empty
                    // invoice number on failure.
                    try
                    {
                        sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + SqlText(invoiceNo) + "'," + status + "," +
                            minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," +
                            ercode1.ToString() + "," +
                            BOSL.localsetting.SQLgetDate().ToString() + "," +
                            "N'" + httpResult.Replace("'", "''") + "',2," + COMPANY + "," + POS + ",'I'," +
                            U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                        bool isPrivate1 = false;
                        string seqName1 = "";
                        string schemaName1 = "";
                        string op1 = "I";
                        string logTable = "EINVLog";
                        long logBatch = -1;
                        databasesys.SQLExec(ref RS, ref sql, ref isPrivate1, ref seqName1, ref schemaName1, ref logTable, ref logBatch, ref op1);

                    }
                    catch (System.Exception ex)
                    {

                        Log.AppendLine(ex.ToString());
                    }
                }
            }
            else
            {
                // A query returning no rows is an error; the caller's catch marks the document
                // failed.
                throw new Exception("Chứng từ không tồn tại");
            }
            return httpResult;
        }



        /// <summary>
        /// Creation that first asks the provider whether the document already has an invoice. It
        /// reads the batch's '333' row from T2011, always gets a token, and searches by the padded
        /// row id. NOT_FOUND_DATA or an unknown error code leads to CreateInvoiceViettelUseIDLog;
        /// an invoice found active or cancelled is copied back with U4 = 0; ERROR or UnAuthorize
        /// set U4 = 3. Any exception marks the row U4 = 3 where still null and returns
        /// "||||||false||99||message".
        /// </summary>
        public string CreateInvoiceSQLUseIDLog(string sqlCommand, string TrType, string Inv, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            // Each log line starts with a timestamp in the form dd-MM-yyyy hh:mm:ss.fff, AM/PM and
            // the offset.
            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " CreateInvoiceSQLUseIDLog Tạo hóa đơn mới \r\n ");

            string ret = "";
            string Inv1 = Inv;
            long ercode = -1;
            string messageErr = "";
            string sqlCommandUpdateT = "";
            try
            {
                // Inv is the batch number. long.Parse rejects non-numeric text before it reaches
                // the SQL and sends control to the outer catch.
                string sqlCommandT = "Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate from T2011 TR" +
                                            @" Where Left(WaterClass,3)='333' And TR.B = " + long.Parse(Inv1);

                System.Console.WriteLine(sqlCommandT);
                Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommandT: \r\n " + sqlCommandT);
                // RS2 is used here because the inner builder opens RS while this row is still
                // being read.
                RS2.Open(sqlCommandT);

                string RefKey1 = "0";
                string invSeries = "";
                string invNumber = "";
                string invCode = "";
                string invEinvUrl = "";
                string invUrl = "";
                string mTn = "";
                long WShiftUpdT = 0;
                string TableNameT = "T2011";
                // Only the first matching row is used.
                if (!RS2.EOF)
                {
                    mTn = RS2.Fields["N"].Value is DBNull ? "" : RS2.Fields["N"].Value.ToString();
                    RefKey1 = RS2.Fields["InvID"].Value is DBNull ? "0" : RS2.Fields["InvID"].Value.ToString();
                    invSeries = RS2.Fields["InvSeri"].Value is DBNull ? "" : RS2.Fields["InvSeri"].Value.ToString();
                    invNumber = RS2.Fields["InvNumber"].Value is DBNull ? "" : RS2.Fields["InvNumber"].Value.ToString();
                    // Series plus number; it is used only in the message for an already cancelled
                    // invoice.
                    invCode = invSeries + invNumber;
                    string invDate = Utils.DateTimeStrSecond(RS2.Fields["InvDate"].Value is DBNull ? "" : RS2.Fields["InvDate"].Value.ToString());
                    // Both dates are formatted here, but invEinvUrl is replaced by the provider's
                    // issue date before anything is stored.
                    invUrl = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utils.ViettelDateTimeV2(invDate, sbLog) : ViettelDateTime(invDate);

                    string invIssueDate = Utils.DateTimeStrSecond(RS2.Fields["IssueDate"].Value is DBNull ? "" : RS2.Fields["IssueDate"].Value.ToString());
                    invEinvUrl = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utils.ViettelDateTimeV2(invIssueDate, sbLog) : ViettelDateTime(invIssueDate);

                    string contentType = "application/x-www-form-urlencoded";
                    string request = "";
                    string httpResult = "";
                    // The token is requested whatever serviceVersion says, since the search call
                    // needs it.
                    string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                    
                    try
                    {
                        httpResult = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                        SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(httpResult);
                        request = "access_token=" + resultToken.access_token;
                    }
                    catch (Exception ex)
                    {
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " endPointToken: \r\n " + this.endPointToken);
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " request: \r\n " + this.user);
                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " resToken: \r\n " + httpResult);

                        // The raw token reply is included so the caller's message shows what the
                        // service answered.
                        throw new Exception("[endPointToken] Kiểm tra lại tài khoản đăng nhập NCC hóa đơn: " + httpResult  + " || " + ex.Message);
                    }

                    // The search id is the document row id padded to ten characters, the same form
                    // the builder derives from RefKey. The two must match for an earlier invoice
                    // to be found.
                    string Transactionuuid = GenerateUUID(RefKey1);
                    System.Console.WriteLine(Transactionuuid);
                    // Form-encoded body with the tax code and the padded id, matching the content
                    // type set above.
                    string requestData = "supplierTaxCode=" + HttpUtility.UrlEncode(this.taxCode) + "&transactionUuid=" + HttpUtility.UrlEncode(Transactionuuid);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " searchInvoiceByTransactionUuid: \r\n " + this.searchInvoiceByTransactionUuid);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " jsonParamsearchbytransactionid: \r\n " + requestData);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " request: \r\n " + this.user);
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " serviceVersion: \r\n " + this.serviceVersion.ToString());

                    string httpResult1 = CreateRequest.webRequest(this.searchInvoiceByTransactionUuid, requestData, request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                    SInvoice.Model.ResponseSearchbytransactionUid par = new SInvoice.Model.ResponseSearchbytransactionUid();
                    // A plain substring test on the raw reply decides that the provider has no
                    // invoice for this id.
                    if (httpResult1.Contains("NOT_FOUND_DATA"))
                    {
                        try
                        {
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Bắt đầu tạo hóa đơn \r\n ");
                            // A failure while creating closes RS2 and is rethrown to the outer
                            // catch.
                            ret = CreateInvoiceViettelUseIDLog(sqlCommand, TrTab, Template, Seri, Log);
                        }
                        catch (Exception ex)
                        {

                            if (RS2.State != 0) RS2.Close();
                            throw;
                        }
                    }
                    else
                    {
                        try
                        {
                            // A reply that does not parse as the search model becomes an exception
                            // carrying the raw reply.
                            par = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.ResponseSearchbytransactionUid>(httpResult1);
                            Log.Append("responsesearchtransactionid: " + par?.ToString());

                        }
                        catch (Exception ex)
                        {
                            if (RS2.State != 0) RS2.Close();
                            throw new Exception("[searchInvoiceByTransactionUuid] Lỗi trong quá trình xử lý dữ liệu trả về: " + httpResult1 + " || " + ex.Message);
                        }
                        bool errorCheck = false;
                        try
                        {
                            // Compares the first result's status, ignoring case, with the
                            // provider's fixed text for a cancelled invoice. An empty result list
                            // or a null status leaves the flag false.
                            errorCheck = par.result[0].status.Equals("Hóa đơn xóa bỏ", StringComparison.CurrentCultureIgnoreCase);
                        }
                        catch
                        {

                        }
                        if (errorCheck)
                        {
                            // trung hóa đơn xóa
                            ercode = 0;
                            // An invoice already cancelled at the provider is still reported as
                            // success with code 00.
                            ret = "||||||true||00||Hoá đơn điện tử " + invCode + " đã huỷ. ";
                            try
                            {
                                // The provider's issue date in epoch milliseconds is converted by
                                // Utils.ViettelDateToAYDate for i5. invoiceNo is split after six
                                // characters, so "AB12CD345" gives "AB12CD" in i11 and "345" in
                                // i12. In this branch any failure is swallowed and leaves the
                                // update text empty.
                                invEinvUrl = Utils.ViettelDateToAYDate(long.Parse(par.result[0].issueDate)).ToString(CultureInfo.InvariantCulture);
                                sqlCommandUpdateT = "Update T2011 Set U4 = 0, i12 = '" + SqlText(par.result[0].invoiceNo.Substring(6)) + "', i11 = '" + SqlText(par.result[0].invoiceNo.Substring(0, 6)) + "',U5 = '" + SqlText(par.result[0].reservationCode) + "',i5 = " + invEinvUrl + " Where I In (" + RefKey1 + ") And ET = 3";
                                
                                Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái hủy \r\n ");
                            }
                            catch
                            {

                            }
                        }
                        else if (string.IsNullOrEmpty(par.errorCode))
                        {
                            // Same split as above but without a guard: a result without items or
                            // an invoiceNo shorter than six characters throws to the outer catch.
                            invEinvUrl = Utils.ViettelDateToAYDate(long.Parse(par.result[0].issueDate)).ToString(CultureInfo.InvariantCulture);
                            sqlCommandUpdateT = "Update T2011 Set U4 = 0, i12 = '" + SqlText(par.result[0].invoiceNo.Substring(6)) + "', i11 = '" + SqlText(par.result[0].invoiceNo.Substring(0, 6)) + "',U5 = '" + SqlText(par.result[0].reservationCode) + "',i5 = " + invEinvUrl + " Where I In (" + RefKey1 + ") And ET = 3";
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Hóa đơn đã tồn tại ở trạng thái lưu hành \r\n " + sqlCommandUpdateT);
                            // The active invoice is adopted as this document's invoice instead of
                            // creating a second one.
                            ret = "||||||true||00||Đã cập nhật hóa đơn điện tử ";
                        }
                        else if (par.errorCode == "ERROR")
                        {
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response: \r\n " + httpResult1);
                            ret = "||||||false||" + par.errorCode + "||" + par.description;
                            // U4 = 3 marks the document failed; the reply's code and description
                            // form the result.
                            sqlCommandUpdateT = "Update T2011 Set U4 = 3 Where I In (" + RefKey1 + ") And ET = 3";
                        }
                        else if (par.errorCode == "UnAuthorize")
                        {
                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response: \r\n " + httpResult1);
                            // Authorization failures are reported with a fixed hint to check the
                            // service account.
                            ret = "||||||false||" + par.errorCode + "||Kiểm tra lại user pass service";
                            sqlCommandUpdateT = "Update T2011 Set U4 = 3 Where I In (" + RefKey1 + ") And ET = 3";
                        }
                        else
                        {

                            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Bắt đầu tạo hóa đơn \r\n ");

                            // Any other error code is treated like a missing invoice, and creation
                            // proceeds.
                            ret = CreateInvoiceViettelUseIDLog(sqlCommand, TrTab, Template, Seri, Log);
                        }
                    }
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "\r\n Đã pass kiểm tra Transactionuuid \r\n ");
                }

                else
                {
                    // No document row: code 99, the query text in the message, and no update.
                    ercode = 99;
                    ret = "||||||false||" + ercode.ToString() + "||Lỗi Không tìm thấy chứng từ Trong Zaltalio!  " + sqlCommandT;
                }
                // RS2 is closed before the update, which runs through RS.
                if (RS2.State != 0) RS2.Close();
                if (sqlCommandUpdateT != "")
                {
                    try
                    {
                        bool isPrivate = false;
                        string seqName = "";
                        string schemaName = "";
                        string op = "U";
                        long updBatch = WShiftUpdT;
                        // The update targets T2011 by row id and passes batch 0. If it fails, the
                        // fallback marks TrTab's row U4 = 3 only where U4 is still null.
                        databasesys.SQLExec(ref RS, ref sqlCommandUpdateT, ref isPrivate, ref seqName, ref schemaName, ref TableNameT, ref updBatch, ref op);
                        Log.AppendLine("sqlCommandUpdateT Success!");

                    }
                    catch (Exception e)
                    {
                        string sqlCommandUpdate = "Update " + TrTab + " Set U4 = 3 Where I In (" + RefKey1 + ") And ET = 3 And U4 is null";
                        bool isPrivate = false;
                        string seqName = "";
                        string schemaName = "";
                        string op = "U";
                        databasesys.SQLExec(ref RS, ref sqlCommandUpdate, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpdT, ref op);
                        Log.AppendLine(e.Message + e.StackTrace);
                    }
                }
            }
            catch (Exception ex)
            {
                // Same recovery as in CreateInvoiceSQLUseID: re-run the invoice query for its
                // first RefKey, confirm the '333' document row, and set U4 = 3 only where it is
                // null, so statuses already written are kept.
                try
                {
                    // cập nhật lại trạng thái chưa có hóa đơn là -3 / Tạo hóa đơn lỗi 
                    if (RS.State != 0)
                        RS.Close();
                    RS.Open(sqlCommand);
                    if (!RS.EOF)
                    {
                        string RefKey = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                        if (RS.State != 0) RS.Close();
                        string updSql = "Select * From " + TrTab + " Where ET=3 And Left(WaterClass,3) = '333' And I = " + RefKey;
                        RS.Open(updSql);
                        if (!RS.EOF)
                        {

                            string Inv2 = RS.Fields["B"].Value is DBNull ? "0" : RS.Fields["B"].Value.ToString();
                            long batch;
                            long.TryParse(Inv2, out batch);
                            if (RS.State != 0) RS.Close();
                            string sqlCommandUpdate = "Update " + TrTab + " Set U4 = 3 Where I In (" + RefKey + ") And ET = 3 And U4 is null";
                            bool isPrivate = false;
                            string seqName = "";
                            string schemaName = "";
                            string op = "U";
                            databasesys.SQLExec(ref RS, ref sqlCommandUpdate, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref batch, ref op);
                        }
                    }
                }
                catch (Exception ex1)
                {
                    Log.AppendLine(ex1.Message + ex1.StackTrace);
                }
                // Split on "||", the fourth field is "false" and the fifth 99, followed by message
                // and stack trace.
                ret = "||||||false||99||" + ex.Message + ex.StackTrace;
                Log.AppendLine(ex.Message + ex.StackTrace);
            }
            finally
            {
                if (RS.State != 0) RS.Close();
            }

            return ret;
        }

        /// <summary>
        /// Builder used by CreateInvoiceSQLUseIDLog, CreateInvoice and CreateInvoiceTNNQ. It groups
        /// by RefKey like CreateInvoiceViettelLogUseID, but sends quantity unrounded, adds optional
        /// bank details, prefixes negative totals in words, attaches pump readings from SaleLog,
        /// treats an empty errorCode as success and maps 'DTCN'. Errors while building or posting
        /// return the exception text instead of a "||" string; only an empty query throws.
        /// </summary>
        private string CreateInvoiceViettelUseIDLog(string sqlCommand, string TrTab, string Template, string Seri, StringBuilder Log)
        {
            string res = "";
            string httpResult = "";
            string messageErr = "";
            string sql = "";
            string invDocNo = "";
            int status = -100;

            CreateInvoiceOutput resultCreateInvoice = new CreateInvoiceOutput();
            Model.Response res1 = new Model.Response();
            Model.CommonInvoiceInput minvoice = new Model.CommonInvoiceInput();

            long ercode1 = -1;
            Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommand " + sqlCommand + " \r\n ");
            System.Console.WriteLine("sqlCommand" + sqlCommand);

            // Opened outside the try, so a failing query propagates to the caller.
            RS.Open(sqlCommand);

            string RefKey1 = "0";
            decimal VatPerc = 0;
            if (!RS.EOF)
            {
                // The try covers both building and posting, so any failure inside becomes the
                // returned exception text.
                try
                {

                    string RefKey = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                    decimal totalAmountWithoutTax = 0;
                    decimal sumOfTotalLineAmountWithoutTax = 0;
                    decimal totalTaxAmount = 0;
                    decimal totalAmountWithTax = 0;

                    Model.PaymentMethodName payment = new Model.PaymentMethodName();
                    int i = 0;
                    List<Model.ItemInfo> lstItemInfo = new List<Model.ItemInfo>();
                    Model.InvoiceInfo invoiceInfo = new Model.InvoiceInfo();
                    List<Model.InvoiceInfo> lstInvoiceInfo = new List<Model.InvoiceInfo>();

                    while (!RS.EOF)
                    {
                        i++;
                        Model.ItemInfo itemInfo = new Model.ItemInfo();
                        itemInfo.lineNumber = i;
                        itemInfo.itemCode = RS.Fields["PCode"].Value is DBNull ? "" : RS.Fields["PCode"].Value.ToString();
                        itemInfo.itemName = RS.Fields["PName"].Value is DBNull ? "" : RS.Fields["PName"].Value.ToString();
                        itemInfo.unitName = RS.Fields["PUnit"].Value is DBNull ? "" : RS.Fields["PUnit"].Value.ToString();
                        // Unit price is rounded to four places, as in the other builder.
                        itemInfo.unitPrice = Math.Round(!(RS.Fields["PPrice"].Value is DBNull) ? (decimal)RS.Fields["PPrice"].Value : 0, 4);
                        // Unlike CreateInvoiceViettelLogUseID, quantity is sent as read, without
                        // rounding to soThapPhan.
                        itemInfo.quantity = !(RS.Fields["PQty"].Value is DBNull) ? (decimal)RS.Fields["PQty"].Value : 0;
                        itemInfo.taxPercentage = !(RS.Fields["VatPerc"].Value is DBNull) ? (decimal)RS.Fields["VatPerc"].Value : 0;
                        itemInfo.itemTotalAmountWithoutTax = !(RS.Fields["PAmount"].Value is DBNull) ? (decimal)RS.Fields["PAmount"].Value : 0;
                        itemInfo.taxAmount = !(RS.Fields["PVat"].Value is DBNull) ? (decimal)RS.Fields["PVat"].Value : 0;
                        itemInfo.itemTotalAmountWithTax = !(RS.Fields["PTotal"].Value is DBNull) ? (decimal)RS.Fields["PTotal"].Value : 0;
                        itemInfo.itemTotalAmountAfterDiscount = !(RS.Fields["PAmount"].Value is DBNull) ? (decimal)RS.Fields["PAmount"].Value : 0;
                        totalTaxAmount = totalTaxAmount + itemInfo.taxAmount;
                        totalAmountWithoutTax = totalAmountWithoutTax + itemInfo.itemTotalAmountWithoutTax;
                        sumOfTotalLineAmountWithoutTax = sumOfTotalLineAmountWithoutTax + itemInfo.itemTotalAmountWithoutTax;
                        totalAmountWithTax = totalAmountWithTax + itemInfo.itemTotalAmountWithTax;
                        lstItemInfo.Add(itemInfo);
                        RefKey1 = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                        // DocNo is the batch number used below to find this sale's pump readings.
                        invDocNo = RS.Fields["DocNo"].Value is DBNull ? "0" : RS.Fields["DocNo"].Value.ToString();

                        invoiceInfo.generalInvoiceInfo.templateCode = Template;
                        if (invoiceInfo.generalInvoiceInfo.templateCode != null && this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                        {
                            int postn = Template.IndexOf("/");
                            if (postn != -1)
                            {
                                invoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, postn);
                            }
                            else
                            {
                                // For V2, a template without "/" still yields an invoiceType: its
                                // first character.
                                invoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                            }
                        }
                        else if (invoiceInfo.generalInvoiceInfo.templateCode != null && invoiceInfo.generalInvoiceInfo.templateCode.Length > 6)
                        {
                            invoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 6).Trim();
                        }
                        else if (invoiceInfo.generalInvoiceInfo.templateCode != null && invoiceInfo.generalInvoiceInfo.templateCode.Length == 5)
                        {
                            invoiceInfo.generalInvoiceInfo.invoiceType = Template.Substring(0, 1).Trim();
                        }
                        // Same ten-character zero-padded transaction id as in the other builder;
                        // the later updates use it as the row id I.
                        invoiceInfo.generalInvoiceInfo.transactionUuid = GenerateUUID(RS.Fields["RefKey"].Value.ToString());
                        invoiceInfo.generalInvoiceInfo.invoiceSeries = Seri;

                        object fDocdate = RS.Fields["DocDate"].Value is DBNull ? null : RS.Fields["DocDate"].Value;
                        invoiceInfo.generalInvoiceInfo.invoiceIssuedDate = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? TotalMilliseconds(fDocdate) : DateTimeStrVN(fDocdate);
                        invoiceInfo.generalInvoiceInfo.currencyCode = "VND";
                        invoiceInfo.generalInvoiceInfo.exchangeRate = "1";
                        invoiceInfo.generalInvoiceInfo.invoiceNote = RS.Fields["DocDate"].Value is DBNull ? "" : RS.Fields["DocDate"].Value.ToString();
                        // Always "1" here; this builder does not read an adjustmentType column.
                        invoiceInfo.generalInvoiceInfo.adjustmentType = "1";
                        invoiceInfo.generalInvoiceInfo.paymentStatus = true;
                        invoiceInfo.generalInvoiceInfo.paymentType = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                        invoiceInfo.generalInvoiceInfo.paymentTypeName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                        invoiceInfo.generalInvoiceInfo.cusGetInvoiceRight = true;
                        invoiceInfo.generalInvoiceInfo.userName = "";
                        invoiceInfo.generalInvoiceInfo.validation = "0";
                        invoiceInfo.buyerInfo.buyerName = RS.Fields["Buyer"].Value is DBNull ? "" : RS.Fields["Buyer"].Value.ToString();
                        invoiceInfo.buyerInfo.buyerLegalName = RS.Fields["CusName"].Value is DBNull ? "" : RS.Fields["CusName"].Value.ToString();
                        invoiceInfo.buyerInfo.buyerTaxCode = RS.Fields["CusTaxCode"].Value is DBNull ? "" : RS.Fields["CusTaxCode"].Value.ToString();
                        invoiceInfo.buyerInfo.buyerAddressLine = RS.Fields["CusAddr"].Value is DBNull ? "" : RS.Fields["CusAddr"].Value.ToString();
                        invoiceInfo.buyerInfo.buyerPhoneNumber = RS.Fields["CusPhone"].Value is DBNull ? "" : RS.Fields["CusPhone"].Value.ToString();
                        if (invoiceInfo.buyerInfo.buyerPhoneNumber.Contains("."))
                            invoiceInfo.buyerInfo.buyerPhoneNumber = invoiceInfo.buyerInfo.buyerPhoneNumber.Replace(".", "");

                        invoiceInfo.buyerInfo.buyerEmail = RS.Fields["CusEmail"].Value is DBNull ? "" : RS.Fields["CusEmail"].Value.ToString();
                        // A buyer with no address is flagged as not receiving the invoice.
                        if (string.IsNullOrEmpty(invoiceInfo.buyerInfo.buyerAddressLine)) invoiceInfo.buyerInfo.buyerNotGetInvoice = 1;
                        // BankName and BankAcct exist only in some queries. Reading a missing
                        // column throws and is ignored, leaving the bank fields unset.
                        try
                        {
                            invoiceInfo.buyerInfo.buyerBankName = RS.Fields["BankName"].Value is DBNull ? "" : RS.Fields["BankName"].Value.ToString();
                            invoiceInfo.buyerInfo.buyerBankAccount = RS.Fields["BankAcct"].Value is DBNull ? "" : RS.Fields["BankAcct"].Value.ToString();
                        }
                        catch (Exception ex)
                        {
                        }
                        payment = new Model.PaymentMethodName();
                        payment.paymentMethodName = RS.Fields["PAYMETHOD"].Value is DBNull ? "" : RS.Fields["PAYMETHOD"].Value.ToString();
                        List<Model.PaymentMethodName> lstPayment = new List<Model.PaymentMethodName>();
                        lstPayment.Add(payment);
                        invoiceInfo.payments = lstPayment;
                        // Overwritten on every row, so the breakdown carries the last row's rate.
                        VatPerc = RS.Fields["VatPerc"].Value is DBNull ? 0 : (decimal)RS.Fields["VatPerc"].Value;
                        invoiceInfo.summarizeInfo.sumOfTotalLineAmountWithoutTax = Math.Round(sumOfTotalLineAmountWithoutTax, 0); ;
                        invoiceInfo.summarizeInfo.totalAmountWithoutTax = Math.Round(totalAmountWithoutTax, 0); ;
                        invoiceInfo.summarizeInfo.totalTaxAmount = Math.Round(totalTaxAmount, 0);
                        invoiceInfo.summarizeInfo.totalAmountWithTax = Math.Round(totalAmountWithTax, 0);
                        invoiceInfo.summarizeInfo.totalAmountAfterDiscount = Math.Round(totalAmountWithoutTax, 0); ;
                        // A positive total is written in words directly. Zero or a negative total
                        // takes the other branch, which writes the absolute value after the prefix
                        // "Âm ", so -150000 becomes that prefix followed by the words for 150000.
                        if (invoiceInfo.summarizeInfo.totalAmountWithTax > 0) invoiceInfo.summarizeInfo.totalAmountWithTaxInWords = WebUtils.numberToWord(invoiceInfo.summarizeInfo.totalAmountWithTax.ToString());
                        else invoiceInfo.summarizeInfo.totalAmountWithTaxInWords = "Âm " + WebUtils.numberToWord((invoiceInfo.summarizeInfo.totalAmountWithTax * -1).ToString());
                        List<Model.TaxBreakdowns> lstTaxBreakdowns = new List<Model.TaxBreakdowns>();
                        Model.TaxBreakdowns taxBreakdowns = new Model.TaxBreakdowns();
                        taxBreakdowns.taxPercentage = VatPerc;
                        taxBreakdowns.taxableAmount = sumOfTotalLineAmountWithoutTax;
                        taxBreakdowns.taxAmount = totalTaxAmount;
                        lstTaxBreakdowns.Add(taxBreakdowns);
                        invoiceInfo.taxBreakdowns = lstTaxBreakdowns;

                        // The two contract fields are built on every row but sent only for V1.
                        List<Model.Metadata> metaDa = new List<Model.Metadata>();
                        Model.Metadata meta1 = new Model.Metadata();
                        meta1.invoiceCustomFieldId = 963;
                        meta1.keyTag = "contractNo"; meta1.keyLabel = "Số hợp đồng"; meta1.valueType = "text";
                        meta1.isRequired = false; meta1.isSeller = false;
                        meta1.stringValue = RS.Fields["SOHD"].Value is DBNull ? "" : RS.Fields["SOHD"].Value.ToString();
                        metaDa.Add(meta1);
                        Model.Metadata meta2 = new Model.Metadata();
                        meta2.invoiceCustomFieldId = 964;
                        meta2.keyTag = "contractDate"; meta2.keyLabel = "Ngày hợp đồng"; meta2.valueType = "text";
                        meta2.isRequired = false; meta2.isSeller = false;
                        try
                        {
                            string ngayHopDong = "0";
                            if (!(RS.Fields["NGAYHD"].Value is DBNull))
                                ngayHopDong = RS.Fields["NGAYHD"].Value.ToString().Split('.')[0];
                            // NGAYHD handling matches the other builder: a value that is not a
                            // whole number ends in the catch with dateValue 0.
                            meta2.stringValue = DateTime.Parse(DateTimeStrVN(long.Parse(ngayHopDong))).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture);
                        }
                        catch (Exception)
                        {
                            meta2.dateValue = 0;
                        }
                        metaDa.Add(meta2);
                        if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                        {
                            invoiceInfo.metadata = metaDa;
                        }
                        if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                        {
                            // V2 invoices all share the configured add-on list.
                            invoiceInfo.metadata = this.listMetadataAddon;
                        }

                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Set dữ liệu hóa đơn thành công \r\n ");

                        //Dữ liệu log bơm
                        if (invDocNo != null && invDocNo.Length > 0)
                        {
                            // Pump readings are queried on every row and the list replaced each
                            // time, so the last row's DocNo decides the readings sent.
                            List<Model.FuelReading> lstFuelReading = new List<Model.FuelReading>();

                            // invDocNo is concatenated into the SQL and matched against
                            // ZaltalioRefID, so it must be the numeric batch.
                            RS1.Open(@" Select LogId As idLog, PUMP.C As pumpCode, PUMP.N As pumpName, v_Pa.C As productCode, v_Pa.N As productName, 
                                    RetQty As qtyLog, SalePrice As priceLog, StartTime As startDate, EndTime As endDate, 
                                    ZaltalioRefID As batch, RetAmt As thanhTienLog
                                    From SaleLog 
                                    Left Join PUMP On PUMP.I=SaleLog.Pump 
                                    Left join v_Pa On v_Pa.I=SaleLog.P 
                                    Where ZaltalioRefID= " + invDocNo);
                            while (!RS1.EOF)
                            {
                                Model.FuelReading fuelReading = new Model.FuelReading();

                                fuelReading.idLog = RS1.Fields["idLog"].Value is DBNull ? "" : RS1.Fields["idLog"].Value.ToString();
                                fuelReading.pumpCode = RS1.Fields["pumpCode"].Value is DBNull ? "" : RS1.Fields["pumpCode"].Value.ToString();
                                fuelReading.pumpName = RS1.Fields["pumpName"].Value is DBNull ? "" : RS1.Fields["pumpName"].Value.ToString();
                                fuelReading.productCode = RS1.Fields["productCode"].Value is DBNull ? "" : RS1.Fields["productCode"].Value.ToString();
                                fuelReading.productName = RS1.Fields["productName"].Value is DBNull ? "" : RS1.Fields["productName"].Value.ToString();
                                // qtyLog, priceLog and thanhTienLog are unboxed directly and must
                                // come back as decimal.
                                fuelReading.qtyLog = !(RS1.Fields["qtyLog"].Value is DBNull) ? (decimal)RS1.Fields["qtyLog"].Value : 0;
                                fuelReading.priceLog = !(RS1.Fields["priceLog"].Value is DBNull) ? (decimal)RS1.Fields["priceLog"].Value : 0;
                                // Start and end times pass through Utils.DateTimeStrSecond and
                                // then Utils.ViettelDateTimeV2; null times become "".
                                fuelReading.startDate = !(RS1.Fields["startDate"].Value is DBNull) ? Utils.ViettelDateTimeV2(Utils.DateTimeStrSecond(RS1.Fields["startDate"].Value.ToString()), sbLog) : "";
                                fuelReading.endDate = !(RS1.Fields["endDate"].Value is DBNull) ? Utils.ViettelDateTimeV2(Utils.DateTimeStrSecond(RS1.Fields["endDate"].Value.ToString()), sbLog) : "";
                                fuelReading.batch = RS1.Fields["batch"].Value is DBNull ? "" : RS1.Fields["batch"].Value.ToString();
                                fuelReading.thanhTienLog = !(RS1.Fields["thanhTienLog"].Value is DBNull) ? (decimal)RS1.Fields["thanhTienLog"].Value : 0;

                                lstFuelReading.Add(fuelReading);
                                RS1.MoveNext();
                            }
                            // RS1 is closed before the next row so the next Open succeeds.
                            if (RS1.State != 0)
                                RS1.Close();

                            invoiceInfo.fuelReading = lstFuelReading;
                        }

                        Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Set dữ liệu log bơm \r\n");

                        // Same grouping as the other builder: an equal RefKey continues the
                        // invoice, a different one closes it, and the end of the rows closes the
                        // last.
                        RS.MoveNext();
                        if (!RS.EOF)
                        {
                            string RefKey2 = RS.Fields["RefKey"].Value is DBNull ? "0" : RS.Fields["RefKey"].Value.ToString();
                            if (RefKey != RefKey2)
                            {
                                invoiceInfo.itemInfo = lstItemInfo;
                                lstInvoiceInfo.Add(invoiceInfo);
                                RefKey = RefKey2;
                                invoiceInfo = new Model.InvoiceInfo();
                                totalAmountWithoutTax = 0;
                                sumOfTotalLineAmountWithoutTax = 0;
                                totalTaxAmount = 0;
                                totalAmountWithTax = 0;
                                i = 0;
                                lstItemInfo = new List<Model.ItemInfo>();
                            }
                            else continue;
                        }
                        else
                        {
                            invoiceInfo.itemInfo = lstItemInfo;
                            lstInvoiceInfo.Add(invoiceInfo);
                        }
                    }
                    minvoice.commonInvoiceInputs = lstInvoiceInfo;
                    if (RS.State != 0) RS.Close();
                    System.Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(minvoice, Newtonsoft.Json.Formatting.Indented));//convert class sang dữ liệu Json

                    // Only the first invoice is posted and used for the updates.
                    if (minvoice.commonInvoiceInputs.Count > 0)
                    {
                        invoiceInfo = minvoice.commonInvoiceInputs[0];
                        string head = "";
                        if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                        {
                            // V1 uses the basic header; no token call is made.
                            head = CreateRequest.Base64Encode(this.user + ":" + this.password);
                        }
                        else
                        {
                            //Xử lý token
                            string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                            try
                            {
                                string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                                Log.AppendLine("Msg Token: " + messageErr);

                                SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                                head = "access_token=" + resultToken.access_token;

                            }
                            catch (Exception ex)
                            {
                                // If the token request fails, the document is marked U4 = 3 with
                                // an empty i11 and the error is logged. Execution continues with
                                // an empty header, and the create request is still posted.
                                sql = "Update " + TrTab + " Set U4 =3, i11 = '',U5 = null Where I = " + invoiceInfo.generalInvoiceInfo.transactionUuid;
                                long WShiftUpd2 = 0;
                                if (sql != "")
                                {
                                    
                                    try
                                    {
                                        bool isPrivate = false;
                                        string seqName = "";
                                        string schemaName = "";
                                        string op = "U";
                                        databasesys.SQLExec(ref RS, ref sql, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpd2, ref op);
                                    }
                                    catch (System.Exception exo)
                                    {
                                        Log.AppendLine("Có lỗi xảy ra khi update lỗi tạo" + exo.ToString());
                                        // A failure of that update is rethrown and ends up as the
                                        // returned exception text.
                                        throw new Exception("Có lỗi xảy ra khi update lỗi tạo" + exo.ToString());
                                    }
                                }
                                Log.AppendLine("Có lỗi xảy ra khi lấy Token (" + this.endPointToken + "): " + this.user + " [" + ex.Message + "]");

                            }
                        }
                        string contentType = "application/json";

                        Log.AppendLine("serviceVersion: " + this.serviceVersion.ToString());
                        Log.AppendLine("URL: " + this.endPointPublish);
                        Log.AppendLine("User: " + this.user);
                        Log.AppendLine("Pass: ******");
                        Log.AppendLine("Head: ******");
                        Log.AppendLine("Data: " + Newtonsoft.Json.JsonConvert.SerializeObject(minvoice.commonInvoiceInputs[0]));

                        // The first invoice is serialized again for the POST.
                        httpResult = CreateRequest.webRequest(this.endPointPublish, Newtonsoft.Json.JsonConvert.SerializeObject(minvoice.commonInvoiceInputs[0]), head, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);

                        Log.AppendLine("Msg Create: " + messageErr);
                        Log.AppendLine("Response: " + httpResult);
                        System.Console.WriteLine("result: " + httpResult);

                        //getErrValue
                        bool errorVt = false;
                        // Same early-error test as the other builder: a parsed
                        // result.reservationCode without "ERR", plus "ERR" elsewhere in the body,
                        // marks U4 = 3 and returns code 11.
                        try
                        {
                            Newtonsoft.Json.Linq.JObject jsonobj = Newtonsoft.Json.JsonConvert.DeserializeObject<Newtonsoft.Json.Linq.JObject>(httpResult);
                            string reservationCode = jsonobj.SelectToken("result.reservationCode").ToString();
                            if (reservationCode != null) if (!reservationCode.Contains("ERR"))
                                {
                                    errorVt = true;
                                }
                        }
                        catch
                        {
                        }
                        if (errorVt && httpResult.Contains("ERR"))
                        {
                            string invstatus = "false";
                            ercode1 = 11;
                            string invoiceSeries = invoiceInfo.generalInvoiceInfo.invoiceSeries;
                            string templateCode = invoiceInfo.generalInvoiceInfo.templateCode;
                            string transactionUuid = invoiceInfo.generalInvoiceInfo.transactionUuid;
                            status = 3;
                            System.Console.WriteLine("transactionUuid " + transactionUuid);
                            sql = "Update " + TrTab + " Set U4 =" + status + ", i11 = '" + invoiceSeries + "',U5 = null Where I = " + transactionUuid;
                            long WShiftUpd = 0;
                            if (sql != "")
                            {
                                try
                                {

                                    bool isPrivate = false;
                                    string seqName = "";
                                    string schemaName = "";
                                    string op = "U";
                                    databasesys.SQLExec(ref RS, ref sql, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpd, ref op);

                                }
                                catch (System.Exception ex)
                                {

                                    Log.AppendLine(ex.ToString());
                                }
                            }
                            try
                            {
                                sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) " +
                                        "Values('null'," + status + "," +
                                        minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," + ercode1.ToString() + "," +
                                        BOSL.localsetting.SQLgetDate().ToString() + "," +
                                        "N'" + httpResult.Replace("'", "''") + "',2," + COMPANY + "," + POS + ",'I'," +
                                        U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                                bool isPrivate1 = false;
                                string seqName1 = "";
                                string schemaName1 = "";
                                string op1 = "I";
                                string logTable = "EINVLog";
                                long logBatch = -1;
                                databasesys.SQLExec(ref RS, ref sql, ref isPrivate1, ref seqName1, ref schemaName1, ref logTable, ref logBatch, ref op1);

                            }
                            catch (System.Exception ex)
                            {

                                Log.AppendLine(ex.ToString());
                            }
                            return "||||||" + invstatus + "||" + ercode1.ToString() + "||" + httpResult + "||";
                        }
                        // A body that is not a Model.Response throws and is returned as exception
                        // text.
                        res1 = Newtonsoft.Json.JsonConvert.DeserializeObject<Model.Response>(httpResult);
                        httpResult = "";
                        res = minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + " " + CheckError(res1, ref ercode1);

                        System.Console.WriteLine("resultEX " + res);

                        string invoiceIssuedDate = invoiceInfo.generalInvoiceInfo.invoiceIssuedDate;
                        string invoiceNote = invoiceInfo.generalInvoiceInfo.invoiceNote;
                        string templateCode1 = invoiceInfo.generalInvoiceInfo.templateCode;
                        string invoiceSeries1 = invoiceInfo.generalInvoiceInfo.invoiceSeries.Trim();

                        string tuNgayHD = BOSL.localsetting.AyDateTime();
                        long TuNgay = BOSL.localsetting.DateTimeParse(ref tuNgayHD);
                        string invoiceNo = "";
                        // In this builder, success is a null or empty errorCode.
                        if (string.IsNullOrEmpty(res1.errorCode))
                        {
                            // The series and number split works as in the other builder: the
                            // prefix with the configured series' length is the series, and the
                            // rest is the number.
                            invoiceSeries1 = Strings.Left(res1.result.invoiceNo, invoiceSeries1.Length);
                            string invstatus = "true";
                            invoiceNo = res1.result.invoiceNo.Replace(invoiceSeries1, "");
                            Log.AppendLine("InvNumber " + invoiceNo);
                            Log.AppendLine("invoiceSeries " + invoiceInfo.generalInvoiceInfo.invoiceSeries);
                            string reservationCode = res1.result.reservationCode;
                            int mTt = 0;
                            switch (invoiceInfo.payments[0].paymentMethodName)
                            {
                                case "TM":
                                    mTt = 1;
                                    break;
                                case "CK":
                                    mTt = 2;
                                    break;
                                case "TM/CK":
                                    mTt = 3;
                                    break;
                                case "PHIEU":
                                    mTt = 4;
                                    break;
                                // 'DTCN' maps to 7, a case the other builder does not have.
                                case "DTCN":
                                    mTt = 7;
                                    break;
                                case "KHAC":
                                    mTt = 9;
                                    break;
                                default:
                                    mTt = 0;
                                    break;
                            }
                            status = 0;
                            // Success writes the same columns as the other builder: U4 = 0, i2,
                            // i5, i11, i12 and U5.
                            sql = "Update " + TrTab + " Set U4 = " + status + ", i2 =" + invoiceNote +
                                    ", i5 =" + TuNgay + ", i11 ='" + SqlText(invoiceSeries1) + "', i12 ='" + SqlText(invoiceNo) +
                                    "', U5 ='" + SqlText(reservationCode) + "' Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                            // The success result has the same "||" layout as the other builder's,
                            // so createTT_EinvTNNQ can index it.
                            httpResult = httpResult + reservationCode + "||" +
                                invoiceNo + "||||" + invstatus + "||" + ercode1.ToString() + "||" +
                                CheckError(res1, ref ercode1) + "||" + reservationCode;
                            res1.errorCode = "OK";
                        }
                        else
                        {
                            string invstatus = "false";
                            // Codes 4 and 5 are written into U4 directly; every other error writes
                            // 3.
                            if (ercode1 == 4 || ercode1 == 5)
                            {
                                res1.result = new SInvoice.Model.Result();
                                sql = "Update " + TrTab + " Set U4 = " + ercode1 + ", i11 = '" + invoiceSeries1 + "', U5 = null Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                                httpResult = httpResult + "||||||" + invstatus + "||" + ercode1.ToString() + "||" + CheckError(res1, ref ercode1) + "||";
                            }
                            else
                            {
                                status = 3;
                                res1.result = new SInvoice.Model.Result();
                                sql = "Update " + TrTab + " Set U4 =" + status + ", i11 = '" + invoiceSeries1 + "', U5 = null Where I = " + minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid;
                                httpResult = httpResult + "||||||" + invstatus + "||" + ercode1.ToString() + "||" + CheckError(res1, ref ercode1) + "||";
                            }

                        }

                        long WShiftUpd1 = 0;
                        if (sql != "")
                        {
                            try
                            {
                                bool isPrivate = false;
                                string seqName = "";
                                string schemaName = "";
                                string op = "U";
                                databasesys.SQLExec(ref RS, ref sql, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref WShiftUpd1, ref op);
                            }
                            catch (System.Exception ex)
                            {

                                Log.AppendLine(ex.ToString());
                            }
                        }

                        try
                        {
                            // One EINVLog row per call, with invoice number, status, transaction
                            // id, code, the reply text with quotes doubled, T = 2 and operation
                            // 'I'.
                            sql = "Insert Into EINVLog(invno,invstatus,B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD) Values('" + SqlText(invoiceNo) + "'," + status + "," +
                                minvoice.commonInvoiceInputs[0].generalInvoiceInfo.transactionUuid + "," +
                                ercode1.ToString() + "," +
                                BOSL.localsetting.SQLgetDate().ToString() + "," +
                                "N'" + httpResult.Replace("'", "''") + "',2," + COMPANY + "," + POS + ",'I'," +
                                U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                            bool isPrivate1 = false;
                            string seqName1 = "";
                            string schemaName1 = "";
                            string op1 = "I";
                            string logTable = "EINVLog";
                            long logBatch = -1;
                            databasesys.SQLExec(ref RS, ref sql, ref isPrivate1, ref seqName1, ref schemaName1, ref logTable, ref logBatch, ref op1);

                        }
                        catch (System.Exception ex)
                        {

                            Log.AppendLine(ex.ToString());
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception in the build-and-post block is logged and returned as plain
                    // text, which has no "||" fields.
                    Log.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Lỗi trong quá trình Set dữ liệu " + ex.ToString() + ex.StackTrace + "\r\n");

                    return ex.ToString();

                }
            }
            else
            {
                // Only an empty query result is thrown to the caller.
                throw new Exception("Chứng từ không tồn tại");
            }

            return httpResult;
        }


        /// <summary>
        /// Creation by transaction type and batch. The query is the decompressed MD.RptTemps
        /// template whose code contains "EINVSQL" plus the type, or SqlEInvCreat when none exists;
        /// its placeholders are filled, and series and pattern come from EInvSeri for the type and
        /// POS. On failure, the document gets the getSqlUpdate error update and EINVLog a code-29
        /// row. The result is "ERR||||key||false||29||message||status||ercode", where status and
        /// ercode are 1 if the update and insert succeeded, 0 otherwise.
        /// </summary>
        public string CreateInvoice(
                                     string TrType, string batch, string TrTab, StringBuilder sbLog)
        {
            string ret = "";
            try
            {
                // A stored configuration error stops creation at once and goes through the failure
                // handling below.
                if (!string.IsNullOrEmpty(exception))
                {
                    throw new System.Exception(exception);
                }
                string strSql = "";
                try
                {
                    // CHARINDEX accepts any code containing "EINVSQL" plus the type, with quotes
                    // doubled, and the first row returned is used.
                    string sqlCommandRPTSQL = "Select tempFile From MD.RptTemps Where GRP = N'EINV' And CHARINDEX('EINVSQL" + TrType.Replace("'", "''") + "',C) > 0";
                    System.Console.WriteLine("sqlCommandRPTSQL:" + sqlCommandRPTSQL);
                    RS.Open(sqlCommandRPTSQL);

                    if (!RS.EOF)
                    {
                        strSql = RS.Fields["tempFile"].Value is DBNull ? "" : RS.Fields["tempFile"].Value.ToString();
                        // Templates are stored compressed and expanded with
                        // BosBase.BUtils.AyDeCompress before use.
                        strSql = BosBase.BUtils.AyDeCompress(ref strSql);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lay xong cau lenh SQL truy van du lieu\r\n");

                    }
                    else
                    {
                        // Fallback when no template exists; the log notes that the default query
                        // was taken.
                        strSql = SqlEInvCreat;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chua cau hinh cau lenh SQL truy van du lieu o MD.RptTemps, lấy câu lệnh mặc định!\r\n");
                    }
                    // The year placeholder is always replaced with 2011, so every query reads
                    // table T2011.
                    strSql = strSql.Replace("[=DBYEAR]", "2011");
                    // The batch is parsed and re-rendered with the invariant culture, so only a
                    // whole number reaches the SQL. Anything else throws and is reported as a
                    // template error.
                    strSql = strSql.Replace("[=B]", long.Parse(batch).ToString(CultureInfo.InvariantCulture));
                    strSql = strSql.Replace("[=POS]", POS);
                }
                catch (Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi lay cau lenh SQL truy van du lieu!\r\n" + ex.ToString() + "\r\n");
                    throw new Exception("Loi lay cau lenh SQL o rptSQL");
                }
                finally { if (RS.State != 0) RS.Close(); }
                //lấy thông tin mẫu số ký hiệu hóa đơn tự sinh (nếu có)
                try
                {
                    // A missing row or failed query leaves SeriAuto and TemplateAuto unchanged, so
                    // they can carry values from an earlier call on the same instance.
                    string sqlCommand2 = "" +
                        " Select C,N From EInvSeri " +
                        "Where TT= (Select I From BOS.TT where C='" + TrType.Replace("'", "''") + "') " +
                        "And POS=" + POS;
                    System.Console.WriteLine(sqlCommand2);
                    RS.Open(sqlCommand2);
                    if (!RS.EOF)
                    {
                        SeriAuto = RS.Fields["C"].Value is DBNull ? "" : RS.Fields["C"].Value.ToString();
                        TemplateAuto = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();

                    }

                }
                catch (Exception ex)
                {

                }
                finally { if (RS.State != 0) RS.Close(); }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommand : " + strSql + "!" + "\r\n<br>");

                // The builder throws only when the query returns no rows; other failures come back
                // as text in ret.
                ret = CreateInvoiceViettelUseIDLog(strSql, TrTab, TemplateAuto, SeriAuto, sbLog);
            }
            catch (Exception ex)
            {
                int status = 1;
                int ercode = 1;
                //Get cau lenh update
                string invkey = this.getInvKey(TrTab, batch, RS);
                // Both helpers return "" when the batch has no ET=3, Fin=1 row with i14 set.
                // invkey is the encoded row id placed in the result.
                string sqlCommand3 = this.getSqlUpdate(TrTab, batch, RS);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi trong khi lay thong so cau hinh E-Invoice ");
                //Ghi cau lenh update vao bang goc ma khong can qua chung tu (NEU BAO LOI T)
                try
                {
                    bool isPrivate = false;
                    string seqName = "";
                    string schemaName = "";
                    string op = "U";
                    long batchNo = long.Parse(batch);
                    databasesys.SQLExec(ref RS, ref sqlCommand3, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref batchNo, ref op);
                    sbLog.Append("(Da update loi tao vao chung tu goc, ");
                }
                catch
                {
                    sbLog.Append("(Chua update loi tao vao chung tu goc, ");
                    // status 0 records that the error update could not be written.
                    status = 0;
                }
                try
                {
                    // The message is cut to its first 150 characters and its quotes are doubled. T
                    // = 2 and operation 'I' match the other log rows, with COMPANYC as cc and code
                    // 29.
                    sqlCommand3 = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) " +
                                "Values(" + long.Parse(batch) + ",29," + BOSL.localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + ex.Message.Substring(0, Math.Min(150, ex.Message.Length)).Replace("'", "''") + "' ,2," + COMPANYC + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                    bool isPrivate = false;
                    string seqName = "";
                    string schemaName = "";
                    string op = "I";
                    string logTable = "EINVLog";
                    long logBatch = -1;
                    databasesys.SQLExec(ref RS, ref sqlCommand3, ref isPrivate, ref seqName, ref schemaName, ref logTable, ref logBatch, ref op);
                    sbLog.Append("(Da ghi log vao EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    ercode = 0;
                    sbLog.Append("(Chua ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                // Split on "||", this gives "ERR", "", the key, "false", "29", the message, status
                // and ercode.
                ret = "ERR||||" + invkey + "||false||29||" + ex.Message + "||" + status + "||" + ercode;
            }
            return ret;
        }

        /// <summary>
        /// Same as CreateInvoice, except that series and pattern come from SQLSERI_TNNQ, which
        /// picks the series effective on the batch date for this POS and type. createTT_EinvTNNQ
        /// calls it on the 'VIETTEL'/'PIACOM' path.
        /// </summary>
        public string CreateInvoiceTNNQ(
                                    string TrType, string batch, string TrTab, StringBuilder sbLog)
        {
            string ret = "";
            try
            {
                if (!string.IsNullOrEmpty(exception))
                {
                    throw new System.Exception(exception);
                }
                string strSql = "";
                try
                {
                    string sqlCommandRPTSQL = "Select tempFile From MD.RptTemps Where GRP = N'EINV' And CHARINDEX('EINVSQL" + TrType.Replace("'", "''") + "',C) > 0";
                    System.Console.WriteLine("sqlCommandRPTSQL:" + sqlCommandRPTSQL);
                    RS.Open(sqlCommandRPTSQL);

                    if (!RS.EOF)
                    {
                        strSql = RS.Fields["tempFile"].Value is DBNull ? "" : RS.Fields["tempFile"].Value.ToString();
                        strSql = BosBase.BUtils.AyDeCompress(ref strSql);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Lay xong cau lenh SQL truy van du lieu\r\n");

                    }
                    else
                    {
                        strSql = SqlEInvCreat;
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Chua cau hinh cau lenh SQL truy van du lieu o MD.RptTemps, lấy câu lệnh mặc định!\r\n");
                    }
                    strSql = strSql.Replace("[=DBYEAR]", "2011");
                    strSql = strSql.Replace("[=B]", long.Parse(batch).ToString(CultureInfo.InvariantCulture));
                    strSql = strSql.Replace("[=POS]", POS);
                }
                catch (Exception ex)
                {
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi lay cau lenh SQL truy van du lieu!\r\n" + ex.ToString() + "\r\n");
                    throw new Exception("Loi lay cau lenh SQL o rptSQL");
                }
                finally { if (RS.State != 0) RS.Close(); }
                //lấy thông tin mẫu số ký hiệu hóa đơn tự sinh (nếu có)
                try
                {
                    // Fills the batch, POS and type markers. The type sits inside quotes in the
                    // query, so its own quotes are doubled.
                    string sqlCommand2 = SQLSERI_TNNQ;
                    sqlCommand2 = sqlCommand2.Replace("[=DBYEAR]", "2011");
                    sqlCommand2 = sqlCommand2.Replace("[=B]", long.Parse(batch).ToString(CultureInfo.InvariantCulture));
                    sqlCommand2 = sqlCommand2.Replace("[=POS]", POS);
                    sqlCommand2 = sqlCommand2.Replace("[=TT]", TrType.Replace("'", "''"));

                    System.Console.WriteLine(sqlCommand2);
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " SQLSERI_TNNQ: " + sqlCommand2 + "\r\n");

                    RS.Open(sqlCommand2);
                    if (!RS.EOF)
                    {
                        // This query returns Seri and Pattern, whereas CreateInvoice reads C and N
                        // from EInvSeri.
                        SeriAuto = RS.Fields["Seri"].Value is DBNull ? "" : RS.Fields["Seri"].Value.ToString();
                        TemplateAuto = RS.Fields["Pattern"].Value is DBNull ? "" : RS.Fields["Pattern"].Value.ToString();

                    }

                }
                catch (Exception ex)
                {

                }
                finally { if (RS.State != 0) RS.Close(); }
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " sqlCommand : " + strSql + "!" + "\r\n<br>");

                ret = CreateInvoiceViettelUseIDLog(strSql, TrTab, TemplateAuto, SeriAuto, sbLog);
            }
            catch (Exception ex)
            {
                int status = 1;
                int ercode = 1;
                //Get cau lenh update
                string invkey = this.getInvKey(TrTab, batch, RS);
                // The error update built from the batch's document row; it is empty when that row
                // is missing.
                string sqlCommand3 = this.getSqlUpdate(TrTab, batch, RS);
                sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + "Loi trong khi lay thong so cau hinh E-Invoice ");
                //Ghi cau lenh update vao bang goc ma khong can qua chung tu (NEU BAO LOI T)
                try
                {
                    bool isPrivate = false;
                    string seqName = "";
                    string schemaName = "";
                    string op = "U";
                    long batchNo = long.Parse(batch);
                    databasesys.SQLExec(ref RS, ref sqlCommand3, ref isPrivate, ref seqName, ref schemaName, ref TrTab, ref batchNo, ref op);
                    sbLog.Append("(Da update loi tao vao chung tu goc, ");
                }
                catch
                {
                    sbLog.Append("(Chua update loi tao vao chung tu goc, ");
                    status = 0;
                }
                try
                {
                    sqlCommand3 = "Insert Into EINVLog(B, ercode, reqdate, remark, T, cc, pos, Op, SysU, SysD) " +
                                "Values(" + long.Parse(batch) + ",29," + BOSL.localsetting.SQLgetDate().ToString() + ", N'ERR|29| " + ex.Message.Substring(0, Math.Min(150, ex.Message.Length)).Replace("'", "''") + "' ,2," + COMPANYC + "," + POS + ",'I'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                    bool isPrivate = false;
                    string seqName = "";
                    string schemaName = "";
                    string op = "I";
                    string logTable = "EINVLog";
                    long logBatch = -1;
                    databasesys.SQLExec(ref RS, ref sqlCommand3, ref isPrivate, ref seqName, ref schemaName, ref logTable, ref logBatch, ref op);
                    sbLog.Append("(Da ghi log vao EIvnLog)\r\n" + ex + "\r\n");
                }
                catch
                {
                    ercode = 0;
                    sbLog.Append("(Chua ghi log vào EIvnLog)\r\n" + ex + "\r\n");
                }
                // Same "ERR||||key||false||29||message||status||ercode" layout as CreateInvoice,
                // which createTT_EinvTNNQ splits.
                ret = "ERR||||" + invkey + "||false||29||" + ex.Message + "||" + status + "||" + ercode;
            }
            return ret;
        }


        /// <summary>
        /// Two-step sale flow. The transaction is first recorded through EGASAPI.EGASTTTNNQ, whose
        /// reply must be "OKC" followed by the batch id, the POS date-time and the shift code; then
        /// the invoice is created through the branch chosen by EINVService. Replies are "OK|..." or
        /// "ERRH|..." with batch and shift code, "ERR|..." when the first step fails or no provider
        /// is set, or raw exception text when the invoice step throws.
        /// </summary>
        public string createTT_EinvTNNQ(string trType, string trTab, List<PrZaltalio> listPrZaltalio, string plxid, string mst, string cust, string address, string seller, string email, string httt, string customerCode, string posID, string wShiftID, Connection conn, ref StringBuilder sbLog, decimal txnId, long tranDate, string tranType, string M = "2", long custId = 0)
        {

            /*
                Chuyển dữ liệu sang TT
            */
            EGASAPI.EGASTTTNNQ einv22 = new EGASAPI.EGASTTTNNQ(posID, wShiftID, conn, tranDate, txnId);

            // createZaltalioTransaction receives this instance's user and all sale details; its
            // reply is '|'-separated.
            string httpResult = einv22.createZaltalioTransaction(this.U, trType, 1, trTab, listPrZaltalio, plxid, mst, cust, address, seller, email, httt, customerCode, sbLog, tranType, M, custId);
            string[] retrn = httpResult.Split('|');
            // An "OKC" reply with fewer than four fields makes the indexing below throw out of
            // this method, since it is outside any try.
            string status = retrn[0];
            string MsgID = "";
            string posDateTime = "";
            string wShiftCode1 = "";

            sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response TT " + httpResult + "<br>");
            if (status == "OKC")
            {
                MsgID = retrn[1];
                posDateTime = retrn[2];
                wShiftCode1 = retrn[3];
            }
            else
            {
                // The first step failed, so no invoice is attempted, and its reply is passed back
                // after "ERR|".
                return "ERR|" + httpResult;
            }
            switch (this.EINVService)
            {
                case "VIETTEL":
                case "PIACOM":
                    try
                    {
                        // The new batch id MsgID becomes the batch for invoice creation.
                        string response1 = CreateInvoiceTNNQ(trType, MsgID, trTab, sbLog);
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response E-Invoice " + response1 + "<br>");
                        // Replacing "||" with "|" turns the success text
                        // "RC||123||||true||0||msg||RC" into the fields RC, 123, "", true, 0, msg,
                        // RC, so index 3 is the status. The error text "||||||false||4||msg||"
                        // gives "", "", "", false, 4, msg, "".
                        string[] ret1 = response1.Replace("||", "|").Split('|');
                        string statuseinv = ret1[3];
                        string templateeinv = "";
                        string invoicenumbereinv = "";
                        string qrcodeeinv = "";
                        string messageeinv = "";
                        string errorcodeeinv = "";
                        string retryeinv = "";
                        string resInvKey = "";
                        string resInvNumber = "";
                        string transactionuuid = "";

                        System.Console.WriteLine("response:" + response1);
                        // Only the exact text "true" counts as success.
                        if (statuseinv == "true")
                        {
                            templateeinv = TemplateAuto;
                            invoicenumbereinv = ret1[1];
                            qrcodeeinv = ret1[2];
                            messageeinv = ret1[4];
                            errorcodeeinv = ret1[5];
                            retryeinv = ret1[6];
                            // With that layout, field 1 is the invoice number, the empty field 2
                            // fills the QR slot, and field 6 (the reservation code) fills the
                            // retry slot. TemplateAuto and SeriAuto come from CreateInvoiceTNNQ,
                            // and the key, number and uuid slots stay empty.
                            return "OK|" + MsgID + "|" + wShiftCode1 + "|" + templateeinv + "|" + SeriAuto + "|" + invoicenumbereinv + "|" + qrcodeeinv + "|" + retryeinv + "|" + resInvKey + "|" + resInvNumber + "|" + transactionuuid + "|" + posDateTime;
                        }
                        else
                        {
                            messageeinv = ret1[4];
                            errorcodeeinv = ret1[5];
                            // Field 4 holds the numeric code and field 5 the message text; they
                            // fill the message slot and the error-code slot, in that order.
                            return "ERRH|" + MsgID + "|" + wShiftCode1 + "|" + messageeinv + "|" + errorcodeeinv + "|" + posDateTime;
                        }
                    }
                    catch (Exception ex)
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " ERR1 " + ex.ToString() + ex.StackTrace + "\r");
                        // Any exception, including a reply with too few fields, is returned as its
                        // full text.
                        return ex.ToString();
                    }

                case "VNPT":
                    try
                    {
                        // The VNPT query uses [=BATCH] instead of [=B], and the year is again
                        // fixed to 2011.
                        string sqlcmditem = sql2VNPT;
                        sqlcmditem = sqlcmditem.Replace("[=DBYEAR]", "2011");
                        // MsgID is parsed as a long, so a non-numeric batch id throws and is
                        // returned as text.
                        sqlcmditem = sqlcmditem.Replace("[=BATCH]", long.Parse(MsgID).ToString(CultureInfo.InvariantCulture));
                        sqlcmditem = sqlcmditem.Replace("[=POS]", POS);
                        string ret1;

                        // With no MTT list, every type uses the normal creation. Otherwise
                        // membership is a string.Contains test on the whole configured text, not
                        // on a split list.
                        if (string.IsNullOrEmpty(listTransactionTypeMTT))
                        {
                            ret1 = this.Services.CreateInvoice(trType, MsgID, sqlcmditem, trTab, sbLog);
                        }
                        else
                        {
                            if (listTransactionTypeMTT.Contains(trType))
                                ret1 = this.Services.CreateInvoiceMTT(MsgID, sqlcmditem, trTab, sbLog);
                            else
                                ret1 = this.Services.CreateInvoice(trType, MsgID, sqlcmditem, trTab, sbLog);

                        }
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " Response E-Invoice " + ret1 + "<br>");
                        string[] ret2 = ret1.Split('|');
                        string status1 = ret2[0];
                        string memerpdIEnvoice = "";
                        string result1 = "";
                        string airesult = "";
                        string statuseinv = "";
                        string mTT = "";
                        string errorcodeeinv = "";
                        string retryeinv = "";
                        string appresult = "";
                        string resinvoicenumber = "";
                        string resInvKey = "";

                        // "OKH" marks success. Reply fields 1, 3, 2 and 6 go into positions 3, 5,
                        // 6 and 7 of the result (counting from 0), and the other slots stay empty.
                        if (status1 == "OKH")
                        {
                            result1 = ret2[1];
                            airesult = ret2[3];
                            statuseinv = ret2[2];
                            mTT = ret2[4];
                            errorcodeeinv = ret2[5];
                            retryeinv = ret2[6];
                            return "OK|" + MsgID + "|" + wShiftCode1 + "|" + result1 + "|" + memerpdIEnvoice + "|" + airesult + "|" + statuseinv + "|" + retryeinv + "|" + appresult + "|" + resinvoicenumber + "|" + resInvKey + "|" + posDateTime;
                        }
                        else
                        {
                            // The message and code slots are filled only on the OKH path, so this
                            // reply carries them empty; the provider's text remains in sbLog.
                            return "ERRH|" + MsgID + "|" + wShiftCode1 + "|" + mTT + "|" + errorcodeeinv + "|" + posDateTime;
                        }

                    }
                    catch (Exception ex)
                    {
                        sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " ERR1 " + ex.ToString() + ex.StackTrace + "\r");
                        return ex.ToString();
                    }
                // Any service type other than the three known values gets a fixed error reply.
                default:
                    sbLog.Append(DateTime.Now.ToString("dd-MM-yyyy hh:mm:ss.fff tt 'GMT'z >> ") + " ERR99 " + "\r");
                    return "ERR|KHÔNG có cấu hình NCC";
            }
        }


        /// <summary>
        /// Maps a POS to its company: the company whose code C equals the first three characters of
        /// the POS code, returning its id I. Returns "" when none matches or the query fails; the
        /// internal not-mapped exception is caught and only printed. The caller's recordset is
        /// closed afterwards in every case.
        /// </summary>
        public static string getCompanyIdByPosId(string PosId, Recordset RS)
        {
            try
            {
                string strSqlScript = "SELECT TOP 1 CC.I, CC.C, CC.N from MD.Company CC inner join POS Pos on CC.C = Left(Pos.C,3) And POS.I = " + PosId;
                RS.Open(strSqlScript);
                if (!RS.EOF) return RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                else throw new Exception("Khong map duoc Company tu CHXD (PosId = " + PosId + ")");
            }
            catch (Exception ex)
            {
                System.Console.WriteLine(ex.ToString());
            }
            finally { if (RS.State != 0) RS.Close(); }
            return "";
        }

        /// <summary>
        /// Checks that shift wShiftID is open at time D. A row must exist with WDate ≤ D and D ≤
        /// CloseDate, where a null CloseDate counts as D itself, and its WStatus must be 0. msg is
        /// set only on failure and left unchanged when the shift is open. With WDate 100, CloseDate
        /// null and D 150, the test reads 100 ≤ 150 and 150 ≤ 150, so only WStatus decides.
        /// </summary>
        public static bool WShiftIsOpening(string wShiftID, Recordset RS, long D, ref string msg)
        {
            int wStatusFlag = -1;
            try
            {
                string sql = string.Format("Select WStatus From WShift Where I={0} And WDate <= {1} And {1} <= COALESCE(CloseDate,{1})", wShiftID, D);
                RS.Open(sql);
                if (!RS.EOF)
                {
                    wStatusFlag = RS.Fields["WStatus"].Value is DBNull ? -1 : int.Parse(RS.Fields["WStatus"].Value.ToString());
                    if (wStatusFlag != 0) msg = "Ca tại ZALTALIO đang đóng!";
                }
                else msg = "Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.";
            }
            catch
            {
                msg = "Kiểm tra ca gặp lỗi!";
            }
            finally { if (RS.State != 0) RS.Close(); }
            return wStatusFlag == 0;

        }

        /// <summary>
        /// Cancels the invoices of one or more comma-separated batches, each inside its own try so
        /// one failure does not stop the rest. For each batch it reads the latest T_HIST version,
        /// queries the provider by transaction id, and then records an already cancelled invoice,
        /// sends the cancel request, or records the error, updating U4 on that row. It writes an
        /// EINVLog row with operation 'D' and returns "code||message&lt;/br&gt;" per batch,
        /// concatenated.
        /// </summary>
        public string CancelInvoiceLogUseID(string delBatch, string ReferenceDesc, System.Text.StringBuilder log)
        {

            long ercode = -1;
            string httpResult = "";
            string messageErr = "";
            string ret = "";
            string sqlCommandUpdateT = "";
            string[] DBatch = delBatch.Split(',');
            foreach (string batchD in DBatch)
            {
                string ret1 = "";
                try
                {
                    // Each part is parsed as a long, so a non-numeric part fails only its own
                    // batch, in the catch below.
                    string batchNo = long.Parse(batchD).ToString(CultureInfo.InvariantCulture);
                    // The join keeps the row version with the highest SysV for the batch. Coalesce
                    // maps a null U4 to -1, so only rows whose U4 is -2, -3, 0, 3, 4 or 5 can be
                    // cancelled.
                    string sqlCommandtk = "Select N, I As InvID, D As InvDate, i11 As InvSeri, U4,i12 As InvNumber,D As IssueDate, TR.TT from T_HIST TR" +
                                            @" Inner Join (select B, max(sysV)sysv from T_Hist where B = " + batchNo + @" GROUP BY B)dub1 On dub1.SysV = TR.SysV
                                                Where Left(WaterClass,3)='333' And Coalesce(U4,-1) in (-2,-3,0,3,4,5) And TR.B =" + batchNo;
                    log.Append(sqlCommandtk);
                    RS.Open(sqlCommandtk);

                    string RefKey1 = "0";
                    string invSeries = "";
                    string invNumber = "";
                    string invCode = "";
                    string invEinvUrl = "";
                    string invUrl = "";
                    string mTn = "";
                    string invMa = "";
                    string invDate = "";
                    long WShiftUpdT = 0;
                    // Every status update in this method targets T_HIST, not the yearly table.
                    string TableNameT = "T_HIST";
                    if (!RS.EOF)
                    {
                        mTn = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                        RefKey1 = RS.Fields["InvID"].Value is DBNull ? "0" : RS.Fields["InvID"].Value.ToString();
                        invSeries = RS.Fields["InvSeri"].Value is DBNull ? "" : RS.Fields["InvSeri"].Value.ToString();
                        invNumber = RS.Fields["InvNumber"].Value is DBNull ? "" : RS.Fields["InvNumber"].Value.ToString();
                        invMa = RS.Fields["TT"].Value is DBNull ? "" : RS.Fields["TT"].Value.ToString();
                        invCode = invSeries + invNumber;
                        invDate = RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString();
                        string invDateStr = Utils.DateTimeStrSecond(RS.Fields["InvDate"].Value is DBNull ? "" : RS.Fields["InvDate"].Value.ToString());
                        // The document date becomes additionalReferenceDate in the cancel body,
                        // formatted for V2 or V1.
                        invUrl = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utils.ViettelDateTimeV2(invDateStr, sbLog) : ViettelDateTime(invDateStr);

                        string invIssueDate = Utils.DateTimeStrSecond(RS.Fields["IssueDate"].Value is DBNull ? "" : RS.Fields["IssueDate"].Value.ToString());
                        invEinvUrl = this.serviceVersion == VIETTEL_SERVICE_VERSION.V2 ? Utils.ViettelDateTimeV2(invIssueDate, sbLog) : ViettelDateTime(invIssueDate);

                        string contentType = "application/x-www-form-urlencoded";
                        string request = "";

                        // Same authentication choice as elsewhere: a token for V2, a basic header
                        // for V1.
                        if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                        {
                            string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                            try
                            {
                                httpResult = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                                log.AppendLine("Msg Token: " + messageErr);
                                SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(httpResult);
                                request = "access_token=" + resultToken.access_token;
                            }
                            catch (Exception ex)
                            {
                                log.AppendLine("Có lỗi xảy ra khi lấy Token (" + this.endPointToken + "): " + this.user + " [" + ex.Message + "]");

                                if (RS.State != 0) RS.Close();
                                sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                                // A token failure marks the row U4 = -3 and throws, which ends
                                // this batch in the catch below.
                                DBUtils.SQLExec(ref RS, ref sqlCommandUpdateT, true, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TableNameT, ref WShiftUpdT, "U");
                                throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");
                            }
                        }
                        else
                        {
                            request = CreateRequest.Base64Encode(this.user + ":" + this.password);
                        }

                    
                        // The padded row id must match the id the invoice was created with for the
                        // search to find it.
                        String Transactionuuid = GenerateUUID(RefKey1);
                        System.Console.WriteLine(Transactionuuid);
                        String requestData2 = "supplierTaxCode=" + HttpUtility.UrlEncode(this.taxCode) + "&transactionUuid=" + HttpUtility.UrlEncode(Transactionuuid);
                        log.AppendLine("URL: " + this.searchInvoiceByTransactionUuid);
                        log.AppendLine("User: " + this.user);
                        log.AppendLine("Pass: ******");
                        log.AppendLine("Head: ******");
                        log.AppendLine("Data: " + requestData2);
                        string httpResult1 = CreateRequest.webRequest(this.searchInvoiceByTransactionUuid, requestData2, request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                        SInvoice.Model.ResponseSearchbytransactionUid par = new SInvoice.Model.ResponseSearchbytransactionUid();
                        
                        try
                        {
                            // A reply that does not parse as the search model also marks U4 = -3
                            // and ends the batch.
                            par = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.ResponseSearchbytransactionUid>(httpResult1);
                            Console.WriteLine(par?.ToString() + "_" + par.description);

                        }
                        catch (Exception ex)
                        {
                            if (RS.State != 0) RS.Close();
                            sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                            DBUtils.SQLExec(ref RS, ref sqlCommandUpdateT, true, ref DBUtils.SEQUENCE_NAME, ref DBUtils.SCHEMA_NAME, ref TableNameT, ref WShiftUpdT, "U");

                            throw new Exception("Không giải mã được kết quả EINV trả về transactionid ! (kiểm tra lại input request) ");
                        }

                        bool temp1 = false;
                        try
                        {
                            // Same cancelled-status test as in CreateInvoiceSQLUseIDLog; any
                            // failure leaves it false.
                            temp1 = par.result[0].status.Equals("Hóa đơn xóa bỏ", StringComparison.CurrentCultureIgnoreCase);
                        }
                        catch
                        {

                        }



                        if (temp1)
                        {
                            // trung hóa đơn xóa
                            ercode = 0;
                            ret1 = mTn + ": Hoá đơn điện tử " + invCode + " đã huỷ. ";
                            // An invoice already cancelled at the provider counts as done: U4 = 0
                            // and code 0.
                            sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = 0 Where I In (" + RefKey1 + ") And ET = 3";

                        }
                        else
                        {
                            // A null errorCode means the invoice exists and is not cancelled, so
                            // the cancel request is sent.
                            if (par.errorCode == null)
                            {
                                try
                                {
                                    // The provider's issue date becomes strIssueDate. For V1 it is
                                    // reformatted from "yyyy-MM-dd HH:mm:ss" to "yyyyMMddHHmmss",
                                    // and a failure keeps the locally formatted date.
                                    invEinvUrl = par.result[0].issueDate;
                                    if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                                        invEinvUrl = ViettelDateTimeV1(invEinvUrl);
                                }
                                catch
                                {

                                }

                                invCode = invSeries + invNumber;

                                // Form-encoded cancel body: tax code, series plus number, issue
                                // date, the caller's description after "Desc: ", and the document
                                // date.
                                string requestData3 = "supplierTaxCode=" + HttpUtility.UrlEncode(this.taxCode) + "&invoiceNo=" + HttpUtility.UrlEncode(invCode) + "&strIssueDate=" + HttpUtility.UrlEncode(invEinvUrl) + "&additionalReferenceDesc=" + HttpUtility.UrlEncode("Desc: " + ReferenceDesc) + "&additionalReferenceDate=" + HttpUtility.UrlEncode(invUrl);
                                // Only 'PIACOM' needs the template code; every other type sends
                                // the body unchanged.
                                switch (this.EINVService)
                                {
                                    case "PIACOM":
                                        string templateCode = "";
                                        try
                                        {
                                            // Looks up the pattern effective on the document date
                                            // for this POS and TT, using the same selection as
                                            // SQLSERI_TNNQ but with the date and the TT id
                                            // inserted directly.
                                            string sqlcmdseri = @"With  SR As (                                                                                                                Select IM.N As Pattern, IM.C As Seri, IM.I As SeriId,                                                              ExtIM.N As ExtPattern, ExtIM.C As ExtSeri, ExtIM.I As ExtSeriId,                                                   ES.POS, ES.TT, ESG.I As SeriGrpId,                                                                                 Case When ES.EffDate IS NOT NULL And ES.EffDate > ESM.EffDate Then ES.EffDate Else ESM.EffDate End As EffDate      From EInvSeriMaster ESM                                                                                        	Inner Join InvMaster IM On ESM.Seri=IM.I                                                                            Left Join InvMaster ExtIM On ESM.ExtSeri=ExtIM.I                                                                   Inner Join EInvSeriGrp ESG On ESG.I=ESM.SeriGrp                                                                    Inner Join EInvSeri_Remake ES On ESG.I=ES.SeriGrp                                                                  Where ESG.Status=0 And ES.POS=" + POS + @"                                                                 ),                                                                                                                 MD As (                                                                                                            	Select POS, TT, Max(EffDate) As EffDate                                                                         	From SR                                                                                                         	Where EffDate <= " + invDate + @"                                                                                 	Group By POS, TT                                                                                                )                                                                                                                  Select Top 1 Pattern, Seri, SeriId, ExtPattern                                                                     From SR                                                                                                            Inner Join MD On SR.POS=MD.POS And SR.TT=MD.TT And SR.EffDate=MD.EffDate                                           Where SR.TT=" + invMa;
                                            log.Append(sqlcmdseri);
                                            RS2.Open(sqlcmdseri);
                                            if (!RS2.EOF)
                                            {
                                                templateCode = RS2.Fields["Pattern"].Value is DBNull ? "" : RS2.Fields["Pattern"].Value.ToString();

                                            }
                                            else
                                            {
                                                // With no pattern found, templateCode stays empty
                                                // and the cancel is still sent; the message and
                                                // update set here are replaced once the reply is
                                                // read.
                                                ret1 = "Không lấy được mẫu hóa đơn khi xóa";
                                                sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";

                                            }
                                            RS2.Close();
                                        }
                                        catch (Exception ex)
                                        {
                                            if (RS.State != 0) RS.Close();
                                            sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                                            if (sqlCommandUpdateT != "")
                                            {
                                                try
                                                {
                                                    bool isPrivate = false;
                                                    string seqName = "";
                                                    string schemaName = "";
                                                    string op = "U";
                                                    long updBatch = WShiftUpdT;
                                                    databasesys.SQLExec(ref RS, ref sqlCommandUpdateT, ref isPrivate, ref seqName, ref schemaName, ref TableNameT, ref updBatch, ref op);

                                                }
                                                catch (System.Exception xe)
                                                {

                                                    log.AppendLine(xe.ToString());
                                                }
                                            }
                                            // A lookup failure marks U4 = -3 at once and ends the
                                            // batch.
                                            throw new Exception("Không lấy được mẫu số khi xóa");
                                        }
                                        finally { if (RS2.State != 0) RS2.Close(); }
                                        // The template code is appended URL-encoded, like the
                                        // other form fields.
                                        requestData3 += "&templateCode=" + HttpUtility.UrlEncode(templateCode);
                                        break;

                                }

                                log.AppendLine("URL: " + this.endPointCancel);
                                log.AppendLine("User: " + this.user);
                                log.AppendLine("Pass: ******");
                                log.AppendLine("Head: ******");
                                log.AppendLine("Data: " + requestData3);
                                // The reply is logged in full before parsing.
                                string httpResult2 = CreateRequest.webRequest(this.endPointCancel, requestData3, request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                                log.AppendLine("Response: " + httpResult2);
                                SInvoice.Model.Response res = new SInvoice.Model.Response();
                                try
                                {
                                    res = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.Response>(httpResult2);
                                    Console.WriteLine(res);

                                }
                                catch (Exception ex)
                                {
                                    if (RS.State != 0) RS.Close();
                                    sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                                    if (sqlCommandUpdateT != "")
                                    {
                                        try
                                        {
                                            bool isPrivate = false;
                                            string seqName = "";
                                            string schemaName = "";
                                            string op = "U";
                                            long updBatch = WShiftUpdT;
                                            databasesys.SQLExec(ref RS, ref sqlCommandUpdateT, ref isPrivate, ref seqName, ref schemaName, ref TableNameT, ref updBatch, ref op);

                                        }
                                        catch (System.Exception xe)
                                        {

                                            log.AppendLine(xe.ToString());
                                        }
                                    }
                                    // A reply that does not parse as a Model.Response marks U4 =
                                    // -3 and ends the batch.
                                    throw new Exception("Không giải mã được kết quả EINV trả về! (kiểm tra lại input request) ");
                                }
                                finally { if (RS.State != 0) RS.Close(); }
                                // CheckError turns the reply into a message and sets ercode.
                                messageErr = CheckError(res, ref ercode);
                                // An empty errorCode means the cancel succeeded: U4 = 0 and code
                                // 0.
                                if (string.IsNullOrEmpty(res.errorCode))
                                {
                                    ercode = 0;
                                    ret1 = mTn + ": Hủy hóa đơn điện tử " + invCode + " thành công. ";
                                    string UpdDateTimeString = "" + BOSL.localsetting.AyDate();
                                    long UpdDateTime = BOSL.localsetting.DateParse(ref UpdDateTimeString);
                                    sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = 0  Where I In (" + RefKey1 + ") And ET = 3";
                                }
                                else
                                {
                                    ret1 = mTn + ": Hủy hóa đơn điện tử lỗi: " + messageErr + res.errorCode;

                                    // Both branches write U4 = -3. The message combines
                                    // CheckError's text and the raw error code.
                                    if ((ercode == 20) || (res.code == "400" && res.message == "INVOICE_NULL"))
                                    {
                                        sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                                        
                                    }
                                    else
                                        sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                                }
                            }
                            else if (par.errorCode == "ERROR")
                            {
                                ret1 = par.errorCode + "_" + par.description;
                                // A search error marks the row -3, with the provider's code and
                                // description as message.
                                sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = -3 Where I In (" + RefKey1 + ") And ET = 3";
                            }
                            else if (par.errorCode == "INVOICE_NOT_EXIST")
                            {
                                ret1 = par.errorCode + "_" + par.description;
                                // A provider answer that the invoice does not exist clears U4 to
                                // null.
                                sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = null Where I In (" + RefKey1 + ") And ET = 3";
                            }
                            else
                            {
                                // Any other search error also clears U4, but reports code 0.
                                ercode = 0;
                                ret1 = ": không tìm thấy hóa đơn trên EINV" + par.errorCode + "_" + par.description;
                                sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = null Where I In (" + RefKey1 + ") And ET = 3";
                            }
                        }

                    }
                    else
                    {
                        // No eligible T_HIST row: code 99, the query text in the message, and the
                        // update runs with the default id "0".
                        ercode = 99;
                        ret1 = "Lỗi hủy: Không tìm thấy chứng từ cần hủy Trong Zaltalio!  " + sqlCommandtk;
                        sqlCommandUpdateT = "Update " + TableNameT + " Set U4 = null Where I In (" + RefKey1 + ") And ET = 3";

                    }
                    if (RS.State != 0) RS.Close();
                    

                    if (sqlCommandUpdateT != "")
                    {
                        try
                        {
                            bool isPrivate = false;
                            string seqName = "";
                            string schemaName = "";
                            string op = "U";
                            long updBatch = WShiftUpdT;
                            // Update failures are only logged; the log insert below still runs.
                            databasesys.SQLExec(ref RS, ref sqlCommandUpdateT, ref isPrivate, ref seqName, ref schemaName, ref TableNameT, ref updBatch, ref op);

                        }
                        catch (System.Exception e)
                        {

                            log.AppendLine(e.ToString());
                        }
                    }

                    //Ghi log
                    try
                    {
                        // One EINVLog row per batch with operation 'D', the code, and the message
                        // with quotes doubled.
                        string insSql = "Insert Into EINVLog(B,ercode,reqdate,remark,T,cc,pos,Op,SysU,SysD)  Values(" + batchNo + "," + ercode.ToString() + "," + BOSL.localsetting.SQLgetDate().ToString() + ",N'" + ret1.Replace("'", "''") + "', 2," + COMPANY + "," + POS + ",'D'," + U + "," + BOSL.localsetting.SQLgetDate().ToString() + ")";

                        bool isPrivate = false;
                        string seqName = "";
                        string schemaName = "";
                        string op = "I";
                        string logTable = "EINVLog";
                        long logBatch = -1;
                        databasesys.SQLExec(ref RS, ref insSql, ref isPrivate, ref seqName, ref schemaName, ref logTable, ref logBatch, ref op);

                    }
                    catch (System.Exception e)
                    {

                        log.AppendLine(e.ToString());
                    }

                }
                catch (Exception ex)
                {
                    // The per-batch catch reports the message, then marks the batch's '333' row U4
                    // = -3 only where U4 is still null.
                    ret1 = "Hủy hóa đơn điện tử lỗi: " + ex.Message;
                    log.Append(ex);
                    try
                    {
                        // cập nhật lại trạng thái chưa có hóa đơn là -3 / Tạo hóa đơn lỗi 
                        if (RS.State != 0)
                            RS.Close();
                        // The batch is parsed again here; a non-numeric part throws inside this
                        // recovery and is only logged.
                        string updSql = "Select * From T_HIST Where ET=3 And Left(WaterClass,3) = '333' And B = " + long.Parse(batchD);
                        RS.Open(updSql);
                        if (!RS.EOF)
                        {

                            string Inv2 = RS.Fields["I"].Value is DBNull ? "0" : RS.Fields["I"].Value.ToString();
                            long batch;
                            long.TryParse(Inv2, out batch);
                            if (RS.State != 0) RS.Close();
                            string sqlCommandUpdate = "Update T_HIST Set U4 = -3 Where I In (" + batch.ToString() + ") And ET = 3 And U4 is null";
                            bool isPrivate = false;
                            string seqName = "";
                            string schemaName = "";
                            string op = "U";
                            string histTable = "T_HIST";
                            long delBatchNo;
                            long.TryParse(batchD, out delBatchNo);
                            databasesys.SQLExec(ref RS, ref sqlCommandUpdate, ref isPrivate, ref seqName, ref schemaName, ref histTable, ref delBatchNo, ref op);
                        }
                    }
                    catch (Exception ex1)
                    {
                        log.AppendLine(ex1.ToString());
                    }

                }
                finally
                {
                    if (RS.State != 0) RS.Close();
                }
                // Each batch appends "code||message</br>", so two batches produce two such
                // segments in order.
                ret += ercode + "||" + ret1 + "</br>";
            }
            return ret;
        }


        //VIETTEL USE ID   
        //Thêm lấy phản hồi hóa đơn POS
        public SInvoice.Model.ResponseGetListData GetListInvoiceDataControlUseID(string fromdate, string todate)
        {
            // Same as GetListInvoiceDataControl, except that a reply containing "ERR" anywhere
            // returns the empty response object without parsing.
            SInvoice.Model.ResponseGetListData res = new SInvoice.Model.ResponseGetListData();
            string httpResult = "";
            string messageErr = "";
            long ercode = -1;
            string request = "";

            if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
            {
                string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                try
                {
                    string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                    SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                    request = "access_token=" + resultToken.access_token;
                }
                catch (Exception ex)
                {
                }
            }
            else
            {
                request = CreateRequest.Base64Encode(this.user + ":" + this.password);
            }
            string contentType = "application/json";
            try
            {
                GetListInvoiceDataControIInfo GetInfo = new GetListInvoiceDataControIInfo();
                GetInfo.supplierTaxCode = this.taxCode;
                GetInfo.fromDate = fromdate;
                GetInfo.toDate = todate;
                System.Console.WriteLine(Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo));
                httpResult = CreateRequest.webRequest(this.endPointGetListInvoiceDataControl, Newtonsoft.Json.JsonConvert.SerializeObject(GetInfo), request, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                // A plain substring test on the raw reply; the local ercode set here does not
                // reach the caller.
                if (httpResult.Contains("ERR"))
                {
                    ercode = 1;
                    return res;
                }
                res = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.ResponseGetListData>(httpResult);
                if (res.lstInvoiceBO.Count == 0)
                    res.lstInvoiceBO = res.invoices;
                return res;
            }
            catch (Exception ex)
            {
                return res;
            }
        }

        /// <summary>
        /// Same mapping as GetZaltalioData plus the ID column. RS is closed inside the try on
        /// success and in the catch before rethrowing, because there is no finally.
        /// </summary>
        public List<DataDSInfo> GetZaltalioDataUseID(string szsql, string fromdate, string todate)
        {
            List<Model.DataDSInfo> listInvoiceInfo = new List<Model.DataDSInfo>();
            System.Console.WriteLine(listInvoiceInfo.Count);

            RS.Open(szsql);
            try
            {
                while (!RS.EOF)
                {
                    SInvoice.Model.DataDSInfo DataDSInfo = new Model.DataDSInfo();
                    DataDSInfo.id = RS.Fields["ID"].Value is DBNull ? "" : RS.Fields["ID"].Value.ToString();
                    DataDSInfo.batch = RS.Fields["B"].Value is DBNull ? "" : RS.Fields["B"].Value.ToString();
                    DataDSInfo.searchID = RS.Fields["searchID"].Value is DBNull ? "" : RS.Fields["searchID"].Value.ToString();
                    DataDSInfo.posn = RS.Fields["POSN"].Value is DBNull ? "" : RS.Fields["POSN"].Value.ToString();
                    DataDSInfo.seriNo = RS.Fields["SeriNo"].Value is DBNull ? "" : RS.Fields["SeriNo"].Value.ToString();
                    DataDSInfo.InvNo = RS.Fields["InvNo"].Value is DBNull ? "" : RS.Fields["InvNo"].Value.ToString();
                    DataDSInfo.g_S = !(RS.Fields["G_S"].Value is DBNull) ? long.Parse(RS.Fields["G_S"].Value.ToString()) : 0;
                    DataDSInfo.print = RS.Fields["PR"].Value is DBNull ? "" : RS.Fields["PR"].Value.ToString();
                    listInvoiceInfo.Add(DataDSInfo);
                    RS.MoveNext();
                }
                if (RS.State != 0) RS.Close();
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine(e);
                if (RS.State != 0) RS.Close();
                throw;
            }
            return listInvoiceInfo;
        }

        public string RepresentationFileLog(string invoiceNo,
            string templateCode,
            string batch, StringBuilder sb)
        {
            long ercode = -1;
            string messageErr = "";
            string httpResult = "";
            string TableNameT = "T2011";
            string invKey = "";
            // batch is parsed with long.Parse outside the try, so non-numeric text throws out of
            // the method.
            string sqlcmd = "Select * From " + TableNameT +
                                        " Where ET=3 " +
                                        "And Left(WaterClass,3) = '333' " +
                                        "And B = " + long.Parse(batch);
            // Opened outside the try, so a query failure also propagates to the caller.
            RS.Open(sqlcmd);
            if (!RS.EOF)
            {

                invKey = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
            }

            if (RS.State != 0) RS.Close();
            string ret = "";
            try
            {
                string contentType = "application/json";
                string head = "";

                // Same authentication choice as elsewhere; a token failure becomes an "01||" reply
                // through the catch.
                if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                {
                    string jsonParams = "{\"username\":\"" + this.user + "\",\"password\":\"" + this.password + "\"}";
                    try
                    {
                        string resToken = CreateRequest.webRequestgetToken(this.endPointToken, jsonParams, this.timeOut, ref messageErr);
                        sb.AppendLine("Msg Token: " + messageErr);

                        SInvoice.Model.responseGetAccessToken resultToken = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.responseGetAccessToken>(resToken);
                        head = "access_token=" + resultToken.access_token;

                    }
                    catch (Exception ex)
                    {
                        sb.AppendLine("Có lỗi xảy ra khi lấy Token (" + this.endPointToken + "): " + this.user + " [" + ex.Message + "]");
                        throw new Exception("Có lỗi xảy ra khi lấy Token. Kiểm tra lại tài khoản đăng nhập");
                    }
                }
                else
                {
                    head = CreateRequest.Base64Encode(this.user + ":" + this.password);
                }

                RepresentationFile representationFile = new RepresentationFile();
                representationFile.supplierTaxCode = this.taxCode;
                representationFile.invoiceNo = invoiceNo;
                representationFile.templateCode = templateCode;
                representationFile.transactionUuid = GenerateUUID(invKey);
                representationFile.fileType = "PDF";
                string pJsonParams = Newtonsoft.Json.JsonConvert.SerializeObject(representationFile);
                sb.Append("jsonParam: " + pJsonParams + "\n");
                string pHttpResult = CreateRequest.webRequest(this.endPointRepresentationFile, pJsonParams, head, "POST", contentType, this.timeOut, ref messageErr, this.serviceVersion);
                sb.Append("httpResult: " + pHttpResult + "\n");
                // A reply that is not a Model.Response throws and becomes an "01||" reply.
                SInvoice.Model.Response res = Newtonsoft.Json.JsonConvert.DeserializeObject<SInvoice.Model.Response>(pHttpResult);
                if (string.IsNullOrEmpty(res.errorCode) || res.errorCode == "200")
                {
                    // fileToBytes is passed on exactly as the service returned it.
                    ret = "00||" + res.fileToBytes;
                }
                else
                {
                    ret = "01||In hóa đơn lỗi: " + res.errorCode;
                }
            }
            catch (Exception ex)
            {
                sb.Append("Exception: " + ex + "\n");
                ret = ret = "01||In hóa đơn lỗi: " + ex.Message;
            }
            return ret;
        }

        //HÀM NÀY ĐỂ GET BATCH SANG MÃ UUID CHO VIETTEL
        private string GenerateUUID(string batch)
        {
            // Left-pads the key with zeros to ten characters, so "4567" becomes "0000004567". A
            // key of ten or more characters comes back unchanged, because the loop count is then
            // zero or negative.
            int bLenght = 10 - batch.Length;
            for (int i = 0; i < bLenght; i++)
            {
                batch = "0" + batch;
            }
            return batch;

        }

        /// <summary>
        /// Prepares text for a quoted SQL literal: null becomes "" and each single quote is
        /// doubled, so a'b becomes a''b.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        //HÀM SINH LỖI ERROR COI TRONG TÀI LIỆU
        private string CheckError(SInvoice.Model.Response res, ref long ercode)
        {
            // Maps a service reply to a message and a numeric ercode. For V1, errorCode selects a
            // fixed message and code: null or "SUCCESS" gives 0, and an unknown code becomes both
            // the message and 9999. For V2, the message is the data text, overridden by the error
            // text when both exist, and ercode is the numeric code field, or 9999 when it is
            // missing or not a number; a code of "400" gives 400.
            string messageErr = string.Empty;
            if (this.serviceVersion == VIETTEL_SERVICE_VERSION.V1)
            {
                switch (res.errorCode)
                {
                    case null:
                    case "SUCCESS":
                        messageErr = "Thành công! ";
                        ercode = 0;
                        break;
                    case "DONOT_HAVE_PERMISSION":
                        messageErr = "Tài khoản đăng nhập sai hoặc không có quyền! ";
                        ercode = 1;
                        break;
                    case "TEMPLATE_NOT_FOUND":
                        messageErr = "Mẫu hóa đơn không đúng! ";
                        ercode = 2;
                        break;
                    case "OUT_OF_INVOICE_NO":
                        messageErr = "Hết số hóa đơn, chuyển sang seri hóa đơn dự phòng! ";
                        ercode = 3;
                        break;
                    case "INVOICE_ISSUED_DATE_OVER_CURRENT_TIME":
                        messageErr = "Ngày lập hóa đơn không được vượt quá ngày hiện tại! ";
                        ercode = 4;
                        break;
                    case "INVOICE_ISSUED_DATE_INVALID":
                        messageErr = "Ngày lập hóa đơn không hợp lệ! ";
                        ercode = 5;
                        break;
                    case "PAYMENT_TYPE_NAME_NULL":
                        messageErr = "Loại thanh toán không được để trống! ";
                        ercode = 6;
                        break;
                    case "SUM_OF_TOTAL_LINE_AMOUNT_WITHOUT_TAX_NULL":
                        messageErr = "Tổng tiền trước thuế không được bỏ trống! ";
                        ercode = 7;
                        break;
                    case "TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL":
                        messageErr = "Tổng tiền sau thuế bằng chữ không được để trống! ";
                        ercode = 8;
                        break;
                    case "TOTAL_AMOUNT_WITHOUT_TAX_NULL":
                        messageErr = "Tổng tiền sau thuế không được để trống! ";
                        ercode = 9;
                        break;
                    case "TOTAL_TAX_AMOUNT_NULL":
                        messageErr = "Tổng tiền thuế không được để trống! ";
                        ercode = 10;
                        break;
                    case "NO_RECORD_FOUND":
                        messageErr = "Không tìm thấy hóa đơn điện tử trên EInvoice! ";
                        ercode = 20;
                        break;
                    case "1002":
                        messageErr = "Mã số thuế không hợp lệ! ";
                        ercode = 21;
                        break;
                    case "0001":
                        messageErr = "Số hóa đơn không được bỏ trống! ";
                        ercode = 22;
                        break;
                    case "0002":
                        messageErr = "Số hóa đơn không hợp lệ! ";
                        ercode = 23;
                        break;
                    case "0003":
                        messageErr = "Không có thông tin loại tiền tệ của hóa đơn trong bản tin lập hóa đơn! ";
                        ercode = 24;
                        break;
                    case "1520":
                        messageErr = "Mã số thuế của chi nhánh không hợp lệ! ";
                        ercode = 25;
                        break;
                    case "0060":
                        messageErr = "Ngày phát hành không hợp lệ! ";
                        ercode = 26;
                        break;
                    case "0500":
                        messageErr = "Có lỗi xảy ra với server! ";
                        ercode = 500;
                        break;
                    case "0422":
                        messageErr = "Dữ liệu không thể xử lý! ";
                        ercode = 422;
                        break;
                    case "0400":
                        messageErr = "Dữ liệu đầu vào sai! ";
                        ercode = 400;
                        break;
                    case "0503":
                        messageErr = "Dịch vụ gián đoạn! ";
                        ercode = 503;
                        break;
                    case "0405":
                        messageErr = "Định dạng ngày lập hóa đơn không hợp lệ! ";
                        ercode = 405;
                        break;
                    case "PASSWORD_NOT_FOUND":
                        messageErr = "Tên đăng nhập hoặc mật khẩu sai! ";
                        ercode = 600;
                        break;
                    case "1513":
                        messageErr = "Mã mẫu hóa đơn không hợp lệ! ";
                        ercode = 1513;
                        break;
                    case "1516":
                        messageErr = "Dải hóa đơn không tồn tại! ";
                        ercode = 1516;
                        break;
                    case "1066":
                        messageErr = "Mã số thuế không hoạt động! ";
                        ercode = 1066;
                        break;
                    case "BUYER_PHONE_NUMBER_INVALID":
                        messageErr = "Số điện thoại người mua không hợp lệ!";
                        ercode = 1067;
                        break;
                    case "INVOICE_INVALID":
                        messageErr = "INVOICE_INVALID!";
                        ercode = 1068;
                        break;
                    case "TRANSACTION_IS_BEING_PROCESSED":
                        messageErr = "Máy chủ Viettel đang bảo trì nâng cấp hệ thống. Vui lòng thử lại sau!";
                        ercode = 1069;
                        break;
                    case "1010":
                    case "BUYER_EMAIL_INVALID":
                        messageErr = "Địa chỉ email không hợp lệ!";
                        ercode = 1010;
                        break;
                    default:
                        messageErr = res.errorCode;
                        ercode = 9999;
                        break;
                }
            }
            else
            {
                // The error text is assigned second, so it wins when both texts are present.
                if (res.data != null) messageErr = res.data;
                if (res.error != null) messageErr = res.error;
                if (!long.TryParse(res.code, out ercode)) ercode = 9999;
            }

            return messageErr;
        }

        //HÀM CHUYỂN LỖI THỜI GIAN CHO VIETTEL
        public string ViettelDateTime(string AYDate)
        {
            // Parses a day/month/year text using the current culture and returns yyyyMMddHHmmss.
            // The time part is always 000000, and any other shape throws FormatException.
            System.DateTime dt = DateTime.ParseExact(AYDate, "d/M/yyyy", null);
            return String.Format("{0:yyyyMMddHHmmss}", dt);
        }

        public string ViettelDateTimeV1(string issueDate)
        {
            // Reformats the provider's "yyyy-MM-dd HH:mm:ss" text to the compact yyyyMMddHHmmss
            // form; other shapes throw.
            DateTime dt = DateTime.ParseExact(issueDate, "yyyy-MM-dd HH:mm:ss", null);
            return String.Format("{0:yyyyMMddHHmmss}", dt);
        }

        /// <summary>
        /// Splits a packed numeric date-time by successive whole division. The quotient by 35942400
        /// plus 1976 is the year; the remainder's quotients by 2764800, 86400, 3600 and 60 are
        /// month, day, hour and minute, and seconds are dropped. Returns
        /// "yyyy-MM-ddTHH:mm:00+07:00", or "" for DBNull. The VisualBasic late-bound operators
        /// accept any boxed number, and Conversion.Int rounds down.
        /// </summary>
        public static string DateTimeStrVN(object tmp)
        {
            if (tmp is DBNull) return "";

            int _Y = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 35942400L)));
            // Each step subtracts the whole units already taken, so the next division works on the
            // remainder. A remainder of 90061 after the month step gives day 1, hour 1 and minute
            // 1.
            tmp = Operators.SubtractObject(tmp, checked(_Y * 35942400L));
            int _M = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 2764800)));
            tmp = Operators.SubtractObject(tmp, checked(_M * 2764800));
            int _D = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 86400)));
            tmp = Operators.SubtractObject(tmp, checked(_D * 86400));
            int _h = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 3600)));
            tmp = Operators.SubtractObject(tmp, checked(_h * 3600));
            int _m = Conversions.ToInteger(Conversion.Int(Operators.DivideObject(tmp, 60)));
            _Y = checked(_Y + 1976);
            // Month, day and hour get a leading zero below 10; the minute is padded with
            // Right("0"+m, 2); the year is not padded.
            return Conversions.ToString(_Y) + "-" + ((_M < 10) ? ("0" + Conversions.ToString(_M)) : Conversions.ToString(_M)) + "-" + ((_D < 10) ? ("0" + Conversions.ToString(_D)) : Conversions.ToString(_D)) + "T" + ((_h < 10) ? ("0" + Conversions.ToString(_h)) : Conversions.ToString(_h)) + ":" + Strings.Right("0" + Conversions.ToString(_m), 2) + ":00+07:00";

        }

        /// <summary>
        /// Turns a packed date into epoch milliseconds for V2. DateTimeStr gives "yyyy/MM/dd
        /// HH:mm:00", which is parsed and measured from the Unix epoch; DateTime subtraction
        /// ignores Kind, so the wall-clock reading counts as UTC. Then 25200000 ms (seven hours) is
        /// taken off, so a reading seven hours past the epoch yields "0". A null input throws,
        /// because its empty text cannot be parsed.
        /// </summary>
        public static string TotalMilliseconds(object longDate)
        {
            string rs = (((long)DateTime.ParseExact(DateTimeStr(longDate), "yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture).Subtract(new System.DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds - 25200000) + "");
            return rs;
        }

        /// <summary>
        /// Same decomposition as DateTimeStrVN, done in long and int arithmetic, producing
        /// "yyyy/MM/dd HH:mm:00" for TotalMilliseconds; null gives "".
        /// </summary>
        public static string DateTimeStr(object longDate)
        {
            if (longDate == null) return "";

            // The value goes through its text form, so any boxed integer type works, but text that
            // is not a whole number throws.
            long tmp = long.Parse(longDate.ToString());
            int _Y = (int)(tmp / 35942400);
            tmp -= _Y * 35942400;
            int _M = (int)(tmp / 2764800);
            tmp -= _M * 2764800;
            int _D = (int)(tmp / 86400);
            tmp -= _D * 86400;
            int _h = (int)(tmp / 3600);
            tmp -= _h * 3600;
            int _m = (int)(tmp / 60);
            _Y = _Y + 1976;
            // Month, day, hour and minute get a leading zero below 10, matching the yyyy/MM/dd
            // HH:mm:ss pattern TotalMilliseconds parses.
            return _Y + "/" + (_M < 10 ? "0" + _M.ToString() : _M.ToString()) + "/" + (_D < 10 ? "0" + _D.ToString() : _D.ToString()) + " " + (_h < 10 ? "0" + _h.ToString() : _h.ToString()) + ":" + (_m < 10 ? "0" + _m.ToString() : _m.ToString()) + ":" + "00";
        }

        /// <summary>
        /// Finds the ET=3, Fin=1 document row with i14 set for the batch and returns its id encoded
        /// by WebUtils.EINVEncode. Returns "" when no such row exists or anything fails, because
        /// the thrown exception is swallowed; the caller's recordset is closed either way.
        /// </summary>
        private string getInvKey(string TrTab, string batch, Recordset RS)
        {
            string invKey = "";
            long invDateTime = 0;
            try
            {
                // batch is parsed as a long inside the try, so non-numeric text also yields "".
                string inssql = "Select I INVKEY, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch);
                RS.Open(inssql);
                if (!RS.EOF)
                {
                    invDateTime = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    invKey = RS.Fields["INVKEY"].Value is DBNull ? "" : WebUtils.EINVEncode(long.Parse(RS.Fields["INVKEY"].Value.ToString()));
                }
                else throw new Exception();
            }
            catch
            {
            }
            finally { if (RS.State != 0) RS.Close(); }
            return invKey;
        }

        /// <summary>
        /// Builds the error update for the batch's ET=3, Fin=1 document with i14 set: U4 = 3, i11 =
        /// 'EINVERROR', i12 = the row's N and i9 = 1 for that row id. Returns "" when no such row
        /// exists or the query fails, and closes the caller's recordset either way.
        /// </summary>
        private string getSqlUpdate(string TrTab, string batch, Recordset RS)
        {
            string sqlCommand = "";
            string invKey = "";
            string mTn = "";
            long invDateTime = 0;
            try
            {
                string inssql = "Select I, N, i2 INVDATE From " + TrTab + " Where ET=3 And i14 is not null And Fin=1 And B=" + long.Parse(batch);
                RS.Open(inssql);
                if (!RS.EOF)
                {
                    mTn = RS.Fields["N"].Value is DBNull ? "" : RS.Fields["N"].Value.ToString();
                    invDateTime = RS.Fields["INVDATE"].Value is DBNull ? 0 : long.Parse(RS.Fields["INVDATE"].Value.ToString());
                    invKey = RS.Fields["I"].Value is DBNull ? "" : RS.Fields["I"].Value.ToString();
                    // The row's N is placed inside quotes as read, and the update matches only
                    // this row id.
                    sqlCommand = "Update " + TrTab + " Set U4=3, i11='EINVERROR',i12='" + mTn + "', i9 = 1 Where I In (" + invKey + ")";
                }
                else throw new Exception();
            }
            catch
            {
            }
            finally { if (RS.State != 0) RS.Close(); }
            return sqlCommand;
        }



    }
}
