-- Help desk rows of the tests: two desks of user 101 (an), five issues, logs, an attachment, calendar rows.
Delete From MD.Users; Delete From POS; Delete From MD.Company; Delete From Pool; Delete From P2Category; Delete From P2Company;
Delete From P2VuViec; Delete From P2User; Delete From Category; Delete From VuViec; Delete From Issue; Delete From IssueLogs;
Delete From Attachment; Delete From PR2ATT; Delete From CAL;
Insert Into MD.Company (c, n, dbname, i) Values ('C01', 'Petro One', 'public', 1);
Insert Into POS (c, n, i) Values ('12', 'Station 12', 5);
Insert Into MD.Users (c, n, pos, company, i) Values ('an', 'Nguyen An', 5, 1, 101), ('binh', 'Tran Binh', 5, 1, 102);
Insert Into Pool (c, n, supportlevel, priorityfrom, priorityto, i) Values ('HD1', 'IT desk', 1, 1, 3, 1), ('HD2', 'Ops desk', 1, 1, 5, 2);
Insert Into P2Category Values (1, NULL), (2, 2); Insert Into P2Company Values (1, NULL), (2, NULL); Insert Into P2VuViec Values (1, NULL), (2, NULL);
Insert Into P2User (u, fk, defaultpool, areceive, arouting, acalendar) Values (101, 1, 1, 1, 1, NULL), (101, 2, NULL, NULL, NULL, 1);
Insert Into Category (c, n, i) Values ('PUMP', 'Pump fault', 1), ('SW', 'Software', 2);
Insert Into VuViec (c, n, vstatus, i) Values ('V1', 'Case one', 1, 1);
Insert Into Issue (c, d, n, category, vuviec, slevel, priority, u_login, u_recv, istatus, partnumber, keywords, scnote, i) Values
 ('IS-001', 1830416400, 'Pump 3 leaks', 1, 1, 1, 2, 'an', NULL, NULL, 'P-3', 'pump', 'Nozzle drips after use', 1),
 ('IS-002', 1830506400, 'Screen frozen', 2, NULL, 1, 1, 'binh', 'an', 2, NULL, 'screen', NULL, 2),
 ('IS-003', 1830596400, 'Printer & scanner jam', 2, NULL, 1, 3, 'an', 'an', 3, NULL, NULL, NULL, 3),
 ('IS-004', 1830672000, 'Pump 5 display', 1, NULL, 1, 1, 'binh', NULL, 1, NULL, NULL, NULL, 4),
 ('IS-005', 1830762000, 'Unsorted note', NULL, NULL, 1, 1, 'an', NULL, NULL, NULL, NULL, NULL, 5);
Insert Into IssueLogs (fk, logtype, logdate, logtext, logstatus, sysu, frompool, sysd, i) Values
 (1, 'NEW', 1830416400, 'Reported by the shift', 1, 101, 1, 1830416400, 11),
 (1, 'RECV', 1830506400, 'Taken', 1, 102, NULL, 1830506400, 12),
 (2, 'NEW', 1830506400, 'Frozen at noon', 1, 102, 1, 1830506400, 13);
Insert Into Attachment (filename, title, fileextention, subfolder, i) Values ('photo.jpg', 'Photo of pump 3', 'image/jpeg', '2026', 21);
Insert Into PR2ATT Values (1, 21, 'Issue');
Insert Into CAL (fk, caldate, date2, caltext, userid, calstatus, i) Values
 (1, 1830765600, 1830769200, 'Visit the station', 101, 1, 31),
 (1, 1830781800, NULL, 'Replace nozzle', 102, 2, 32),
 (1, 1830931200, NULL, 'Check again & sign', 101, 3, 33),
 (1, 1832054400, NULL, 'Out of range', 101, 1, 34);
