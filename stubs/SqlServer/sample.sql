-- Sample data for the SQL Server stand-in: the program's four databases, loaded (anew) with
-- `sqlite3 < sample.sql` in the stand-in's data folder. Rows of Ｔ＿図書 without a Ｔ＿図書詳細 row of
-- the same ID are orphans; in Sp_dbv60sql orphan 3 shares its 登録番号 with the kept row 2, and in
-- Sp_dbv50sql one orphan has no ID.
ATTACH 'SCHOOLPRO/Sp_dbv60sql.mdf' AS v60;
ATTACH 'SCHOOLPRO/未返却図書60sql.mdf' AS u60;
ATTACH 'SQLEXPRESS/Sp_dbv50sql.mdf' AS v50;
ATTACH 'SQLEXPRESS/未返却図書sql.mdf' AS u50;
DROP TABLE IF EXISTS v60.[Ｔ＿図書]; DROP TABLE IF EXISTS v60.[Ｔ＿図書詳細]; DROP TABLE IF EXISTS u60.[Ｔ＿未返却図書];
DROP TABLE IF EXISTS v50.[Ｔ＿図書]; DROP TABLE IF EXISTS v50.[Ｔ＿図書詳細]; DROP TABLE IF EXISTS u50.[Ｔ＿未返却図書];
CREATE TABLE v60.[Ｔ＿図書] (ID INTEGER, 登録番号 TEXT);
CREATE TABLE v60.[Ｔ＿図書詳細] (ID INTEGER);
INSERT INTO v60.[Ｔ＿図書] VALUES (1, 'A001'), (2, 'A002'), (3, 'A002'), (4, 'A004'), (5, 'A005');
INSERT INTO v60.[Ｔ＿図書詳細] VALUES (1), (2), (4);
CREATE TABLE u60.[Ｔ＿未返却図書] (ID INTEGER, 登録番号 TEXT);
INSERT INTO u60.[Ｔ＿未返却図書] VALUES (1, 'A001');
CREATE TABLE v50.[Ｔ＿図書] (ID INTEGER, 登録番号 TEXT);
CREATE TABLE v50.[Ｔ＿図書詳細] (ID INTEGER);
INSERT INTO v50.[Ｔ＿図書] VALUES (1, 'B001'), (2, 'B002'), (3, 'B003'), (NULL, 'B004');
INSERT INTO v50.[Ｔ＿図書詳細] VALUES (1), (2);
CREATE TABLE u50.[Ｔ＿未返却図書] (ID INTEGER, 登録番号 TEXT);
INSERT INTO u50.[Ｔ＿未返却図書] VALUES (1, 'B001');
