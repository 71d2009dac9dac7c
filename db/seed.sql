-- The rows that define what the screens show.
INSERT INTO SYSVAR (GRNAME, VARNAME, VARVALUE, VARDESC, EN_VARDESC) VALUES
  ('SYSTEM', 'CURRDATE', '14/12/2026', 'Ngay lam viec', 'Business date'),
  ('SYSTEM', 'BRSTATUS', '0', 'Trang thai chi nhanh (1 = hoat dong)', 'Branch status (1 = active)');

INSERT INTO SYNCODE (ODRNUM, MODCODE, OBJNAME, DESCOBJ, EN_DESCOBJ, SYNCMD) VALUES
  (30, 'SA', 'SYSVAR', 'Bien he thong', 'System variables', 'SELECT * FROM SYSVAR'),
  (10, 'SA', 'BRANCH', 'Danh sach chi nhanh', 'Branch list', 'SELECT * FROM BRGRP'),
  (20, 'SA', 'ALLCODE', 'Bang ma chung', 'Common codes', 'SELECT * FROM ALLCODE');

INSERT INTO SYSVAR (GRNAME, VARNAME, VARVALUE, VARDESC, EN_VARDESC) VALUES
  ('SYSTEM', 'NEXTDATE', '15/12/2026', 'Ngay lam viec ke tiep', 'Next business date');

-- Code sets for the combos and lookups.
INSERT INTO ALLCODE (CDTYPE, CDNAME, CDVAL, CDCONTENT, EN_CDCONTENT, LSTODR) VALUES
  ('SA', 'CUSTTYPE', 'I', 'Ca nhan', 'Individual', 1),
  ('SA', 'CUSTTYPE', 'C', 'To chuc', 'Corporate', 2),
  ('SA', 'STATUS', 'A', 'Hoat dong', 'Active', 1),
  ('SA', 'STATUS', 'B', 'Phong toa', 'Blocked', 2),
  ('SA', 'STATUS', 'C', 'Da dong', 'Closed', 3),
  ('SY', 'CCYCD', 'VND', 'Dong Viet Nam', 'Vietnam dong', 1),
  ('SY', 'CCYCD', 'USD', 'Do la My', 'US dollar', 2),
  ('SY', 'CCYCD', 'EUR', 'Dong Euro', 'Euro', 3),
  ('TL', 'PAYTYPE', 'C', 'Tien mat', 'Cash', 1),
  ('TL', 'PAYTYPE', 'Q', 'Sec', 'Cheque', 2);

-- Business calendar around the business date (14/12/2026 is a Monday).
INSERT INTO SBCLDR (CLDRTYPE, SBDATE, HOLIDAY) VALUES
  ('000', DATE '2026-12-07', 'N'), ('000', DATE '2026-12-08', 'N'), ('000', DATE '2026-12-09', 'N'),
  ('000', DATE '2026-12-10', 'N'), ('000', DATE '2026-12-11', 'N'), ('000', DATE '2026-12-12', 'Y'),
  ('000', DATE '2026-12-13', 'Y'), ('000', DATE '2026-12-14', 'N'), ('000', DATE '2026-12-15', 'N'),
  ('000', DATE '2026-12-16', 'N'), ('000', DATE '2026-12-17', 'N'), ('000', DATE '2026-12-18', 'N'),
  ('000', DATE '2026-12-19', 'Y'), ('000', DATE '2026-12-20', 'Y');

INSERT INTO TLGRPUSERS (GRPID, BRID, TLID) VALUES ('0001', '0001', '0001');

-- ---------------------------------------------------------------------------------------------
-- frmMaster: SA.CUSTOMERX (customer) with a detail tab listing its accounts (SA.CUSTACCTX).
-- ---------------------------------------------------------------------------------------------
INSERT INTO OBJMASTER (MODCODE, OBJNAME, OBJTITLE, EN_OBJTITLE, OBJBUTTONS, CAREBYCHK, USEAUTOID) VALUES
  ('SA', 'SA.CUSTOMERX', 'Khach hang', 'Customer', 'NNYYYYY', 'N', 'N'),
  ('SA', 'SA.CUSTACCTX', 'Tai khoan khach hang', 'Customer account', 'NNNYYYY', 'N', 'N');

INSERT INTO GRMASTER (MODCODE, OBJNAME, GRNAME, ODRNUM, GRTYPE, GRCAPTION, EN_GRCAPTION, SEARCHCODE, CAREBYCHK, GRBUTTONS) VALUES
  ('SA', 'SA.CUSTOMERX', 'MAIN', 1, 'N', 'Thong tin chung', 'General', NULL, 'N', NULL),
  ('SA', 'SA.CUSTOMERX', 'ACCOUNTS', 2, 'G', 'Tai khoan', 'Accounts', 'CUSTACCTX', 'N', 'EEEENNNNNE'),
  ('SA', 'SA.CUSTACCTX', 'MAIN', 1, 'N', 'Thong tin chung', 'General', NULL, 'N', NULL);

INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, GRNAME, FLDTYPE, CTLTYPE, DATATYPE,
                       FLDMASK, FLDFORMAT, FLDLEN, DEFVAL, DISABLE, MANDATORY, LOOKUP, LLIST, SEARCHCODE, SRMODCODE, INVNAME, INVFORMAT) VALUES
  ('SA', 'SA.CUSTOMERX', 'CUSTID', 'CUSTID', 'Ma khach hang', 'Customer ID', 1, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 10, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, 'CUSTOMERX.CUSTID', '<$BRID>[000000]'),
  ('SA', 'SA.CUSTOMERX', 'FULLNAME', 'FULLNAME', 'Ho ten', 'Full name', 2, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 50, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'CUSTTYPE', 'CUSTTYPE', 'Loai khach hang', 'Customer type', 3, 'MAIN', 'C', 'C', 'C',
   NULL, NULL, 15, 'I', 'N', 'N', 'N',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SA'' AND CDNAME=''CUSTTYPE'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'IDCODE', 'IDCODE', 'So giay to', 'ID number', 4, 'MAIN', 'M', 'M', 'C',
   '999999999999', NULL, 12, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'IDDATE', 'IDDATE', 'Ngay cap', 'Issue date', 5, 'MAIN', 'M', 'M', 'D',
   '99/99/9999', 'dd/MM/yyyy', 10, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'IDPLACE', 'IDPLACE', 'Noi cap', 'Issue place', 6, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 50, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'ADDRESS', 'ADDRESS', 'Dia chi', 'Address', 7, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 100, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'CCYCD', 'CCYCD', 'Loai tien', 'Currency', 8, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 3, 'VND', 'N', 'N', 'Y',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SY'' AND CDNAME=''CCYCD'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'CREDITLMT', 'CREDITLMT', 'Han muc tin dung', 'Credit limit', 9, 'MAIN', 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'MTHLMT', 'MTHLMT', 'Han muc thang', 'Monthly limit', 10, 'MAIN', 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'REFCUSTID', 'REFCUSTID', 'Nguoi gioi thieu', 'Introduced by', 11, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 10, NULL, 'N', 'N', 'N', NULL, 'CUSTOMERX', 'SA', NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'OPNDATE', 'OPNDATE', 'Ngay mo', 'Opening date', 12, 'MAIN', 'M', 'M', 'D',
   '99/99/9999', 'dd/MM/yyyy', 10, '<$BUSDATE>', 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTOMERX', 'STATUS', 'STATUS', 'Trang thai', 'Status', 13, 'MAIN', 'C', 'C', 'C',
   NULL, NULL, 15, 'A', 'N', 'N', 'N',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SA'' AND CDNAME=''STATUS'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'ACCTNO', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 10, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'CUSTID', 'CUSTID', 'Ma khach hang', 'Customer ID', 2, 'MAIN', 'T', 'T', 'C',
   NULL, NULL, 10, '<$PARENTID>', 'Y', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'CCYCD', 'CCYCD', 'Loai tien', 'Currency', 3, 'MAIN', 'C', 'C', 'C',
   NULL, NULL, 15, 'VND', 'N', 'N', 'N',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SY'' AND CDNAME=''CCYCD'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'BALANCE', 'BALANCE', 'So du', 'Balance', 4, 'MAIN', 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'OPNDATE', 'OPNDATE', 'Ngay mo', 'Opening date', 5, 'MAIN', 'M', 'M', 'D',
   '99/99/9999', 'dd/MM/yyyy', 10, '<$BUSDATE>', 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL),
  ('SA', 'SA.CUSTACCTX', 'STATUS', 'STATUS', 'Trang thai', 'Status', 6, 'MAIN', 'C', 'C', 'C',
   NULL, NULL, 15, 'A', 'N', 'N', 'N',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SA'' AND CDNAME=''STATUS'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL);

-- Rules: frmMaster expressions are "|"-separated (field, @literal, ++ -- ** //); CHKLEV 0 refuses.
INSERT INTO FLDVAL (OBJNAME, FLDNAME, ODRNUM, VALTYPE, OPERATOR, VALEXP, ERRMSG, EN_ERRMSG, CHKLEV) VALUES
  ('SA.CUSTOMERX', 'MTHLMT', 1, 'E', 'EX', 'CREDITLMT|//|@12',
   'Han muc thang = han muc tin dung / 12', 'Monthly limit = credit limit / 12', '0'),
  ('SA.CUSTOMERX', 'IDCODE', 2, 'F', 'IN', '@^[0-9]{9,12}$',
   'So giay to phai gom 9 den 12 chu so', 'The ID number must have 9 to 12 digits', '0'),
  ('SA.CUSTOMERX', 'CREDITLMT', 3, 'V', '>=', '@0',
   'Han muc tin dung khong duoc am', 'The credit limit must not be negative', '0'),
  ('SA.CUSTOMERX', 'IDDATE', 4, 'V', '<=', '@<$BUSDATE>',
   'Ngay cap khong duoc sau ngay lam viec', 'The issue date must not be after the business date', '0'),
  ('SA.CUSTOMERX', 'OPNDATE', 5, 'V', '==', '<$WORKDATE>',
   'Ngay mo phai la ngay lam viec', 'The opening date must be a working day', '0');

INSERT INTO SEARCH (SEARCHCODE, OBJNAME, SEARCHTITLE, EN_SEARCHTITLE, SEARCHCMDSQL, ORDERBYCMDSQL) VALUES
  ('CUSTOMERX', 'SA.CUSTOMERX', 'Khach hang', 'Customers',
   'SELECT CUSTID, FULLNAME, IDCODE, ADDRESS, STATUS FROM CUSTOMERX', 'ORDER BY CUSTID'),
  ('CUSTACCTX', 'SA.CUSTACCTX', 'Tai khoan cua khach hang', 'Accounts of the customer',
   'SELECT ACCTNO, CUSTID, CCYCD, BALANCE, OPNDATE, STATUS FROM CUSTACCTX WHERE CUSTID = ''<$KEYVAL>''', 'ORDER BY ACCTNO'),
  ('ACCTX', 'SA.CUSTACCTX', 'Tai khoan', 'Accounts',
   'SELECT A.ACCTNO, C.FULLNAME CUSTNAME, A.CUSTID, A.CCYCD, A.BALANCE, A.STATUS, C.ADDRESS, C.IDCODE LICENSE, C.IDDATE, C.IDPLACE FROM CUSTACCTX A, CUSTOMERX C WHERE C.CUSTID = A.CUSTID',
   'ORDER BY ACCTNO');

INSERT INTO SEARCHFLD (SEARCHCODE, POSITION, FIELDCODE, FIELDNAME, EN_FIELDNAME, FIELDTYPE, FORMAT, WIDTH, DISPLAY, "KEY", REFVALUE) VALUES
  ('CUSTOMERX', 1, 'CUSTID', 'Ma khach hang', 'Customer ID', 'C', NULL, 90, 'Y', 'Y', 'N'),
  ('CUSTOMERX', 2, 'FULLNAME', 'Ho ten', 'Full name', 'C', NULL, 200, 'Y', 'N', 'Y'),
  ('CUSTOMERX', 3, 'IDCODE', 'So giay to', 'ID number', 'C', NULL, 100, 'Y', 'N', 'N'),
  ('CUSTOMERX', 4, 'ADDRESS', 'Dia chi', 'Address', 'C', NULL, 200, 'Y', 'N', 'N'),
  ('CUSTOMERX', 5, 'STATUS', 'Trang thai', 'Status', 'C', NULL, 60, 'Y', 'N', 'N'),
  ('CUSTACCTX', 1, 'ACCTNO', 'So tai khoan', 'Account number', 'C', NULL, 90, 'Y', 'Y', 'N'),
  ('CUSTACCTX', 2, 'CUSTID', 'Ma khach hang', 'Customer ID', 'C', NULL, 90, 'Y', 'N', 'Y'),
  ('CUSTACCTX', 3, 'CCYCD', 'Loai tien', 'Currency', 'C', NULL, 60, 'Y', 'N', 'N'),
  ('CUSTACCTX', 4, 'BALANCE', 'So du', 'Balance', 'N', '#,##0', 120, 'Y', 'N', 'N'),
  ('CUSTACCTX', 5, 'OPNDATE', 'Ngay mo', 'Opening date', 'D', 'dd/MM/yyyy', 90, 'Y', 'N', 'N'),
  ('CUSTACCTX', 6, 'STATUS', 'Trang thai', 'Status', 'C', NULL, 60, 'Y', 'N', 'N'),
  ('ACCTX', 1, 'ACCTNO', 'So tai khoan', 'Account number', 'C', NULL, 90, 'Y', 'Y', 'N'),
  ('ACCTX', 2, 'CUSTNAME', 'Chu tai khoan', 'Account holder', 'C', NULL, 200, 'Y', 'N', 'Y'),
  ('ACCTX', 3, 'CUSTID', 'Ma khach hang', 'Customer ID', 'C', NULL, 90, 'Y', 'N', 'N'),
  ('ACCTX', 4, 'CCYCD', 'Loai tien', 'Currency', 'C', NULL, 60, 'Y', 'N', 'N'),
  ('ACCTX', 5, 'BALANCE', 'So du', 'Balance', 'N', '#,##0', 120, 'Y', 'N', 'N'),
  ('ACCTX', 6, 'STATUS', 'Trang thai', 'Status', 'C', NULL, 60, 'Y', 'N', 'N');

INSERT INTO CUSTOMERX (CUSTID, FULLNAME, CUSTTYPE, IDCODE, IDDATE, IDPLACE, ADDRESS, CCYCD, CREDITLMT, MTHLMT, REFCUSTID, OPNDATE, STATUS) VALUES
  ('0001000001', 'Nguyen Van An', 'I', '012345678901', DATE '2015-03-14', 'Ha Noi', '12 Ly Thuong Kiet, Ha Noi', 'VND',
   120000000, 10000000, NULL, DATE '2026-01-05', 'A'),
  ('0001000002', 'Tran Thi Binh', 'I', '023456789012', DATE '2018-07-20', 'TP Ho Chi Minh', '45 Le Loi, TP Ho Chi Minh', 'VND',
   60000000, 5000000, '0001000001', DATE '2026-06-10', 'A'),
  ('0001000003', 'Cong ty TNHH Minh Phat', 'C', '0101234567', DATE '2020-02-02', 'Ha Noi', '8 Tran Hung Dao, Ha Noi', 'USD',
   240000, 20000, NULL, DATE '2026-09-01', 'A'),
  ('0001000004', 'Hoang Van Dung', 'I', '045678901234', DATE '2019-05-05', 'Da Nang', '3 Bach Dang, Da Nang', 'VND',
   30000000, 3000000, NULL, DATE '2026-11-02', 'A');

-- Changes to 0001000002 and 0001000004 wait for approval (approve mode shows them, Approve or Reject
-- decides them; edit of those records is refused).
INSERT INTO CUSTOMERXMEMO (CUSTID, FULLNAME, CUSTTYPE, IDCODE, IDDATE, IDPLACE, ADDRESS, CCYCD, CREDITLMT, MTHLMT, REFCUSTID, OPNDATE, STATUS) VALUES
  ('0001000002', 'Tran Thi Binh', 'I', '023456789012', DATE '2018-07-20', 'TP Ho Chi Minh', '99 Nguyen Hue, TP Ho Chi Minh', 'VND',
   90000000, 7500000, '0001000001', DATE '2026-06-10', 'A'),
  ('0001000004', 'Hoang Van Dung', 'I', '045678901234', DATE '2019-05-05', 'Da Nang', '3 Bach Dang, Da Nang', 'VND',
   80000000, 8000000, NULL, DATE '2026-11-02', 'A');
INSERT INTO APPRVEXEC (TABLE_NAME, RECORD_KEY, ACTION_FLAG, STATUS) VALUES
  ('CUSTOMERX', 'CUSTID = ''0001000002''', 'EDIT', 'N'), ('CUSTOMERX', 'CUSTID = ''0001000004''', 'EDIT', 'N');

-- The "@" button on CUSTID gives <$BRID> + the next number: 0001000005 after these four.
INSERT INTO INVENTORY (INVNAME, LASTNUM) VALUES ('CUSTOMERX.CUSTID', 4);

INSERT INTO CUSTACCTX (ACCTNO, CUSTID, CCYCD, BALANCE, OPNDATE, STATUS) VALUES
  ('0001000011', '0001000001', 'VND', 25000000, DATE '2026-01-05', 'A'),
  ('0001000012', '0001000001', 'USD', 1500, DATE '2026-03-01', 'A'),
  ('0001000021', '0001000002', 'VND', 8000000, DATE '2026-06-10', 'A'),
  ('0001000031', '0001000003', 'USD', 52000, DATE '2026-09-01', 'A');

-- ---------------------------------------------------------------------------------------------
-- frmTransact: 1120 cash deposit (every control type, lookup, search code, rules, a fee) and
-- 1121 cash withdrawal, which asks for confirmation (TLTX.CONFIRM = 'Y').
-- ---------------------------------------------------------------------------------------------
INSERT INTO TLTX (TLTXCD, TXDESC, EN_TXDESC, MODCODE, DIRECT, CHAIN, ACCTENTRY, BKDATE, BGCOLOR, VOUCHERID, MSG_ACCT, CCYCD, CONFIRM) VALUES
  ('1120', 'Nop tien mat vao tai khoan', 'Cash deposit to an account', 'TL', 'Y', 'N', 'N', 'Y', 0, NULL, '03', '05', 'N'),
  ('1121', 'Rut tien mat tu tai khoan', 'Cash withdrawal from an account', 'TL', 'Y', 'N', 'N', 'N', 0, NULL, '03', '##', 'Y');

INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, FLDTYPE, CTLTYPE, DATATYPE,
                       FLDMASK, FLDFORMAT, FLDLEN, DEFVAL, DISABLE, MANDATORY, LOOKUP, LLIST, SEARCHCODE, SRMODCODE,
                       TAGFIELD, LOOKUPNAME, PRINTINFO) VALUES
  ('TL', '1120', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C',
   NULL, NULL, 10, NULL, 'N', 'Y', 'N', NULL, 'ACCTX', 'SA', NULL, NULL, '##########'),
  ('TL', '1120', '05', 'CCYCD', 'Loai tien', 'Currency', 2, 'T', 'T', 'C',
   NULL, NULL, 3, 'VND', 'N', 'Y', 'Y',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''SY'' AND CDNAME=''CCYCD'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '06', 'PAYTYPE', 'Hinh thuc nop', 'Payment type', 3, 'C', 'C', 'C',
   NULL, NULL, 15, 'C', 'N', 'N', 'N',
   'SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE =''TL'' AND CDNAME=''PAYTYPE'' ORDER BY LSTODR',
   NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '10', 'AMT', 'So tien', 'Amount', 4, 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '11', 'VALDATE', 'Ngay gia tri', 'Value date', 5, 'M', 'M', 'D',
   '99/99/9999', 'dd/MM/yyyy', 10,
   '<$SQL>SELECT VARVALUE DEFNAME FROM SYSVAR WHERE GRNAME = ''SYSTEM'' AND VARNAME = ''CURRDATE''',
   'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '12', 'FEEAMT', 'Phi', 'Fee', 6, 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '13', 'TOTALAMT', 'Tong so tien', 'Total amount', 7, 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '30', 'DESC', 'Dien giai', 'Description', 8, 'T', 'T', 'C',
   NULL, NULL, 100, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1120', '88', 'TLID', 'Giao dich vien', 'Teller', 9, 'T', 'T', 'C',
   NULL, NULL, 4, '<$TLID>', 'Y', 'N', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1121', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C',
   NULL, NULL, 10, NULL, 'N', 'Y', 'N', NULL, 'ACCTX', 'SA', NULL, NULL, '##########'),
  ('TL', '1121', '31', 'CUSTNAME', 'Chu tai khoan', 'Account holder', 2, 'T', 'T', 'C',
   NULL, NULL, 50, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, '03', 'CUSTNAME', '03CUSTNAME'),
  ('TL', '1121', '32', 'ADDRESS', 'Dia chi', 'Address', 3, 'T', 'T', 'C',
   NULL, NULL, 100, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, '03', 'ADDRESS', '03ADDRESS'),
  ('TL', '1121', '33', 'LICENSE', 'So giay to', 'ID number', 4, 'T', 'T', 'C',
   NULL, NULL, 12, NULL, 'Y', 'N', 'N', NULL, NULL, NULL, '03', 'LICENSE', '03LICENSE'),
  ('TL', '1121', '10', 'AMT', 'So tien', 'Amount', 5, 'M', 'M', 'N',
   '#,##0', '#,##0', 20, NULL, 'N', 'Y', 'N', NULL, NULL, NULL, NULL, NULL, '##########'),
  ('TL', '1121', '30', 'DESC', 'Dien giai', 'Description', 6, 'T', 'T', 'C',
   NULL, NULL, 100, NULL, 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL, '##########');

-- Rules: frmTransact expressions are 2-character tokens (field codes, ++ -- ** //, FF fee, BD
-- business date, @literal); VALTYPE E computes, V checks; CHKLEV 0 refuses.
INSERT INTO FLDVAL (OBJNAME, FLDNAME, ODRNUM, VALTYPE, OPERATOR, VALEXP, ERRMSG, EN_ERRMSG, CHKLEV) VALUES
  ('1120', '12', 1, 'E', 'FF', NULL, 'Phi theo bieu phi', 'Fee from the fee table', '0'),
  ('1120', '13', 2, 'E', 'EX', '10++12', 'Tong so tien = so tien + phi', 'Total = amount + fee', '0'),
  ('1120', '10', 3, 'V', '>>', '@0', 'So tien phai lon hon 0', 'The amount must be greater than 0', '0'),
  ('1120', '11', 4, 'V', '<=', 'BD', 'Ngay gia tri khong duoc sau ngay lam viec', 'The value date must not be after the business date', '0'),
  ('1120', '11', 5, 'V', '==', '<$WORKDATE>', 'Ngay gia tri la ngay nghi', 'The value date is a holiday', '0'),
  ('1121', '10', 1, 'V', '>>', '@0', 'So tien phai lon hon 0', 'The amount must be greater than 0', '0');

INSERT INTO FEEMASTER (FEECD, FEENAME, GLACCTNO, FORP, FEEAMT, FEERATE, MINVAL, MAXVAL, VATRATE, REFCODE, STATUS) VALUES
  ('CASHDEP', 'Phi nop tien mat', '1131000001', 'P', 0, 0.1, 10000, 1000000, 10, NULL, 'Y');
INSERT INTO FEEMAP (TLTXCD, FEECD, AMTEXP, REFFIELD) VALUES ('1120', 'CASHDEP', '10', NULL);

INSERT INTO POSTMAP (TLTXCD, SUBTXNO, DORC, ACCTNO, CCYCD, AMTEXP) VALUES
  ('1120', '1', 'D', '@1011000001', '05', '10'),
  ('1120', '1', 'C', '03', '05', '10'),
  ('1121', '1', 'D', '03', '@VND', '10'),
  ('1121', '1', 'C', '@1011000001', '@VND', '10');

-- The broker-fee tab of SA.CUSTOMERX: its detail object OD.ODPROBRKAF opens the search ODFEEBRK.
INSERT INTO GRMASTER (MODCODE, OBJNAME, GRNAME, ODRNUM, GRTYPE, GRCAPTION, EN_GRCAPTION, SEARCHCODE, CAREBYCHK, GRBUTTONS) VALUES
  ('SA', 'SA.CUSTOMERX', 'FEES', 3, 'G', 'Phi moi gioi', 'Broker fees', 'CUSTFEEX', 'N', 'NENNNNNNNN');
INSERT INTO FEEMASTER (FEECD, FEENAME, GLACCTNO, FORP, FEEAMT, FEERATE, MINVAL, MAXVAL, VATRATE, REFCODE, STATUS) VALUES
  ('BRKSTD', 'Phi moi gioi chuan', '5111000001', 'P', 0, 0.25, 0, 0, 10, NULL, 'Y'),
  ('BRKVIP', 'Phi moi gioi uu dai', '5111000001', 'P', 0, 0.15, 0, 0, 10, NULL, 'Y');
INSERT INTO ODPROBRKAF (CUSTID, FEECD) VALUES ('0001000001', 'BRKSTD');
INSERT INTO SEARCH (SEARCHCODE, OBJNAME, SEARCHTITLE, EN_SEARCHTITLE, SEARCHCMDSQL, ORDERBYCMDSQL) VALUES
  ('CUSTFEEX', 'OD.ODPROBRKAF', 'Phi moi gioi cua khach hang', 'Broker fees of the customer',
   'SELECT B.FEECD, F.FEENAME FROM ODPROBRKAF B, FEEMASTER F WHERE F.FEECD = B.FEECD AND B.CUSTID = ''<$KEYVAL>''', 'ORDER BY B.FEECD'),
  ('ODFEEBRK', 'OD.ODPROBRKAF', 'Bieu phi moi gioi', 'Broker fee list',
   'SELECT FEECD, FEENAME, FEERATE FROM FEEMASTER WHERE FEECD LIKE ''BRK%''', 'ORDER BY FEECD');
INSERT INTO SEARCHFLD (SEARCHCODE, POSITION, FIELDCODE, FIELDNAME, EN_FIELDNAME, FIELDTYPE, FORMAT, WIDTH, DISPLAY, "KEY", REFVALUE) VALUES
  ('CUSTFEEX', 1, 'FEECD', 'Ma phi', 'Fee code', 'C', NULL, 90, 'Y', 'Y', 'N'),
  ('CUSTFEEX', 2, 'FEENAME', 'Ten phi', 'Fee name', 'C', NULL, 200, 'Y', 'N', 'Y'),
  ('ODFEEBRK', 1, 'FEECD', 'Ma phi', 'Fee code', 'C', NULL, 90, 'Y', 'Y', 'N'),
  ('ODFEEBRK', 2, 'FEENAME', 'Ten phi', 'Fee name', 'C', NULL, 200, 'Y', 'N', 'Y'),
  ('ODFEEBRK', 3, 'FEERATE', 'Ty le', 'Rate', 'N', NULL, 60, 'Y', 'N', 'N');

-- frmTransact
-- 1122 gives an account its custody code (checked when left: 10 characters, "022C" prefilled).
INSERT INTO TLTX (TLTXCD, TXDESC, EN_TXDESC, MODCODE, DIRECT, CHAIN, ACCTENTRY, BKDATE, BGCOLOR, MSG_ACCT, CCYCD, CONFIRM) VALUES
  ('1122', 'Cap so luu ky cho tai khoan', 'Custody code of an account', 'TL', 'Y', 'N', 'N', 'N', 1, '03', '##', 'N');
INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, FLDTYPE, CTLTYPE, DATATYPE,
                       FLDLEN, DISABLE, MANDATORY, SEARCHCODE, SRMODCODE, PRINTINFO) VALUES
  ('TL', '1122', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C', 10, 'N', 'Y', 'ACCTX', 'SA', '##########'),
  ('TL', '1122', '02', 'CUSTODYCD', 'So luu ky', 'Custody code', 2, 'T', 'T', 'C', 10, 'N', 'Y', NULL, NULL, '##########'),
  ('TL', '1122', '30', 'DESC', 'Dien giai', 'Description', 3, 'T', 'T', 'C', 100, 'N', 'N', NULL, NULL, '##########');
INSERT INTO AFTYPE (ACTYPE, TYPENAME, EN_TYPENAME, CAREBY) VALUES
  ('0001', 'Tai khoan thuong', 'Normal account', NULL),
  ('0002', 'Tai khoan ky quy', 'Margin account', '0001');

-- The voucher: the branch's report settings (its branch and teller are those below) (no DIRRPTFILES:
-- the forms are in REPORTS beside the program), and 1123, a cash deposit whose form is
-- REPORTS/V1123.rpt (formula fields named by PDEFNAME). 1121's form C1121 is not shipped.
INSERT INTO SYSVAR (GRNAME, VARNAME, VARVALUE, VARDESC, EN_VARDESC) VALUES
  ('SYSTEM', 'BRNAME', 'Cong ty Chung khoan - Chi nhanh Ha Noi', 'Ten chi nhanh', 'Branch name'),
  ('SYSTEM', 'BRADDRESS', '12 Ly Thai To, Ha Noi', 'Dia chi chi nhanh', 'Branch address'),
  ('SYSTEM', 'BRPHONEFAX', '024 3825 0000 / 024 3825 0001', 'Dien thoai / fax', 'Phone / fax'),
  ('SYSTEM', 'HEADOFFICE', '1 Trang Tien, Ha Noi', 'Tru so chinh', 'Head office'),
  ('SYSTEM', 'DEALINGCUSTODYCD', '022C', 'Ma luu ky giao dich', 'Dealing custody code');
