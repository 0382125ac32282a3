-- Report rows of the tests: products, POS, sales lines (T='411', D the program's dates), user 101 in group 7 with report SALES.
Delete From MD.P; Delete From POS; Delete From T2011; Delete From MD.rpttemps; Delete From MD.rpt2usergroup; Delete From MD.u2g;
Delete From MD.rptSQL Where C='POSLIST'; Delete From MD.UserGroup; Delete From MD.ErrMsgs; Delete From MD.sysparams Where C='COMPANYNAME'; Delete From MD.MenuItem; Delete From MD.MenuItem2UserGroup;
Insert Into MD.P (c, n, i) Values ('DO', 'Diesel', 1), ('RON95', 'Gasoline', 2), ('KO', 'Kerosene', 3);
Insert Into POS (c, n, i) Values ('12', 'Station 12', 5), ('14', 'Station 14', 6);
Insert Into T2011 (b, n, t, d, dstid, waterid, dir, amt, i6, i) Values
 (1, 'S1', '411', 1830416400, 5, 1, -1, 200000, 10, 1),
 (1, 'S1', '411', 1830416400, 5, 2, -1, 450000, 20, 2),
 (2, 'S2', '411', 1830506400, 6, 1, -1, 100000, 5, 3),
 (3, 'S3', '411', 1830596400, 5, 1, -1, 60000, 3, 4),
 (4, 'S4', '411', 1832054400, 5, 2, -1, 90000, 4, 5),
 (5, 'K1', 'KS5', 1830596400, 5, 3, 1, 0, 7, 6);
Update T2011 Set DispAmt=Amt+25000, i4=1000 Where B=1;
Insert Into MD.u2g Values (101, 7), (102, 8);
Insert Into MD.UserGroup (c, n, i) Values ('SALESMAN', 'Sales staff', 7), ('ADMIN', 'Administrators', 8);
Insert Into MD.rptSQL (c, n, stmt) Values ('POSLIST', 'Points of sale', 'Select I, C From POS Order By C');
Insert Into MD.ErrMsgs Values ('365000', 'Khoảng thời gian không hợp lệ'), ('365001', 'Quá nhiều khách hàng');
Insert Into MD.sysparams Values ('COMPANYNAME', 'Petro One', '1');
