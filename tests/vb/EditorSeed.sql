-- Table-editor and menu rows of the tests: user 101 in group 7, shifts, staff periods, cards, menus, CFD1/CFD2.
Delete From WShift; Delete From Staff2POS; Delete From MD.UserProfile; Delete From S212.S3CARD; Delete From MD.MenuItem;
Delete From MD.MenuItem2UserGroup; Delete From MD.u2g; Delete From CFD1; Delete From CFD2;
Insert Into WShift (ca, wdate, closedate, wstatus, pos, i) Values ('A', 1830416400, NULL, 0, 5, 1), ('A', 1830506400, NULL, 0, 5, 2), ('B', 1830596400, NULL, 0, 5, 3), ('A', 1830781800, NULL, 0, 5, 4);
Insert Into Staff2POS (fk, staff, datefrom, dateto, i) Values (5, 101, 1830416400, 1832054400, 1), (5, 102, 1830416400, 1830506400, 2), (6, 101, 1830416400, 1832054400, 3), (5, 101, 1830931200, NULL, 4);
Insert Into MD.UserProfile Values (101, 5, 1), (101, 6, 1), (101, 7, 0);
Insert Into S212.S3CARD (c, expires, cardstatus, i) Values ('CARD-OLD', 1767225600, 0, 1), ('CARD-NEW', 2085840000, 0, 2), ('CARD-KEPT', 1767225600, 1, 3);
Insert Into MD.MenuItem (c, n, bosk, menuhref, i) Values ('RPT01', 'Sales report', 'F2', '../RPT/RPT.aspx?ID=SALES', 1), ('TAB01', 'Pumps', 'F2', '../dbtabs/Default.aspx?do=tree&tab=Pump', 2), ('CAL', 'Calendar', NULL, 'calendar.aspx', 3), ('ADM', 'Admin', 'F9', '../admin.aspx', 4);
Insert Into MD.MenuItem2UserGroup Values (1, 7), (2, 7), (3, 7), (4, 8);
Insert Into MD.u2g Values (101, 7), (102, 8);
Insert Into CFD1 (c, qty, i) Values ('DOC1', 0, 1), ('DOC2', 5, 2);
Insert Into CFD2 (fk, qty, i) Values (1, 10.5, 1), (1, 4.5, 2), (2, 1, 3);
