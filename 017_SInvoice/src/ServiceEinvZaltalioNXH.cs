/*
 * Keeps the connection settings, shared database state and SQL text that this partial class uses
 * to read one sales receipt from a yearly transaction table and turn it into e-invoice lines. The
 * three queries are constant text holding tokens such as [=DBYEAR], [=B], [=POS] and [=TT]. Those
 * tokens are not valid SQL, so they have to be replaced with real values before the text is sent
 * to the database. SqlEInv and SqlEInvCreat both take line VAT out of the gross amount rather than
 * adding it on top, while SQLSERI_TNNQ picks the invoice series in force on the receipt's date.
 * The public string fields all start as empty strings rather than null. The ADODB connection and
 * recordsets are instance fields, so they are shared by every member of the partial class.
 */
using System.Linq;
using System.Collections.Generic;

using BOSL;
using ADODB;

using System.Web;
using SInvoice.Model;
using System.Text.RegularExpressions;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Linq.Expressions;
using Microsoft.VisualBasic;


using BRITENIX.Tools.VNPT;

namespace SInvoice
{
    public partial class ServiceEinvZaltalioNXH
    {
        /// <summary>
        /// Tax code and login pair for the e-invoice service. Like every public setting here, each
        /// starts as an empty string, so a caller that never sets one reads an empty value rather
        /// than null.
        /// </summary>
        public string taxCode = "";
        public string user = "";
        public string password = "";
        /// <summary>
        /// Each endpoint address is its own string: token, publish, cancel, representation file,
        /// search by transaction uuid and the data-control list. Each one stays empty until it is
        /// assigned.
        /// </summary>
        public string endPointToken = "";
        public string endPointPublish = "";
        public string endPointCancel = "";
        public string endPointRepresentationFile = "";
        public string searchInvoiceByTransactionUuid = "";
        public string endPointGetListInvoiceDataControl = "";
        /// <summary>
        /// Point-of-sale and company details are stored as plain text with empty defaults. posC,
        /// posName and posAddr are separate from the upper-case POS field further down.
        /// </summary>
        public string posC = "";
        public string posName = "";
        public string posAddr = "";
        public string CompName = "";
        public string CompAddr = "";
        public string CompParent = "";
        /// <summary>
        /// U is a separate field from user, with its own empty default.
        /// </summary>
        public string U = "";

        /// <summary>
        /// C# names are case-sensitive, so POS, COMPANY and COMPANYC are distinct from posC,
        /// CompName and the other mixed-case fields above. Setting one group leaves the other
        /// empty.
        /// </summary>
        public string POS = "";
        public string COMPANY = "";
        public string COMPANYC = "";

        /// <summary>
        /// RS, RS1 and RS2 share the ADODB.Recordset type because they are declared in one
        /// statement. As fields with no initializer they are null until assigned, and the same
        /// holds for connect below.
        /// </summary>
        ADODB.Recordset RS, RS1, RS2;
        ADODB.Connection connect;
        /// <summary>
        /// Unlike the public strings, exception has no initializer. It is therefore null, not
        /// empty, until something writes to it.
        /// </summary>
        private string exception;
        /// <summary>
        /// List of Metadata entries. It is null until a list is created, so adding to it first
        /// needs a new list.
        /// </summary>
        List<Metadata> listMetadataAddon;

        /// <summary>
        /// Public handle of type EInvoiceService, which is null by default.
        /// </summary>
        public EInvoiceService Services;
        /// <summary>
        /// Shift id and transaction-type list are kept as text and both start empty. An empty
        /// listTransactionTypeMTT is still a non-null string.
        /// </summary>
        public string WShiftId = "";
        public string listTransactionTypeMTT = "";


