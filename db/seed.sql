-- The rows that define what the screens show.
INSERT INTO SYSVAR (GRNAME, VARNAME, VARVALUE, VARDESC, EN_VARDESC) VALUES
  ('SYSTEM', 'CURRDATE', '14/12/2026', 'Ngay lam viec', 'Business date'),
  ('SYSTEM', 'BRSTATUS', '0', 'Trang thai chi nhanh (1 = hoat dong)', 'Branch status (1 = active)');

INSERT INTO SYNCODE (ODRNUM, MODCODE, OBJNAME, DESCOBJ, EN_DESCOBJ, SYNCMD) VALUES
  (30, 'SA', 'SYSVAR', 'Bien he thong', 'System variables', 'SELECT * FROM SYSVAR'),
  (10, 'SA', 'BRANCH', 'Danh sach chi nhanh', 'Branch list', 'SELECT * FROM BRGRP'),
  (20, 'SA', 'ALLCODE', 'Bang ma chung', 'Common codes', 'SELECT * FROM ALLCODE');
