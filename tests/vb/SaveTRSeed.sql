-- Pre-save check rows of the tests: shifts, serials, products, customers, an order, a contract, a
-- credit area, pumps, a source document (N='TMP1'), edited batches with child lines, IVX links.
Delete From WShift; Delete From SeriNumber; Delete From InvMaster; Delete From MD.P; Delete From MD.Customer; Delete From HQ.TORDER;
Delete From MD.CreditArea; Delete From CustContract; Delete From MD.CustContract; Delete From Pump; Delete From IVXLinks; Delete From T2011; Delete From BOS.TT;
Insert Into BOS.TT (c, n, i) Values ('412', 'Nationwide sale', 412);
Insert Into WShift (ca, wdate, closedate, wstatus, pos, i) Values ('A', 1830412800, 1830456000, 1, 5, 1), ('B', 1830758400, NULL, 0, 5, 2);
Insert Into SeriNumber Values ('AA', 0, 5);
Insert Into InvMaster (c, n, setype, i) Values ('AA', 'Serial AA', 1, 1);
Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 1), ('RON95', 'Gasoline', 2);
Insert Into MD.Customer (c, n, i) Values ('KH01', 'Company A', 1), ('KH02', 'Company B', 2);
Insert Into HQ.TORDER (n, e, i6, i) Values ('ORD1', 8001, 100, 21);
Insert Into MD.CreditArea (c, n, creditlimit, i) Values ('CN30', '30 days', 1000000, 1);
Insert Into CustContract (cacct, cust, role, i) Values ('CN30', 1, 1, 11);
Insert Into MD.CustContract (cacct, cust, role, i) Values ('CN30', 2, 1, 12);
Insert Into Pump (c, n, pos, i) Values ('P1', 'Pump 1', 5, 31), ('P2', 'Pump 2', 5, 32);
Insert Into T2011 (b, n, t, d, wshift, dstid, srcid, refi, waterid, i6, dispamt, i) Values
 (40, 'S40', '412', 1830762000, 2, 5, 1, 21, 1, 60, 800000, 401),
 (70, 'TMP1', '412C', 1830762000, 2, 5, NULL, NULL, 1, 10, 0, 701),
 (70, 'TMP1', '412C', 1830762000, 2, 5, NULL, NULL, 2, 20, 0, 702),
 (50, 'S50', 'V422', 1830762000, 2, 5, NULL, NULL, 1, 5, 0, 501),
 (51, 'C51', 'V423', 1830762000, 2, 5, NULL, 501, 1, 5, 0, 502),
 (52, 'S52', 'WS3', 1830762000, 2, 5, NULL, NULL, 1, 5, 0, 521),
 (53, 'C53', 'WS4', 1830762000, 2, 5, NULL, 521, 31, 5, 0, 531),
 (60, 'S60', '412', 1830762000, 2, 5, 2, NULL, 1, 5, 0, 601);
Insert Into IVXLinks Values ('IV9', 90, 601);
