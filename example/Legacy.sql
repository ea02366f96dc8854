-- Turns a database built from Sample.sql into the older layout, on which SetData's validation runs
-- the older rule engine: no VAL_FILC_DB, System.Langu CHAR(1) and ValArea.HB SHORT.
--   sqlite3 sample.db < example/Legacy.sql
DROP TABLE VAL_FILC_DB;
DROP TABLE System;
CREATE TABLE System (Langu CHAR(1));
INSERT INTO System VALUES ('E');
DROP TABLE ValArea;
CREATE TABLE ValArea (HB SHORT, descr TEXT COLLATE NOCASE);
INSERT INTO ValArea VALUES (1, 'Second valuation');
