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