INSERT INTO TLTX (TLTXCD, TXDESC, EN_TXDESC, MODCODE, DIRECT, CHAIN, ACCTENTRY, BKDATE, BGCOLOR, VOUCHERID, MSG_ACCT, CCYCD, CONFIRM) VALUES
  ('1123', 'Nop tien mat co phieu thu', 'Cash deposit with a voucher', 'TL', 'Y', 'N', 'N', 'N', 0, 'V1123', '03', '##', 'N');
UPDATE TLTX SET VOUCHERID = 'C1121' WHERE TLTXCD = '1121';
INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, FLDTYPE, CTLTYPE, DATATYPE,
                       FLDMASK, FLDFORMAT, FLDLEN, DISABLE, MANDATORY, SEARCHCODE, SRMODCODE, PDEFNAME) VALUES
  ('TL', '1123', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C', NULL, NULL, 10, 'N', 'Y', 'ACCTX', 'SA', 'P_ACCTNO'),
  ('TL', '1123', '10', 'AMT', 'So tien', 'Amount', 2, 'M', 'M', 'N', '#,##0', '#,##0', 20, 'N', 'Y', NULL, NULL, 'P_AMT'),
  ('TL', '1123', '30', 'DESC', 'Dien giai', 'Description', 3, 'T', 'T', 'C', NULL, NULL, 100, 'N', 'N', NULL, NULL, 'P_DESC');
INSERT INTO FLDVAL (OBJNAME, FLDNAME, ODRNUM, VALTYPE, OPERATOR, VALEXP, ERRMSG, EN_ERRMSG, CHKLEV) VALUES
  ('1123', '10', 1, 'V', '>>', '@0', 'So tien phai lon hon 0', 'The amount must be greater than 0', '0');
INSERT INTO POSTMAP (TLTXCD, SUBTXNO, DORC, ACCTNO, CCYCD, AMTEXP) VALUES
  ('1123', '1', 'D', '@1011000001', '@VND', '10'),
  ('1123', '1', 'C', '03', '@VND', '10');

-- 1130 manual entries (Entries button), 1171 account inquiry (its row offers 1124), 1172 account history, 8873 clearing schedule (its
-- rows open 8821-8824 by DUETYPE); 1124 withdrawal by the holder or a linked person (F9 on 03).
INSERT INTO TLTX (TLTXCD, TXDESC, EN_TXDESC, MODCODE, DIRECT, CHAIN, MSG_ACCT, CCYCD, CONFIRM, INQSQL) VALUES
  ('1171', 'Tra cuu tai khoan', 'Account inquiry', 'TL', 'Y', 'N', '03', '##', 'N',
   'SELECT A.ACCTNO, C.FULLNAME CUSTNAME, A.CCYCD, A.BALANCE, ''1124'' TLTXCD FROM CUSTACCTX A, CUSTOMERX C WHERE C.CUSTID = A.CUSTID AND A.ACCTNO = @F03'),
  ('1172', 'Lich su giao dich tai khoan', 'Account history', 'TL', 'Y', 'N', '03', '##', 'N',
   'SELECT TXNUM, TXDATE, DORC, CCYCD, AMT FROM GLTRAN G WHERE ACCTNO = @F03 AND NOT EXISTS (SELECT 1 FROM TLLOG L WHERE L.TXNUM = G.TXNUM AND L.TXDATE = G.TXDATE AND L.TXSTATUS = ''4'') ORDER BY TXDATE, TXNUM'),
  ('8873', 'Lich thanh toan bu tru', 'Clearing schedule', 'TL', 'Y', 'N', NULL, '##', 'N',
   'SELECT AUTOID, DUETYPE, ACCTNO, AMT, DUEDATE FROM CLRSCHD WHERE DUEDATE <= TO_DATE(@F11, ''dd/MM/yyyy'') AND STATUS = ''P'' ORDER BY AUTOID'),
  ('1124', 'Rut tien mat theo uy quyen', 'Cash withdrawal by a holder or linked person', 'TL', 'N', 'Y', '03', '##', 'N', NULL),
  ('1130', 'Hach toan thu cong', 'Manual entries', 'TL', 'Y', 'N', NULL, '##', 'N', NULL),
  ('8821', 'Thanh toan tien', 'Money paid out', 'TL', 'N', 'Y', '03', '##', 'N', NULL),
  ('8822', 'Nhan tien', 'Money received', 'TL', 'N', 'Y', '03', '##', 'N', NULL),
  ('8823', 'Giao chung khoan', 'Securities delivered', 'TL', 'N', 'Y', '03', '##', 'N', NULL),
  ('8824', 'Nhan chung khoan', 'Securities received', 'TL', 'N', 'Y', '03', '##', 'N', NULL);
INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, FLDTYPE, CTLTYPE, DATATYPE,
                       FLDMASK, FLDFORMAT, FLDLEN, DEFVAL, DISABLE, MANDATORY, SEARCHCODE, SRMODCODE, LCHK, LOOKUPNAME, CHAINNAME) VALUES
  ('TL', '1171', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C', NULL, NULL, 10, NULL, 'N', 'Y', 'ACCTX', 'SA', 'N', NULL, NULL),
  ('TL', '1171', '04', 'TLTXCD', 'Giao dich tiep theo', 'Next transaction', 2, 'T', 'T', 'C', NULL, NULL, 4, NULL, 'N', 'N', NULL, NULL, 'N', NULL, NULL),
  ('TL', '1130', '30', 'DESC', 'Dien giai', 'Description', 1, 'T', 'T', 'C', NULL, NULL, 100, NULL, 'N', 'N', NULL, NULL, 'N', NULL, NULL),
  ('TL', '1172', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C', NULL, NULL, 10, NULL, 'N', 'Y', 'ACCTX', 'SA', 'N', NULL, NULL),
  ('TL', '8873', '11', 'DUEDATE', 'Den ngay', 'Due by', 1, 'M', 'M', 'D', '99/99/9999', 'dd/MM/yyyy', 10, '<$BUSDATE>', 'N', 'Y', NULL, NULL, 'N', NULL, NULL),
  ('TL', '1124', '03', 'ACCTNO', 'So tai khoan', 'Account number', 1, 'T', 'T', 'C', NULL, NULL, 10, NULL, 'N', 'Y', NULL, NULL, 'Y', NULL, 'ACCTNO'),
  ('TL', '1124', '31', 'FULLNAME', 'Nguoi nhan tien', 'Paid to', 2, 'T', 'T', 'C', NULL, NULL, 50, NULL, 'N', 'Y', NULL, NULL, 'N', '03FULLNAME', 'CUSTNAME'),
  ('TL', '1124', '33', 'LICENSE', 'So giay to', 'ID number', 3, 'T', 'T', 'C', NULL, NULL, 12, NULL, 'N', 'N', NULL, NULL, 'N', '03LICENSE', NULL),
  ('TL', '1124', '34', 'CUSTID', 'Ma khach hang', 'Customer ID', 4, 'T', 'T', 'C', NULL, NULL, 10, NULL, 'Y', 'N', NULL, NULL, 'N', '03CUSTID', NULL),
  ('TL', '1124', '10', 'AMT', 'So tien', 'Amount', 5, 'M', 'M', 'N', '#,##0', '#,##0', 20, NULL, 'N', 'Y', NULL, NULL, 'N', NULL, NULL);
INSERT INTO FLDMASTER (MODCODE, OBJNAME, FLDNAME, DEFNAME, CAPTION, EN_CAPTION, ODRNUM, FLDTYPE, CTLTYPE, DATATYPE, FLDMASK, FLDFORMAT, FLDLEN, DISABLE, CHAINNAME)
  SELECT 'TL', T.TLTXCD, F.* FROM TLTX T, (
    SELECT '01' FLDNAME, 'AUTOID' DEFNAME, 'So lich' CAPTION, 'Schedule number' EN_CAPTION, 1 ODRNUM, 'T' FLDTYPE, 'T' CTLTYPE, 'C' DATATYPE, NULL FLDMASK, NULL FLDFORMAT, 10 FLDLEN, 'Y' DISABLE, 'AUTOID' CHAINNAME FROM DUAL
    UNION ALL SELECT '03', 'ACCTNO', 'So tai khoan', 'Account number', 2, 'T', 'T', 'C', NULL, NULL, 10, 'N', 'ACCTNO' FROM DUAL
    UNION ALL SELECT '10', 'AMT', 'So tien', 'Amount', 3, 'M', 'M', 'N', '#,##0', '#,##0', 20, 'N', 'AMT' FROM DUAL) F
  WHERE T.TLTXCD BETWEEN '8821' AND '8824';
UPDATE TLTX SET ACCTENTRY = 'Y' WHERE TLTXCD = '1130';
INSERT INTO CLRSCHD (AUTOID, DUETYPE, ACCTNO, AMT, DUEDATE, STATUS) VALUES
  (1, 'RM', '0001000011', 5000000, DATE '2026-12-14', 'P'), (2, 'SM', '0001000021', 3000000, DATE '2026-12-14', 'P'),
  (3, 'RS', '0001000012', 100, DATE '2026-12-11', 'P'), (4, 'SS', '0001000031', 200, DATE '2026-12-14', 'P'),
  (5, 'SS', '0001000011', 300, DATE '2026-12-15', 'P');
INSERT INTO GLTRAN (TXNUM, TXDATE, SUBTXNO, DORC, CCYCD, ACCTNO, AMT) VALUES
  ('0001000901', DATE '2026-12-10', '1', 'C', 'USD', '0001000012', 700), ('0001000902', DATE '2026-12-11', '1', 'D', 'USD', '0001000012', 250);

-- Teller 0001 may post up to 100,000,000 alone; a larger amount waits for an officer's approval.
INSERT INTO TLPROFILES (TLID, TLNAME, TLFULLNAME, BRID, TLLIMIT) VALUES
  ('0001', 'an.nv', 'Nguyen Van An', '0001', 100000000),
  ('0002', 'binh.tt', 'Tran Thi Binh', '0001', 5000000000);
INSERT INTO BRGRP (BRID, BRNAME) VALUES ('0001', 'Chi nhanh Ha Noi');
-- A cash deposit of the day before, completed and approved (the log of past days).
INSERT INTO TLLOGALL (TXNUM, TXDATE, TLTXCD, BRID, TLID, OFFID, TXSTATUS, BUSDATE, TXDESC, OVRRQD, CHKTIME) VALUES
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '1120', '0001', '0001', '0002', '1', TO_DATE('11/12/2026', 'dd/MM/yyyy'), 'Nop tien', '@00', '10:15:00');
INSERT INTO TLLOGFLDALL (TXNUM, TXDATE, FLDCD, NVALUE, CVALUE) VALUES
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '03', 0, '0001000001'),
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '05', 0, 'VND'),
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '10', 250000000, NULL),
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '30', 0, 'Nop tien');
INSERT INTO GLTRANA (TXNUM, TXDATE, SUBTXNO, DORC, CCYCD, ACCTNO, AMT) VALUES
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '1', 'D', 'VND', '1011000001', 250000000),
  ('0001000900', TO_DATE('11/12/2026', 'dd/MM/yyyy'), '1', 'C', 'VND', '0001000001', 250000000);
