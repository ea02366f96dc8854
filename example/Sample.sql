-- Sample consolidation database for the example program and the tests.
-- Build it with:  sqlite3 sample.db < example/Sample.sql
-- Tables are SQLite tables; text columns compare case-insensitively as in Access, and Yes/No
-- columns hold -1 (True) and 0 (False). Stored query text is Access SQL.

-- Users who may log on
CREATE TABLE user (user TEXT COLLATE NOCASE, Password TEXT COLLATE NOCASE);
INSERT INTO user VALUES ('ADMIN', 'secret');
INSERT INTO user VALUES ('CLERK', 'clerk');

-- The aspect this database serves (only the first row is read)
CREATE TABLE GAXL_ASPECTS (aspect_id TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO GAXL_ASPECTS VALUES ('CONS', 'Consolidation sample');

-- Characteristics of the aspect
CREATE TABLE GAXL_CHAR_DEF (char_id TEXT COLLATE NOCASE, summable BIT, IsSet BIT, IsBreakdown BIT,
  descr TEXT COLLATE NOCASE, AlphaExit TEXT COLLATE NOCASE, AllowWildcard BIT, length SHORT,
  Field TEXT COLLATE NOCASE, visible BIT, hasValues BIT, hasSets BIT, hasHiers BIT, hasAttribs BIT,
  newGroup BIT, lazyCompound BYTE, hierRollup BIT);
INSERT INTO GAXL_CHAR_DEF VALUES ('DIMEN', 0, 0, 0, 'Dimension', '', 0, 2, 'Dimen', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RVERS', 0, 0, 0, 'Version', '', 0, 3, 'Rvers', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RYEAR', 0, 0, 0, 'Fiscal year', '', 0, 4, 'Ryear', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('PERID', 0, 0, 0, 'Period', '', 0, 3, 'Perid', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('BUNIT', -1, 0, 0, 'Consolidation unit', '', 0, 6, 'Bunit', -1, -1, -1, -1, -1, -1, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RITEM', -1, 0, 0, 'Item', 'A', 0, 10, 'Item', -1, -1, -1, -1, -1, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('KEYFIG', 0, 0, 0, 'Key figure', '', 0, 10, NULL, -1, -1, 0, 0, 0, 0, 0, 0);

-- Consolidation units depend on the dimension (for values, hierarchies and sets, not attributes)
CREATE TABLE GAXL_CHAR_DEPEND (char_id TEXT COLLATE NOCASE, depchar_id TEXT COLLATE NOCASE,
  single_value BIT, hierarchy BIT, "Set" BIT, Attribute BIT);
INSERT INTO GAXL_CHAR_DEPEND VALUES ('BUNIT', 'DIMEN', -1, -1, -1, 0);

-- A hierarchy node of consolidation units is read as a set of units
CREATE TABLE GAXL_ALIAS (char_id TEXT COLLATE NOCASE, new_id TEXT COLLATE NOCASE,
  new_type TEXT COLLATE NOCASE, value_type TEXT COLLATE NOCASE);
INSERT INTO GAXL_ALIAS VALUES ('BUNIT', 'BUNIT', 'S', 'N');

-- Key figures: the FILC_DB column that holds them, and the column or statement that gives the unit
CREATE TABLE GAXL_KEYFIG (value_id TEXT COLLATE NOCASE, field TEXT COLLATE NOCASE, unit TEXT COLLATE NOCASE,
  SQLStatement MEMO, ChangesOn TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO GAXL_KEYFIG VALUES ('HW', 'HW', 'Tcurr', NULL, 'Bunit', 'Value in local currency');
INSERT INTO GAXL_KEYFIG VALUES ('QTY', 'Qty', NULL, 'SELECT Qunit AS unit FROM Item_T WHERE Item = [PItem]', 'Item', 'Quantity');

-- Queries the connector opens by name (ID), in Access SQL
CREATE TABLE GAXL_QUERIES (ID TEXT COLLATE NOCASE, sql MEMO, documentation MEMO);

-- Program texts; &1 stands for the message's parameter
CREATE TABLE GAXL_PROGRAM_TEXTS (text_id TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIC', 'Characteristic &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIA', 'Aspect &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIT', 'Attribute &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIH', 'Hierarchy &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZNS', 'Characteristic &1 cannot be summed');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZSA', 'Sign handling is ambiguous');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIM', 'Set &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIV', 'Characteristic value &1 is not valid');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIX', 'The X axis has no valid header');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIY', 'The Y axis has no valid header');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIB', 'A dependent characteristic is not specified');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZNK', 'No key figure is specified');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZMU', 'The unit of &1 is missing');