        /// <summary>
        /// Builds one row per product and price on a receipt, keyed by the [=B] placeholder, with
        /// [=DBYEAR] choosing the yearly table. VAT is taken out of the gross amount, not added on
        /// top: with unit price plus surcharge 20000, rate 0.1, Dispamt 200000 and i7 20000, VAT is
        /// Round(20000*0.1*200000/20000) = 20000 and PTotal is 180000. A zero i7 takes the
        /// quantity i6 in place of Dispamt/i7, as the other sale queries do.
        /// </summary>
        private const string SqlEInv = @"Select InvKey, TR.B, TR.T, TR.WShift, C0.I As CusCode, C0.EinvCustCode, C1.I As MDCusCode, Coalesce(S0.i13, C0.N, '') As CusName, Coalesce(S0.i16, '') As Buyer, S1.VehicleNo, Coalesce(S0.i15, C0.Address) As CusAddr, Coalesce(S1.SoDT, C0.tel, '') As CusPhone, Coalesce(S0.i14, C0.TaxCode) As CusTaxCode, P0.C As PCode, P0.N As PName, UoM.N As PUnit, Sum(TR.i6) As PQty, (TR.i1+TR.i4) As PPrice, Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End, 0)) As PVATAmount, Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End, 0)) As PTotal, Sum(TR.Dispamt) As PAmount, Case When (PriGrp.C='90' And TR.i3=0) Or (PriGrp1.C='90' And TR.i3=0) Then -1 Else Case When PriGrp.C='91' Then 0 Else TR.i3*100 End End As PVAT, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PayMethod, Coalesce(Email, C0.Nationality, '') As Email, S0.Remarks, 1 As STT, 0 As isSum, 1 As PType, TR.N From T[=DBYEAR] TR Inner Join( 	Select I As InvKey, B, i2 As InvDate, i13, i14, i15, i16, i17 As Email, Remarks, 	Case When i4 Is Null Then 		Case When T='406' Then N'Thẻ' 		When T='411' Then N'TM/CK' 		When T='416' Then N'TM/CK/Thẻ' 		When T='IV1' Or T='IV2' Then N'Chuyển khoản' 		Else N'Tiền mặt' 		End 	When i4=1 Then N'Tiền mặt' 	When i4=2 Then N'Chuyển khoản' 	When i4=3 Then N'Sec' 	When i4=4 Then N'Thẻ' 	When i4=5 Then N'PTT' 	When i4=6 Then N'TM/CK/Thẻ' 	When i4=7 Then N'Bù trừ công nợ' 	When i4=9 Then N'Khác' 	Else N'N/A' 	End As PayMethod 	From T[=DBYEAR] Where ET=3 And COALESCE(U4,-9)<>22 And ((T <> 'KM01' And Fin=1) Or 1=1) And B=[=B] )S0 On TR.B=S0.B Left Join( 	Select B, i11 As VehicleNo, Cast(i16 As Varchar(20)) As SoDT 	From T[=DBYEAR] Where E=7201 And B = [=B] )S1 On TR.B = S1.B Left Join Customer C0 On C0.I=TR.SrcID Left Join MD.Customer C1 On C1.I=TR.SrcID Left Join v_P P0 On P0.I=TR.WaterID Left Join MD.UoM On UoM.I=P0.UoM Left Join ( 	Select Distinct TR.B, Case When PricingGroup.C Not In ('90', '91') Then '-1' Else PricingGroup.C End As C 	From T[=DBYEAR] TR 	Inner Join TPrice On TR.I8=TPrice.I 	Inner Join MD.PricingGroup On TPrice.srcID=PricingGroup.I 	Where TR.ET=1 And TR.Fin=1 And TR.B=[=B] 	Group By TR.B, PricingGroup.C ) PriGrp On TR.B=PriGrp.B Left Join ( 	Select Distinct TR.B, Case When Customer.PRICINGGRP<>90 Then '-1' Else '90' End As C 	From T[=DBYEAR] TR 	Inner Join Customer On TR.SRCID=Customer.I 	Where TR.ET=1 And TR.B=[=B] 	Group By TR.B, Customer.PRICINGGRP ) PriGrp1 On TR.B=PriGrp1.B Where TR.ET=1 And TR.Dir>0 And TR.T Not In ('D1', 'D10', 'CK1') Group By TR.B, PriGrp.C, PriGrp1.C, TR.D, InvKey, TR.T, TR.WShift, C0.I, C0.EinvCustCode, C1.I, S0.i13, C0.N, S0.i16, S1.VehicleNo, S0.i15, C0.Address, SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.i1+TR.i4, TR.i3, PayMethod, Email, C0.Nationality, S0.Remarks, TR.N Order By STT, B";
        /// <summary>
        /// Returns one row per invoice line for receipt [=B]. The first branch unions three
        /// groupings of T[=DBYEAR]: ET=1 lines and E='611' lines with Dir&gt;0, whose VAT is taken
        /// out of Dispamt as in SqlEInv, and E=413 lines with Dir&lt;0 (Selection 3). For those
        /// E=413 lines, VAT is Dispamt-Amt, e.g. 110000-100000 = 10000 with THHOA 100000. Other
        /// sums are multiplied by Dir, while E=413 values keep their own sign. In every branch, the
        /// inner join to the ET=3 header row with B=[=B] limits the result to that receipt. D1/D10
        /// and CK1 lines get their own branches with zero quantity and price. Ordering by InvID,
        /// then Selection, puts E=413 lines after the rest of each invoice.
        /// </summary>
        private const string SqlEInvCreat = @"
Select InvID, TR.N,TR.Dir as PDir, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
                                            Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, 
                                            P0.C As PCode, Case when E=413 then remark else P0.N end As PName, UoM.N As PUnit, Sum(TR.Qty) As PQty, Round(TR.Price,4) As PPrice, 
                                            Sum(case when TR.E = 413 then TR.Tvat else TR.Dir*TR.Tvat end) As PVat, Sum(case when TR.E = 413 then TR.THHOA else TR.Dir*TR.THHOA end) As PAmount, 
                                            Sum(case when TR.E = 413 then TR.TTIEN else TR.Dir*TR.TTIEN end) As PTotal, TR.VatPerc As VatPerc, TR.InvDate As InvDate, TR.DocDate As DocDate, TR.B As DocNo, PAYMETHOD, 
                                            S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As CusEmail,S0.Remarks, '' As SOHD, '' As NGAYHD, Selection, vehicle.numberPlate, vehicle.cusBankNo, vehicle.cusBankName 
                                            From ( 
                                            Select TT,Dir,N,B,T,E,NULL as remark,SrcID,WaterID,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
                                            Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, 
                                            Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, 
                                            Sum(TR.Dispamt) As TTIEN,  
                                            Case When TR.i3=-1 Then -1 Else TR.i3*100 End As VatPerc, 
                                            TR.D As InvDate, TR.D As DocDate,  
                                            TR.B As DocNo, 1 As Selection  
                                            From  T[=DBYEAR]  TR 
                                            Where TR.ET=1 And TR.Dir>0  
                                            Group By TT,N,Dir,B,D,E,T,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
                                            Union All 
                                            Select TT,Dir,N,B,T,E,NULL as remark,SrcID,WaterID,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
                                            Sum(Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As TVAT, 
                                            Sum(TR.Dispamt-Round((TR.i1+TR.i4)*TR.i3*Case When TR.i7>0 Then TR.Dispamt/TR.i7 Else TR.i6 End,0)) As THHOA, 
                                            Sum(TR.Dispamt) As TTIEN,  
                                            Case When TR.i3=-1 Then -1 Else TR.i3*100 End As VatPerc, 
                                            TR.D As InvDate, TR.D As DocDate,  
                                            TR.B As DocNo, 1 As Selection 
                                            From  T[=DBYEAR]  TR 
                                            Where TR.E='611' And TR.T Not In ('KM02') And TR.Dir>0 
                                            Group By TT,Dir,N,B,D,T,E,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
							 Union All 
							    Select TT,Dir,N,B,T,E,i11 as remark,SrcID,NULL,Sum(TR.i6) As Qty, (TR.i1+TR.i4) As Price, 
                                            Sum(TR.DispAmt-TR.amt) As TVAT, 
                                            Sum(TR.Amt) As THHOA, 
                                            Sum(TR.Dispamt) As TTIEN,  
                                            Case When TR.i3=-1 Then -1 Else TR.i3*100 End As VatPerc, 
                                            TR.D As InvDate, TR.D As DocDate,  
                                            TR.B As DocNo, 3 As Selection  
                                            From  T[=DBYEAR]  TR 
                                            Where TR.E=413 And TR.Dir<0 and TR.T not in ('CK1')  
                                            Group By TT,Dir,N,B,D,E,i11,T,SrcID,WaterID,TR.i1+TR.i4,TR.i3,TR.i7,TR.i6 
                                            ) TR 
                                            Inner Join( 
                                            	Select I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email, null SoDT, Remarks, 
                                            	Case When i4 Is Null Then 
                                            		Case When T In ('406','416') Then N'THE' 
                                            		When T='411' Or T='IV1' Or T='IV2' Then N'CK' 
                                            		Else N'TM' 
                                            		End 
                                            	When i4=1 Then N'TM' 
                                            	When i4=2 Then N'CK' 
                                            	When i4=3 Then N'PHIEU' 
                                            	When i4=4 Then N'THE' 
                                            	When i4=5 Then N'PTT' 
                                            	When i4=6 Then N'TM/CK' 
												When i4=7 Then N'Bù trừ công nợ' 
                                            	When i4=9 Then N'KHAC' 
                                            	Else N'N/A' 
                                            	End As PAYMETHOD 
                                            	From  T[=DBYEAR]  Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B= [=B]
                                            )S0 On TR.B=S0.B 
                                            Left Join (
                                            	Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
                                            	From EINVSeri SN1 
                                            	Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
                                            	Where SN1.einvtype=1 And SN1.POS= [=POS] 
                                            )S1 On TR.TT=S1.TT 
								Left Join (
									Select TR.B , TR.i11 as numberPlate, TR.i16 as cusBankNo, TR.i17 as cusBankName from  T[=DBYEAR]  TR
									Where TR.ET = 2 and TR.E = 7201 
								) vehicle on vehicle.B = TR.B 
                                            Left Join Customer C0 On C0.I=TR.SrcID 
                                            Left Join v_P P0 On P0.I=TR.WaterID 
                                            Left Join MD.UoM On UoM.I=P0.UoM 
                                            Where TR.T Not In ('D1','D10') 
                                            Group By TR.N,TR.Dir, TR.B, TR.InvDate, InvID, TR.T, C0.I, S0.i13, C0.N, S0.i16, S0.i15, 
                                            C0.Address,Round(TR.Price,4), 
                                            SoDT, C0.tel, S0.i14, C0.TaxCode, P0.C, P0.N, UoM.N, TR.VatPerc,TR.DocDate, Tr.DocNo, 
                                            S1.INVMaster, PAYMETHOD, S1.Seri, S1.SeriOp, S1.INVType, Email, C0.NATIONALITY,  
                                            S0.Remarks,E,remark,Selection,numberPlate, vehicle.cusBankNo, vehicle.cusBankName 
                                            Union All 
                                            Select InvID, TR.N,TR.Dir as PDir, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
                                            Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, 
                                            P0.C As PCode, P0.N As PName, '' As PUnit, 0 As Qty, 0 As Price, 
                                            TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
                                            TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
                                            S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks, '' As SOHD, '' As NGAYHD, 1 As Selection, numberPlate, vehicle.cusBankNo, vehicle.cusBankName 
                                            From  T[=DBYEAR]  TR 
                                            Inner Join( 
                                            	Select I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, 
                                            	Case When i4 Is Null Then 
                                            		Case When T In ('406','416') Then N'THE' 
                                            		When T='411' Or T='IV1' Or T='IV2' Then N'CK' 
                                            		Else N'TM' 
                                            		End 
                                            	When i4=1 Then N'TM' 
                                            	When i4=2 Then N'CK' 
                                            	When i4=3 Then N'PHIEU' 
                                            	When i4=4 Then N'THE' 
                                            	When i4=5 Then N'PTT' 
                                            	When i4=6 Then N'TM/CK' 
												When i4=7 Then N'Bù trừ công nợ' 
                                            	When i4=9 Then N'KHAC' 
                                            	Else N'N/A' 
                                            	End As PAYMETHOD 
                                            	From  T[=DBYEAR]  Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B= [=B]
                                            )S0 On TR.B=S0.B 
                                            Left Join (
                                            	Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
                                            	From EINVSeri SN1 
                                            	Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
                                            	Where SN1.einvtype=1 And SN1.POS= [=POS] 
                                            )S1 On TR.TT=S1.TT 
								Left Join (
									Select TR.B , TR.i11 as numberPlate, TR.i16 as cusBankNo, TR.i17 as cusBankName from  T[=DBYEAR]  TR
									Where TR.ET = 2 and TR.E = 7201 
								) vehicle on vehicle.B = TR.B 
                                            Left Join Customer C0 On C0.I=TR.SrcID 
                                            Left Join BOS.AY P0 On P0.C=TR.WaterClass 
                                            Where TR.ET=1 And TR.Dir>0 And TR.T In ('D1','D10') 
											Union All 
											Select InvID, TR.N,TR.Dir as PDir, InvID As RefKey, TR.T, C0.I As CusCode, Coalesce(S0.i13,C0.N,'') As CusName, Coalesce(S0.i16,'') As Buyer, 
                                            Coalesce(S0.i15,C0.Address) As CusAddr, Coalesce(C0.tel,'') As CusPhone, Coalesce(S0.i14,C0.TaxCode) As CusTaxCode, 
                                            P0.C As PCode, Coalesce(TR.i11, P0.N) As PName, '' As PUnit, 0 As Qty, 0 As Price, 
                                            TR.Dispamt-TR.Amt As TVAT, TR.Amt As THHOA, 
                                            TR.Dispamt As TTIEN, TR.i3*100 As VatPerc, TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, PAYMETHOD, 
                                            S1.INVMaster, S1.Seri, S1.SeriOp, S1.INVType, coalesce(Email,C0.NATIONALITY,'') As email, S0.Remarks, '' As SOHD, '' As NGAYHD, 1 As Selection, vehicle.numberPlate, vehicle.cusBankNo, vehicle.cusBankName 
                                            From  T[=DBYEAR]  TR 
                                            Inner Join( 
                                            	Select I As InvID,B,i2 As InvDate,i13,i14,i15,i16, i17 As Email,null SoDT, Remarks, 
                                            	Case When i4 Is Null Then 
                                            		Case When T In ('406','416') Then N'THE' 
                                            		When T='411' Or T='IV1' Or T='IV2' Then N'CK' 
                                            		Else N'TM' 
                                            		End 
                                            	When i4=1 Then N'TM' 
                                            	When i4=2 Then N'CK' 
                                            	When i4=3 Then N'PHIEU' 
                                            	When i4=4 Then N'THE' 
                                            	When i4=5 Then N'PTT' 
                                            	When i4=6 Then N'TM/CK' 
												When i4=7 Then N'Bù trừ công nợ' 
                                            	When i4=9 Then N'KHAC' 
                                            	Else N'N/A' 
                                            	End As PAYMETHOD 
                                            	From  T[=DBYEAR]  Where (Fin=1 Or (Fin=0 And E=211)) And ET=3 And B= [=B]
                                            )S0 On TR.B=S0.B 
                                            Left Join (
                                            	Select SN1.TT, SN1.N As INVMaster, SN1.C As Seri, SN1.einvtype As INVType, EX1.VAR1 As SeriOp 
                                            	From EINVSeri SN1 
                                            	Left Join EINVSign EX1 On Coalesce(EX1.T,0)=1 And SN1.C=EX1.C And SN1.N=EX1.N 
                                            	Where SN1.einvtype=1 And SN1.POS= [=POS] 
                                            )S1 On TR.TT=S1.TT 
								Left Join (
									Select TR.B , TR.i11 as numberPlate, TR.i16 as cusBankNo, TR.i17 as cusBankName from  T[=DBYEAR]  TR
									Where TR.ET = 2 and TR.E = 7201 
								) vehicle on vehicle.B = TR.B 
                                            Left Join Customer C0 On C0.I=TR.SrcID 
                                            Left Join BOS.AY P0 On P0.C=TR.WaterClass 
                                            Where TR.ET=1 And TR.Dir<0 And TR.T In ('CK1') 
                                            Order By InvID, Selection
";        


        /// <summary>
        /// Picks one active series set for POS [=POS] and transaction type code [=TT], returning
        /// main, Ext and Bkp pattern/series/id columns plus the group id. SR lists series of groups
        /// with Status=0 and takes the later of the two effective dates when ES.EffDate is set. MD
        /// keeps, per POS and TT, the latest such date not after the receipt's D, read from T2011
        /// for B=[=B]. [=TT] sits inside quotes, so it has to be replaced with a bare code. If no
        /// series is in force by that date, MD is empty and no row comes back. When several series
        /// share that date, Top 1 caps the result at one row.
        /// </summary>
        private const string SQLSERI_TNNQ = @"With 
                                                                                                              SR As (                                                                                                               Select IM.N As Pattern, IM.C As Seri, IM.I As SeriId,                                                              ExtIM.N As ExtPattern, ExtIM.C As ExtSeri, ExtIM.I As ExtSeriId,                                                   BkpIM.N As BkpPattern, BkpIM.C As BkpSeri, BkpIM.I As BkpSeriId,                                                   ES.POS, ES.TT, ESG.I As SeriGrpId,                                                                                 Case When ES.EffDate IS NOT NULL And ES.EffDate > ESM.EffDate Then ES.EffDate Else ESM.EffDate End As EffDate      From EInvSeriMaster ESM                                                                                        	Inner Join InvMaster IM On ESM.Seri=IM.I                                                                            Left Join InvMaster ExtIM On ESM.ExtSeri=ExtIM.I                                                                   Left Join InvMaster BkpIM On ESM.BkpSeri=BkpIM.I                                                                   Inner Join EInvSeriGrp ESG On ESG.I=ESM.SeriGrp                                                                    Inner Join EInvSeri_Remake ES On ESG.I=ES.SeriGrp                                                                  Where ESG.Status=0 And ES.POS= [=POS]                                                                          ),                                                                                                                 MD As (                                                                                                            	Select POS, TT, Max(EffDate) As EffDate                                                                         	From SR                                                                                                         	Where EffDate <= (Select Distinct D From T2011 where B=[=B])                                                    	Group By POS, TT                                                                                                )                                                                                                                  Select Top 1 Pattern, Seri, SeriId, ExtPattern, ExtSeri, ExtSeriId, BkpPattern, BkpSeri, BkpSeriId, SeriGrpId      From SR                                                                                                            Inner Join MD On SR.POS=MD.POS And SR.TT=MD.TT And SR.EffDate=MD.EffDate                                           Where SR.TT=(select I from BOS.TT where C='[=TT]')                                                                   ";
    }
}
