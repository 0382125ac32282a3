-- Settings rows the jobs need: the VNPT e-invoice service's addresses (MD.sysparams paramClass 79,
-- classic, decree 123 and cash-register forms) point at the stand-in stubs/einvoice-vnpt on
-- 127.0.0.1:9084, and its defaults.
INSERT INTO md.sysparams (c, sysvalue, paramclass)
SELECT 'einv' || v || '_url_' || f, 'http://127.0.0.1:9084/PublishService.asmx', '79'
FROM (VALUES (''), ('_nd123'), ('_nd123MTT')) AS variant(v),
     (VALUES ('ImportAndPublishInv'), ('cancelInv'), ('listInvByCusFkey'), ('getInvViewFkeyNoPay'), ('UpdateCus'), ('convertForVerifyFkey'), ('ComCodeCheckData'), ('CrossCheckData')) AS func(f);
INSERT INTO einvinfo VALUES ('einv_xmlns', 'http://tempuri.org/'), ('einv_timeout', '5000'), ('einv_timecnt', '2'), ('einv_len', '7'),
  ('einv_url', 'http://127.0.0.1:9084/PublishService.asmx'), ('einv_url1', 'http://127.0.0.1:9084/PortalService.asmx'), ('einv_url2', 'http://127.0.0.1:9084/BusinessService.asmx');
-- The invoice data of a batch as the VNPT services read it (the page's default sql=EINV_VNPT):
-- its sale lines (ET=3, WaterClass 333...) with the buyer, the POS's serial and the amounts.
INSERT INTO md.rptsql (c, n, grp, stmt) VALUES ('EINV_VNPT', 'VNPT invoice of a batch', 'EINV',
 'Select TR.I As InvKey, TR.N, TR.B, TR.T, TR.WShift, C0.C As CusCode, Coalesce(TR.i13, C0.N, '''') As CusName, Coalesce(TR.i16, '''') As Buyer,
  Coalesce(TR.i15, '''') As CusAddr, '''' As CusPhone, Coalesce(TR.i14, '''') As CusTaxCode, ''TM/CK'' As PAYMETHOD, TR.i3*100 As VatPerc, TR.N As Remarks,
  TR.D As InvDate, TR.D As DocDate, TR.B As DocNo, S1.N As INVMaster, S1.C As Seri, S1.C As SeriOp, ''1'' As INVType, Coalesce(TR.i17, '''') As email,
  '''' As numberPlate, '''' As CusBankName, '''' As CusBankNo, P.C As PCode, P.N As PName, ''L'' As PUnit, TR.i6 As Qty, TR.i1 As Price,
  TR.Amt As THHOA, TR.DispAmt-TR.Amt As TVAT, TR.DispAmt As TTIEN, 0 As rowType, NULL As extRow, NULL As HideCC, '''' As KhoNhap, '''' As KhoXuat, '''' As SoPhuongTien
  From T[=DBYEAR] TR Inner Join MD.P P On TR.WaterID=P.I Left Join MD.Customer C0 On TR.SrcID=C0.I Left Join EINVSeri S1 On S1.POS=TR.DstID
  Where TR.B=[=BATCH] And TR.ET=3 And Left(TR.WaterClass,3)=''333'' Order By TR.I');
-- The Viettel e-invoice service (017): its addresses (MD.sysparams paramClass 79, [=SIGN] is the
-- seller's tax code) point at the stand-in stubs/einvoice-viettel on 127.0.0.1:9085, and it is
-- the service the ServiceEINV invoices go to.
INSERT INTO md.sysparams (c, sysvalue, paramclass) VALUES
  ('viettel_v2_getToken', 'http://127.0.0.1:9085/auth/token', '79'),
  ('viettel_create', 'http://127.0.0.1:9085/InvoiceWS/createInvoice/[=SIGN]/create', '79'),
  ('viettel_createBatch', 'http://127.0.0.1:9085/InvoiceWS/createBatchInvoice/[=SIGN]/create', '79'),
  ('viettel_cancel', 'http://127.0.0.1:9085/InvoiceWS/cancel', '79'),
  ('viettel_searchInvoiceByTransactionUuid', 'http://127.0.0.1:9085/InvoiceWS/search', '79'),
  ('viettel_representationFile', 'http://127.0.0.1:9085/InvoiceUtilsWS/representationFile', '79'),
  ('viettel_createExchangeInvoiceFile', 'http://127.0.0.1:9085/InvoiceUtilsWS/createExchangeInvoiceFile', '79'),
  ('viettel_getListInvoiceDataControl', 'http://127.0.0.1:9085/InvoiceUtilsWS/getListInvoiceDataControl', '79');
INSERT INTO einvinfo VALUES ('einv_service', 'VIETTEL');
-- The invoice data of a batch as ServiceEINV reads it (MD.rptSQL group EINV, N names the
-- transaction types): its sale lines with the buyer and amounts.
INSERT INTO md.rptsql (c, n, grp, stmt) VALUES ('EINV_VIETTEL', '411,412,413', 'EINV',
 'Select TR.B, TR.I As InvID, TR.I As RefKey, P.C As PCode, P.N As PName, ''L'' As PUnit, TR.i1 As PPrice, TR.i6 As PQty, TR.i3*100 As VatPerc,
  TR.DispAmt-TR.Amt As PVat, TR.Amt As PAmount, TR.DispAmt As PTotal, TR.D As DocDate, ''TM/CK'' As PAYMETHOD, Coalesce(TR.i16, '''') As Buyer,
  Coalesce(TR.i13, C0.N, '''') As CusName, Coalesce(TR.i14, '''') As CusTaxCode, Coalesce(TR.i15, '''') As CusAddr, '''' As CusPhone, Coalesce(TR.i17, '''') As CusEmail,
  TR.N As SOHD, TR.D As NGAYHD, TR.B As DocNo, TR.Dir As PDir, '''' As cusBankName, '''' As cusBankNo
  From [=TRTAB] TR Inner Join MD.P P On TR.WaterID=P.I Left Join MD.Customer C0 On TR.SrcID=C0.I
  Where TR.B=[=BATCH] And TR.ET=3 Order By TR.I');
-- The POS's invoiced batches as the reconciliation reads them (local rows, sql=EINV_LOCAL).
INSERT INTO md.rptsql (c, n, grp, stmt) VALUES ('EINV_LOCAL', 'Invoiced batches of a POS', 'EINVLOCAL',
 'Select TR.I As ID, TR.B, TR.I As searchID, P.C As POSN, TR.i11 As SeriNo, TR.i12 As InvNo, Cast(TR.DispAmt As bigint) As G_S, '''' As PR
  From [=TRTAB] TR Inner Join POS P On TR.DstID=P.I Where TR.ET=3 And TR.DstID=[=POS] And TR.i12 Is Not Null Order By TR.B');
