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

-- Characteristics of the aspect; a breakdown characteristic holds NNNN on rows that are not broken down
CREATE TABLE GAXL_CHAR_DEF (char_id TEXT COLLATE NOCASE, summable BIT, IsSet BIT, IsBreakdown BIT,
  descr TEXT COLLATE NOCASE, AlphaExit TEXT COLLATE NOCASE, AllowWildcard BIT, length SHORT,
  Field TEXT COLLATE NOCASE, visible BIT, hasValues BIT, hasSets BIT, hasHiers BIT, hasAttribs BIT,
  newGroup BIT, lazyCompound BYTE, hierRollup BIT);
INSERT INTO GAXL_CHAR_DEF VALUES ('DIMEN', 0, 0, 0, 'Dimension', '', 0, 2, 'Dimen', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RVERS', 0, 0, 0, 'Version', '', 0, 3, 'Rvers', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RYEAR', 0, 0, 0, 'Fiscal year', '', 0, 4, 'Ryear', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('PERID', 0, 0, 0, 'Period', 'L', 0, 3, 'Perid', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('BUNIT', -1, -1, 0, 'Consolidation unit', '', 0, 6, 'Bunit', -1, -1, -1, -1, -1, -1, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('PBUNIT', 0, 0, -1, 'Partner unit', '', 0, 6, 'Buptr', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RITEM', -1, -1, 0, 'Item', 'A', 0, 10, 'Item', -1, -1, -1, -1, -1, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('KEYFIG', 0, 0, 0, 'Key figure', '', 0, 10, 'KEYFIG', -1, -1, 0, 0, 0, 0, 0, 0);

-- Consolidation units depend on the dimension (for values, hierarchies and sets, not attributes)
CREATE TABLE GAXL_CHAR_DEPEND (char_id TEXT COLLATE NOCASE, depchar_id TEXT COLLATE NOCASE,
  single_value BIT, hierarchy BIT, "Set" BIT, Attribute BIT);
INSERT INTO GAXL_CHAR_DEPEND VALUES ('BUNIT', 'DIMEN', -1, -1, -1, 0);

-- A hierarchy node of consolidation units is read as a plain value (GAXL_EXPAND_BUNIT expands it)
CREATE TABLE GAXL_ALIAS (char_id TEXT COLLATE NOCASE, new_id TEXT COLLATE NOCASE,
  new_type TEXT COLLATE NOCASE, value_type TEXT COLLATE NOCASE);
INSERT INTO GAXL_ALIAS VALUES ('BUNIT', 'BUNIT', 'V', 'N');

-- Key figures: the FILC_DB column that holds them, and the column or statement that gives the unit
CREATE TABLE GAXL_KEYFIG (value_id TEXT COLLATE NOCASE, field TEXT COLLATE NOCASE, unit TEXT COLLATE NOCASE,
  SQLStatement MEMO, ChangesOn TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO GAXL_KEYFIG VALUES ('HW', 'HW', NULL, 'SELECT Tcurr AS unit FROM Bunit_T WHERE Bunit = [PBunit]', 'Bunit', 'Value in local currency');
INSERT INTO GAXL_KEYFIG VALUES ('QTY', 'Qty', NULL, 'SELECT Qunit AS unit FROM item WHERE item = [PItem]', 'Item', 'Quantity');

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

-- Saved queries (the DAO stand-in's own table of QueryDefs), in Access SQL
CREATE TABLE MSysQueryDefs (Name TEXT COLLATE NOCASE, SQL MEMO, LastUpdated TEXT);

-- Master data
CREATE TABLE Dimen_T (Dimen TEXT COLLATE NOCASE, Txt TEXT COLLATE NOCASE);
INSERT INTO Dimen_T VALUES ('C1', 'Legal consolidation'), ('C2', 'Management consolidation');
CREATE TABLE Rvers_T (Rvers TEXT COLLATE NOCASE, Txt TEXT COLLATE NOCASE);
INSERT INTO Rvers_T VALUES ('100', 'Actual'), ('200', 'Plan');
CREATE TABLE Ryear_T (Ryear TEXT COLLATE NOCASE, Txt TEXT COLLATE NOCASE);
INSERT INTO Ryear_T VALUES ('2025', 'Fiscal year 2025'), ('2026', 'Fiscal year 2026');
CREATE TABLE Perid_T (Perid TEXT COLLATE NOCASE, Txt TEXT COLLATE NOCASE);
INSERT INTO Perid_T VALUES ('003', 'First quarter'), ('006', 'Second quarter'), ('009', 'Third quarter'), ('012', 'Fourth quarter');
CREATE TABLE Bunit_T (Dimen TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Txt TEXT COLLATE NOCASE,
  Country TEXT COLLATE NOCASE, Tcurr TEXT COLLATE NOCASE);
INSERT INTO Bunit_T VALUES ('C1', 'C1000', 'Holding AG', 'DE', 'EUR'), ('C1', 'C2000', 'Sales GmbH', 'DE', 'EUR'),
  ('C1', 'C3000', 'Sales Inc', 'US', 'USD'), ('C2', 'M1000', 'Segment Europe', 'DE', 'EUR'),
  ('C2', 'M2000', 'Segment Americas', 'US', 'USD');
-- Items of item catalog 01; item numbers are stored with leading zeros (AlphaExit A)
-- (sumitem: computed by the posting, never written directly)
CREATE TABLE item (itclg TEXT COLLATE NOCASE, item TEXT COLLATE NOCASE, sign TEXT COLLATE NOCASE, Qunit TEXT COLLATE NOCASE, sumitem BIT);
INSERT INTO item VALUES ('01', '0000010000', '+', NULL, 0), ('01', '0000020000', '+', NULL, 0), ('01', '0000030000', '-', NULL, 0),
  ('01', '0000040000', '-', 'PC', 0), ('01', '0000050000', '+', 'PC', 0), ('01', '0000090000', '-', NULL, -1);
CREATE TABLE Item_T (Itclg TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE, Txtmi TEXT COLLATE NOCASE);
INSERT INTO Item_T VALUES ('01', '0000010000', 'Fixed assets'), ('01', '0000020000', 'Receivables'),
  ('01', '0000030000', 'Equity'), ('01', '0000040000', 'Revenue'), ('01', '0000050000', 'Cost of sales'),
  ('01', '0000090000', 'Net income');

-- Which values of a characteristic a user may read, and may write
CREATE TABLE GAXL_AUTH (user TEXT COLLATE NOCASE, char_id TEXT COLLATE NOCASE, value_id TEXT COLLATE NOCASE, may_write BIT);
INSERT INTO GAXL_AUTH VALUES ('ADMIN', 'RVERS', '100', -1), ('ADMIN', 'RVERS', '200', -1), ('CLERK', 'RVERS', '100', 0);

-- Sets and their values
CREATE TABLE CharSet (char_id TEXT COLLATE NOCASE, set_id TEXT COLLATE NOCASE, Dimen TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO CharSet VALUES ('BUNIT', 'GERMANY', 'C1', 'German units'), ('BUNIT', 'ALL', 'C1', 'All legal units'),
  ('BUNIT', 'ALL', 'C2', 'All segments'), ('RITEM', 'BALANCE', NULL, 'Balance sheet items'),
  ('RITEM', 'PL', NULL, 'Profit and loss items');
CREATE TABLE CharSetVal (char_id TEXT COLLATE NOCASE, set_id TEXT COLLATE NOCASE, value_id TEXT COLLATE NOCASE);
INSERT INTO CharSetVal VALUES ('BUNIT', 'GERMANY', 'C1000'), ('BUNIT', 'GERMANY', 'C2000'), ('BUNIT', 'ALL', 'C1000'),
  ('BUNIT', 'ALL', 'C2000'), ('BUNIT', 'ALL', 'C3000'), ('BUNIT', 'ALL', 'M1000'), ('BUNIT', 'ALL', 'M2000'),
  ('RITEM', 'BALANCE', '0000010000'), ('RITEM', 'BALANCE', '0000020000'), ('RITEM', 'BALANCE', '0000030000'),
  ('RITEM', 'PL', '0000040000'), ('RITEM', 'PL', '0000050000');

-- Hierarchies: top nodes (IsLeaf 1 = leaf) and the nodes below them (IsLeaf -1 = leaf)
CREATE TABLE Hier (char_id TEXT COLLATE NOCASE, hier_id TEXT COLLATE NOCASE, Dimen TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE);
INSERT INTO Hier VALUES ('BUNIT', 'H1', 'C1', 'Group structure'), ('RITEM', 'FS', NULL, 'Financial statement');
CREATE TABLE HierTop (char_id TEXT COLLATE NOCASE, hier_id TEXT COLLATE NOCASE, node_id TEXT COLLATE NOCASE,
  descr TEXT COLLATE NOCASE, IsLeaf SHORT);
INSERT INTO HierTop VALUES ('BUNIT', 'H1', 'GROUP', 'Group', 0), ('RITEM', 'FS', 'BS', 'Balance sheet', 0),
  ('RITEM', 'FS', 'PL', 'Profit and loss', 0);
-- (depth: how far the node lies below the top)
CREATE TABLE HierNode (char_id TEXT COLLATE NOCASE, parent_id TEXT COLLATE NOCASE, node_id TEXT COLLATE NOCASE,
  descr TEXT COLLATE NOCASE, IsLeaf SHORT, depth SHORT);
INSERT INTO HierNode VALUES ('BUNIT', 'GROUP', 'EUROPE', 'Europe', 0, 1), ('BUNIT', 'GROUP', 'C3000', 'Sales Inc', -1, 1),
  ('BUNIT', 'EUROPE', 'C1000', 'Holding AG', -1, 2), ('BUNIT', 'EUROPE', 'C2000', 'Sales GmbH', -1, 2),
  ('RITEM', 'BS', '0000010000', 'Fixed assets', -1, 1), ('RITEM', 'BS', '0000020000', 'Receivables', -1, 1),
  ('RITEM', 'BS', '0000030000', 'Equity', -1, 1), ('RITEM', 'PL', '0000040000', 'Revenue', -1, 1),
  ('RITEM', 'PL', '0000050000', 'Cost of sales', -1, 1);

-- Attributes
CREATE TABLE CharAttr (char_id TEXT COLLATE NOCASE, attrib_id TEXT COLLATE NOCASE, descr TEXT COLLATE NOCASE, visible BIT);
INSERT INTO CharAttr VALUES ('BUNIT', 'COUNTRY', 'Country', -1), ('BUNIT', 'CURRENCY', 'Local currency', -1),
  ('RITEM', 'SIGN', 'Sign', -1), ('RITEM', 'INTERNAL', 'Internal key', 0);

-- Values of each characteristic (saved queries: GetData opens them by name)
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_DIMEN', 'SELECT Dimen AS value_id, GAXL_CHAR_DEF.length, Txt AS descr FROM Dimen_T, GAXL_CHAR_DEF WHERE GAXL_CHAR_DEF.char_id = "DIMEN" ORDER BY Dimen;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_RVERS', 'PARAMETERS [PUSER] Text(255); SELECT Rvers AS value_id, GAXL_CHAR_DEF.length, Txt AS descr FROM Rvers_T, GAXL_CHAR_DEF WHERE GAXL_CHAR_DEF.char_id = "RVERS" AND Rvers IN (SELECT value_id FROM GAXL_AUTH WHERE user = [PUSER] AND char_id = "RVERS") ORDER BY Rvers;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_RYEAR', 'SELECT Ryear AS value_id, GAXL_CHAR_DEF.length, Txt AS descr FROM Ryear_T, GAXL_CHAR_DEF WHERE GAXL_CHAR_DEF.char_id = "RYEAR" ORDER BY Ryear;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_PERID', 'SELECT Perid AS value_id, GAXL_CHAR_DEF.length, Txt AS descr FROM Perid_T, GAXL_CHAR_DEF WHERE GAXL_CHAR_DEF.char_id = "PERID" ORDER BY Perid;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_BUNIT', 'PARAMETERS [PDIMEN] Text(255); SELECT Bunit AS value_id, GAXL_CHAR_DEF.length, Txt AS descr FROM Bunit_T, GAXL_CHAR_DEF WHERE GAXL_CHAR_DEF.char_id = "BUNIT" AND Dimen = [PDIMEN] ORDER BY Bunit;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_RITEM', 'SELECT item.item AS value_id, GAXL_CHAR_DEF.length, Item_T.Txtmi AS descr FROM item, Item_T, GAXL_CHAR_DEF WHERE Item_T.Itclg = item.itclg AND Item_T.Item = item.item AND GAXL_CHAR_DEF.char_id = "RITEM" ORDER BY item.item;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_CHAR_VAL_KEYFIG', 'SELECT value_id, Null AS length, descr FROM GAXL_KEYFIG ORDER BY value_id;', '2026-11-30 10:00:00');

-- Sets, hierarchies and attributes
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHAR_SET_BUNIT', 'PARAMETERS [PDIMEN] Text(255); SELECT set_id, descr FROM CharSet WHERE char_id = "BUNIT" AND Dimen = [PDIMEN] ORDER BY set_id;', 'Sets of consolidation units of a dimension');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHAR_SET_RITEM', 'SELECT set_id, descr FROM CharSet WHERE char_id = "RITEM" ORDER BY set_id;', 'Sets of items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SET_VAL_BUNIT', 'PARAMETERS [PBUNIT] Text(255), [PDIMEN] Text(255); SELECT CharSetVal.value_id, GAXL_CHAR_DEF.length, Bunit_T.Txt AS descr FROM CharSetVal, Bunit_T, GAXL_CHAR_DEF WHERE CharSetVal.char_id = "BUNIT" AND CharSetVal.set_id = [PBUNIT] AND Bunit_T.Dimen = [PDIMEN] AND Bunit_T.Bunit = CharSetVal.value_id AND GAXL_CHAR_DEF.char_id = "BUNIT" ORDER BY CharSetVal.value_id;', 'Units of a set');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SET_VAL_RITEM', 'PARAMETERS [PRITEM] Text(255); SELECT CharSetVal.value_id, GAXL_CHAR_DEF.length, Item_T.Txtmi AS descr FROM CharSetVal, Item_T, GAXL_CHAR_DEF WHERE CharSetVal.char_id = "RITEM" AND CharSetVal.set_id = [PRITEM] AND Item_T.Item = CharSetVal.value_id AND GAXL_CHAR_DEF.char_id = "RITEM" ORDER BY CharSetVal.value_id;', 'Items of a set');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHAR_HIER_BUNIT', 'PARAMETERS [PDIMEN] Text(255); SELECT Hier.hier_id, Hier.char_id, GAXL_CHAR_DEF.length, Hier.descr FROM Hier, GAXL_CHAR_DEF WHERE Hier.char_id = "BUNIT" AND Hier.Dimen = [PDIMEN] AND GAXL_CHAR_DEF.char_id = Hier.char_id;', 'Hierarchies of consolidation units of a dimension');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHAR_HIER_RITEM', 'SELECT Hier.hier_id, GAXL_CHAR_DEF.length, Hier.descr FROM Hier, GAXL_CHAR_DEF WHERE Hier.char_id = "RITEM" AND GAXL_CHAR_DEF.char_id = "RITEM";', 'Hierarchies of items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_HIER_TOP_BUNIT', 'PARAMETERS [PBUNIT] Text(255); SELECT HierTop.descr, HierTop.IsLeaf, HierTop.node_id, HierTop.char_id, GAXL_CHAR_DEF.length FROM HierTop, GAXL_CHAR_DEF WHERE HierTop.char_id = "BUNIT" AND HierTop.hier_id = [PBUNIT] AND GAXL_CHAR_DEF.char_id = HierTop.char_id ORDER BY HierTop.node_id;', 'Top nodes of a unit hierarchy');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_HIER_VAL_BUNIT', 'PARAMETERS [PBUNIT] Text(255); SELECT HierNode.descr, HierNode.IsLeaf, HierNode.node_id, HierNode.char_id, GAXL_CHAR_DEF.length FROM HierNode, GAXL_CHAR_DEF WHERE HierNode.char_id = "BUNIT" AND HierNode.parent_id = [PBUNIT] AND GAXL_CHAR_DEF.char_id = HierNode.char_id ORDER BY HierNode.node_id;', 'Nodes below a unit hierarchy node');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_HIER_TOP_RITEM', 'PARAMETERS [PRITEM] Text(255); SELECT HierTop.descr, HierTop.IsLeaf, HierTop.node_id, HierTop.char_id, GAXL_CHAR_DEF.length FROM HierTop, GAXL_CHAR_DEF WHERE HierTop.char_id = "RITEM" AND HierTop.hier_id = [PRITEM] AND GAXL_CHAR_DEF.char_id = HierTop.char_id ORDER BY HierTop.node_id;', 'Top nodes of an item hierarchy');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_HIER_VAL_RITEM', 'PARAMETERS [PRITEM] Text(255); SELECT HierNode.descr, HierNode.IsLeaf, HierNode.node_id, HierNode.char_id, GAXL_CHAR_DEF.length FROM HierNode, GAXL_CHAR_DEF WHERE HierNode.char_id = "RITEM" AND HierNode.parent_id = [PRITEM] AND GAXL_CHAR_DEF.char_id = HierNode.char_id ORDER BY HierNode.node_id;', 'Nodes below an item hierarchy node');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHAR_ATTRIBUTES', 'SELECT char_id, attrib_id, descr, visible FROM CharAttr ORDER BY char_id, attrib_id;', 'Attributes of all characteristics');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ATTR_VAL_BUNIT_COUNTRY', 'PARAMETERS [PBUNIT] Text(255), [PDIMEN] Text(255); SELECT Country AS [Value] FROM Bunit_T WHERE Bunit = [PBUNIT] AND Dimen = [PDIMEN];', 'Country of a unit');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ATTR_VAL_BUNIT_CURRENCY', 'PARAMETERS [PBUNIT] Text(255), [PDIMEN] Text(255); SELECT Tcurr AS [Value] FROM Bunit_T WHERE Bunit = [PBUNIT] AND Dimen = [PDIMEN];', 'Local currency of a unit');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ATTR_VAL_RITEM_SIGN', 'PARAMETERS [PRITEM] Text(255); SELECT sign AS [Value] FROM item WHERE item = [PRITEM];', 'Sign of an item');

-- Key-figure data: values in local currency (HW) and quantities (Qty), credit values negative;
-- net income (item 90000) is the sum of the profit and loss items. Buptr (partner), Tcurr
-- (transaction currency), Sitem, Yracq and Addfld1..8 are breakdowns, NNNN where a row is not broken
-- down; KzAr flags rows with a breakdown, whose entered values (HWE, HW1E: first and second
-- valuation) must equal the sum of the breakdown (AW, AW1).
CREATE TABLE FILC_DB (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Buptr TEXT COLLATE NOCASE DEFAULT 'NNNN',
  Itclg TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE, Tcurr TEXT COLLATE NOCASE DEFAULT 'NNNN',
  sign TEXT COLLATE NOCASE, KzSp TEXT COLLATE NOCASE, HW DOUBLE, Qty DOUBLE,
  KzAr TEXT COLLATE NOCASE DEFAULT '0000000000000', HWE DOUBLE, AW DOUBLE, HW1E DOUBLE, AW1 DOUBLE,
  Sitem TEXT COLLATE NOCASE DEFAULT 'NNNN', Yracq TEXT COLLATE NOCASE DEFAULT 'NNNN',
  Addfld1 TEXT COLLATE NOCASE DEFAULT 'NNNN', Addfld2 TEXT COLLATE NOCASE DEFAULT 'NNNN',
  Addfld3 TEXT COLLATE NOCASE DEFAULT 'NNNN', Addfld4 TEXT COLLATE NOCASE DEFAULT 'NNNN',
  Addfld5 TEXT COLLATE NOCASE DEFAULT 'NNNN', Addfld6 TEXT COLLATE NOCASE DEFAULT 'NNNN',
  Addfld7 TEXT COLLATE NOCASE DEFAULT 'NNNN', Addfld8 TEXT COLLATE NOCASE DEFAULT 'NNNN');
INSERT INTO FILC_DB (Dimen, Rvers, Ryear, Perid, Bunit, Buptr, Itclg, Item, Tcurr, sign, KzSp, HW, Qty) VALUES
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000010000', 'NNNN', '+', '', 500, NULL),
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000020000', 'NNNN', '+', '', 120.5, NULL),
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000030000', 'NNNN', '-', '', -400, NULL),
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -1000, -40),
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000050000', 'NNNN', '+', '', 600, 40),
  ('C1', '100', '2026', '003', 'C1000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -400, NULL),
  ('C1', '100', '2026', '003', 'C2000', 'NNNN', '01', '0000020000', 'NNNN', '+', '', 80.25, NULL),
  ('C1', '100', '2026', '003', 'C2000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -300, -15),
  ('C1', '100', '2026', '003', 'C2000', 'NNNN', '01', '0000050000', 'NNNN', '+', '', 200, 15),
  ('C1', '100', '2026', '003', 'C2000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -100, NULL),
  ('C1', '100', '2026', '003', 'C3000', 'NNNN', '01', '0000020000', 'NNNN', '+', '', 50, NULL),
  ('C1', '100', '2026', '003', 'C3000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -250, -10),
  ('C1', '100', '2026', '003', 'C3000', 'NNNN', '01', '0000050000', 'NNNN', '+', '', 150, 10),
  ('C1', '100', '2026', '003', 'C3000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -100, NULL),
  ('C1', '100', '2026', '006', 'C1000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -2100, -85),
  ('C1', '100', '2026', '006', 'C1000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -2100, NULL),
  ('C1', '200', '2026', '003', 'C1000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -1200, -45),
  ('C1', '200', '2026', '003', 'C1000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -1200, NULL),
  ('C2', '100', '2026', '003', 'M1000', 'NNNN', '01', '0000040000', 'NNNN', '-', '', -1300, -55),
  ('C2', '100', '2026', '003', 'M1000', 'NNNN', '01', '0000090000', 'NNNN', '-', '', -1300, NULL);
-- receivables of C1000 are broken down by partner, and the breakdown does not add up
UPDATE FILC_DB SET KzAr = '0000000000001', HWE = 120.5, AW = 100, HW1E = 120.5, AW1 = 100
  WHERE Bunit = 'C1000' AND Perid = '003' AND Rvers = '100' AND Item = '0000020000';

-- Periods are shown as quarters: the L exit maps stored (first column) to shown values (second)
CREATE TABLE GAXL_ISOLA (Stored TEXT COLLATE NOCASE, Shown TEXT COLLATE NOCASE);
INSERT INTO GAXL_ISOLA VALUES ('003', 'Q1'), ('006', 'Q2'), ('009', 'Q3'), ('012', 'Q4');

-- Decimals of each unit
CREATE TABLE Unit_T (Unit TEXT COLLATE NOCASE, decimals SHORT);
INSERT INTO Unit_T VALUES ('EUR', 2), ('USD', 2), ('PC', 1);
INSERT INTO GAXL_QUERIES VALUES ('GAXL_DECIMALS', 'SELECT Unit AS [value], decimals FROM Unit_T;', 'Decimals of a unit');

-- Item sets and nodes whose total is shown with turned sign under NORMAL and INVERT sign handling
-- (profit and loss: a profit shows positive)
CREATE TABLE SignRule (ITEM TEXT COLLATE NOCASE, Invert SHORT);
INSERT INTO SignRule VALUES ('PL', -1);
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SIGN', 'SELECT ITEM, Invert FROM SignRule;', 'Sign rules by item');

-- Implicit sets: a set or a hierarchy node stands for its members. The members of a node that are
-- nodes themselves come after its other members and before their own members (ORDER BY depth, IsSet),
-- the order in which the expansion reads them.
INSERT INTO GAXL_QUERIES VALUES ('GAXL_EXPAND_BUNIT', 'SELECT set_id, value_id, False AS IsSet, 0 AS depth FROM CharSetVal WHERE char_id = "BUNIT" UNION ALL SELECT parent_id, node_id, IsLeaf = 0, depth FROM HierNode WHERE char_id = "BUNIT" ORDER BY depth, IsSet;', 'Members of a set or hierarchy node of units');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_EXPAND_RITEM', 'SELECT set_id, value_id, False AS IsSet, 0 AS depth FROM CharSetVal WHERE char_id = "RITEM" UNION ALL SELECT parent_id, node_id, IsLeaf = 0, depth FROM HierNode WHERE char_id = "RITEM" ORDER BY depth, IsSet;', 'Members of a set or hierarchy node of items');

-- Writing data (SetData) and asking what can be written (Updateable). Each call stages its cells in
-- GAXL_FILC_DB (RefHW / RefQty hold the cell as "column row"), then the numbered queries run:
-- GAXL_TRANSFORM_n complete the staged rows, GAXL_SLICE_GET_n note the slices written,
-- GAXL_GENERATE_TODO / GAXL_GENERATE_n add a missing net income row per slice, GAXL_CHECK_n mark
-- rows that may not be written (Errcode), GAXL_ADJUST_SIGN_<s>_0/_1 turn the signs of entered
-- values (HW, Qty), GAXL_INSERT_MERGE_n merge the unmarked rows into FILC_DB, GAXL_ERRORS and
-- GAXL_INVALID_RECORDS report the marked ones (program texts ZE<Errcode>), GAXL_UPDATE_SUM_TODO /
-- GAXL_UPDATE_SUM compute net income into GAXL_UPDATE, GAXL_UPDATE_COPY copies GAXL_UPDATE to
-- FILC_DB, and GAXL_SLICE_PUT_n log the posted slices.
CREATE TABLE GAXL_FILC_DB (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Buptr TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE,
  Item TEXT COLLATE NOCASE, Tcurr TEXT COLLATE NOCASE, sign TEXT COLLATE NOCASE, HW DOUBLE, RefHW TEXT COLLATE NOCASE,
  Qty DOUBLE, RefQty TEXT COLLATE NOCASE, Errcode TEXT COLLATE NOCASE);
-- the staged rows before the transformation, kept while the connector logs at debug level
CREATE TABLE [GAXL_FILC_DB_$] AS SELECT * FROM GAXL_FILC_DB;
CREATE TABLE GAXL_UPDATE (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Buptr TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE,
  HW DOUBLE, Qty DOUBLE);
CREATE TABLE GAXL_SLICE (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE);
CREATE TABLE GAXL_POSTED (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE);

INSERT INTO GAXL_QUERIES VALUES ('GAXL_AUTH_VAL_WRITE_RVERS', 'PARAMETERS [PRVERS] Text(255), [PUSER] Text(255); SELECT Count(*) FROM GAXL_AUTH WHERE user = [PUSER] AND char_id = "RVERS" AND value_id = [PRVERS] AND may_write = True;', 'May the user write the version');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_TRANSFORM_0', 'UPDATE GAXL_FILC_DB INNER JOIN item ON GAXL_FILC_DB.Item = item.item SET GAXL_FILC_DB.Itclg = item.itclg, GAXL_FILC_DB.sign = item.sign;', 'Item catalog and sign of the staged rows');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_TRANSFORM_1', 'UPDATE GAXL_FILC_DB SET Tcurr = "NNNN" WHERE Tcurr Is Null;', 'Staged rows are not broken down by transaction currency');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_TRANSFORM_2', 'UPDATE GAXL_FILC_DB SET Buptr = "NNNN" WHERE Buptr Is Null;', 'Staged rows without partner are not broken down');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SLICE_GET_0', 'DELETE * FROM GAXL_SLICE;', 'Forget the previous slices');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SLICE_GET_1', 'INSERT INTO GAXL_SLICE (Dimen, Rvers, Ryear, Perid, Bunit) SELECT DISTINCT Dimen, Rvers, Ryear, Perid, Bunit FROM GAXL_FILC_DB;', 'The slices written');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_GENERATE_TODO', 'SELECT DISTINCT s.Dimen, s.Rvers, s.Ryear, s.Perid, s.Bunit FROM GAXL_FILC_DB AS s WHERE NOT EXISTS (SELECT * FROM FILC_DB AS f WHERE f.Dimen = s.Dimen AND f.Rvers = s.Rvers AND f.Ryear = s.Ryear AND f.Perid = s.Perid AND f.Bunit = s.Bunit AND f.Item = "0000090000") AND EXISTS (SELECT * FROM Bunit_T WHERE Bunit_T.Dimen = s.Dimen AND Bunit_T.Bunit = s.Bunit);', 'Slices of the dimension without a net income row');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_GENERATE_0', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PRyear] Text(255), [PPerid] Text(255), [PBunit] Text(255); INSERT INTO FILC_DB (Dimen, Rvers, Ryear, Perid, Bunit, Itclg, Item, sign, KzSp, HW) VALUES ([PDimen], [PRvers], [PRyear], [PPerid], [PBunit], "01", "0000090000", "-", "", 0);', 'Add the net income row of a slice');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHECK_0', 'UPDATE GAXL_FILC_DB SET Errcode = "1" WHERE NOT EXISTS (SELECT * FROM Bunit_T WHERE Bunit_T.Dimen = GAXL_FILC_DB.Dimen AND Bunit_T.Bunit = GAXL_FILC_DB.Bunit);', 'Units outside the dimension');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_CHECK_1', 'UPDATE GAXL_FILC_DB INNER JOIN item ON GAXL_FILC_DB.Item = item.item SET GAXL_FILC_DB.Errcode = "2" WHERE item.sumitem = True;', 'Sum items are computed');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_0_0', 'UPDATE GAXL_FILC_DB SET HW = HW;', 'Values entered as stored');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_0_1', 'UPDATE GAXL_FILC_DB SET Qty = Qty;', 'Quantities entered as stored');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_+_0', 'UPDATE GAXL_FILC_DB SET HW = -HW WHERE sign = "-";', 'Values entered positive: turn credit items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_+_1', 'UPDATE GAXL_FILC_DB SET Qty = -Qty WHERE sign = "-";', 'Quantities entered positive: turn credit items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_-_0', 'UPDATE GAXL_FILC_DB SET HW = -HW WHERE sign = "+";', 'Values entered negative: turn debit items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ADJUST_SIGN_-_1', 'UPDATE GAXL_FILC_DB SET Qty = -Qty WHERE sign = "+";', 'Quantities entered negative: turn debit items');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_INSERT_MERGE_0', 'PARAMETERS [PHW] Bit, [PQty] Bit; UPDATE FILC_DB INNER JOIN GAXL_FILC_DB ON (FILC_DB.Dimen = GAXL_FILC_DB.Dimen) AND (FILC_DB.Rvers = GAXL_FILC_DB.Rvers) AND (FILC_DB.Ryear = GAXL_FILC_DB.Ryear) AND (FILC_DB.Perid = GAXL_FILC_DB.Perid) AND (FILC_DB.Bunit = GAXL_FILC_DB.Bunit) AND (FILC_DB.Buptr = GAXL_FILC_DB.Buptr) AND (FILC_DB.Item = GAXL_FILC_DB.Item) SET FILC_DB.HW = GAXL_FILC_DB.HW WHERE [PHW] AND GAXL_FILC_DB.HW Is Not Null AND GAXL_FILC_DB.Errcode Is Null;', 'Write values to existing rows');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_INSERT_MERGE_1', 'PARAMETERS [PHW] Bit, [PQty] Bit; UPDATE FILC_DB INNER JOIN GAXL_FILC_DB ON (FILC_DB.Dimen = GAXL_FILC_DB.Dimen) AND (FILC_DB.Rvers = GAXL_FILC_DB.Rvers) AND (FILC_DB.Ryear = GAXL_FILC_DB.Ryear) AND (FILC_DB.Perid = GAXL_FILC_DB.Perid) AND (FILC_DB.Bunit = GAXL_FILC_DB.Bunit) AND (FILC_DB.Buptr = GAXL_FILC_DB.Buptr) AND (FILC_DB.Item = GAXL_FILC_DB.Item) SET FILC_DB.Qty = GAXL_FILC_DB.Qty WHERE [PQty] AND GAXL_FILC_DB.Qty Is Not Null AND GAXL_FILC_DB.Errcode Is Null;', 'Write quantities to existing rows');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_INSERT_MERGE_2', 'INSERT INTO FILC_DB (Dimen, Rvers, Ryear, Perid, Bunit, Buptr, Itclg, Item, Tcurr, sign, KzSp, HW, Qty) SELECT s.Dimen, s.Rvers, s.Ryear, s.Perid, s.Bunit, s.Buptr, s.Itclg, s.Item, s.Tcurr, s.sign, "", Sum(s.HW), Sum(s.Qty) FROM GAXL_FILC_DB AS s WHERE s.Errcode Is Null AND NOT EXISTS (SELECT * FROM FILC_DB AS f WHERE f.Dimen = s.Dimen AND f.Rvers = s.Rvers AND f.Ryear = s.Ryear AND f.Perid = s.Perid AND f.Bunit = s.Bunit AND f.Buptr = s.Buptr AND f.Item = s.Item) GROUP BY s.Dimen, s.Rvers, s.Ryear, s.Perid, s.Bunit, s.Buptr, s.Itclg, s.Item, s.Tcurr, s.sign;', 'Add new rows');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_ERRORS', 'SELECT Errcode AS subrc, RefHW, RefQty FROM GAXL_FILC_DB WHERE Errcode Is Not Null;', 'Cells that were not written');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_INVALID_RECORDS', 'SELECT Errcode AS subrc, RefHW, RefQty FROM GAXL_FILC_DB WHERE Errcode Is Not Null;', 'Cells that cannot be written');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_UPDATE_SUM_TODO', 'SELECT DISTINCT Dimen, Rvers, Ryear, Perid, Bunit FROM GAXL_FILC_DB WHERE Errcode Is Null;', 'Slices whose net income is computed');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_UPDATE_SUM', 'INSERT INTO GAXL_UPDATE (Dimen, Rvers, Ryear, Perid, Bunit, Buptr, Item, HW) SELECT Dimen, Rvers, Ryear, Perid, Bunit, "", "0000090000", Sum(HW) FROM FILC_DB WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Ryear = [PRyear] AND Perid = [PPerid] AND Bunit = [PBunit] AND Buptr = "NNNN" AND Item IN (SELECT value_id FROM CharSetVal WHERE char_id = "RITEM" AND set_id = "PL") GROUP BY Dimen, Rvers, Ryear, Perid, Bunit;', 'Net income of a slice');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_UPDATE_COPY', 'PARAMETERS [PHW] Bit, [PQty] Bit; UPDATE FILC_DB INNER JOIN GAXL_UPDATE ON (FILC_DB.Dimen = GAXL_UPDATE.Dimen) AND (FILC_DB.Rvers = GAXL_UPDATE.Rvers) AND (FILC_DB.Ryear = GAXL_UPDATE.Ryear) AND (FILC_DB.Perid = GAXL_UPDATE.Perid) AND (FILC_DB.Bunit = GAXL_UPDATE.Bunit) AND (FILC_DB.Item = GAXL_UPDATE.Item) SET FILC_DB.HW = IIf([PHW], GAXL_UPDATE.HW, FILC_DB.HW), FILC_DB.Qty = IIf([PQty], GAXL_UPDATE.Qty, FILC_DB.Qty) WHERE FILC_DB.Buptr = "NNNN";', 'Totals into the rows that are not broken down');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SLICE_PUT_0', 'INSERT INTO GAXL_POSTED (Dimen, Rvers, Ryear, Perid, Bunit) SELECT Dimen, Rvers, Ryear, Perid, Bunit FROM GAXL_SLICE;', 'Log the posted slices');
INSERT INTO GAXL_QUERIES VALUES ('GAXL_SLICE_PUT_1', 'DELETE * FROM GAXL_SLICE;', 'Done with the slices');

INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZC1', '&1 is not a characteristic of the aspect');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZC2', '&1 is a set and cannot be written');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZC3', 'You may not write &1');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZC4', '&1 is a pattern and cannot be written');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZE1', 'The consolidation unit does not belong to the dimension');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZE2', 'The item is a sum item and is computed');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZDB', 'Database error: &1');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZDE', 'The value has more decimals than its unit allows');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZGE', 'Net income row added for unit &4 in period &3');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZNG', 'Net income row could not be added for unit &4 in period &3');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZNW', 'The data was not written completely');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZIE', 'Internal error');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZUE', 'A query the posting needs is missing');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('OU3', 'Update mode not supported: &1');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('UM3', 'only unconditional updates are possible');

-- Validation (SetData with aValidate). GAXL_VALIDATION_TODO lists the slices written, once per
-- valuation (ValArea.HB). Rules (ValRl) are formulas: a row with an operator (Opert) combines the rows
-- named by Op1 and Op2 (their Seqnr); a row without one is an operand: Op3 holds a number, or names
-- a saved query that reads the value with the parameters Param1..10 = Value1..10. A group of rules
-- (ValGrp_Rl) is assigned to a unit and period (ValGrp_Unit). When VAL_FILC_DB exists the 4.6
-- engine runs (Validation_46): it copies the operand rows into VAL_FILC_DB and fills their values
-- with Val_XL_Eval_Item / Val_XL_Eval_SumItem. Without it the older engine runs (Validation), with
-- the older layout: System.Langu CHAR(1) and ValArea.HB SHORT.
CREATE TABLE ValArea (HB LONG, descr TEXT COLLATE NOCASE);
INSERT INTO ValArea VALUES (1, 'First valuation');
CREATE TABLE System (Langu TEXT COLLATE NOCASE);
INSERT INTO System VALUES ('E');
CREATE TABLE ValRl (ValRl TEXT COLLATE NOCASE, Seqnr TEXT COLLATE NOCASE, Opert TEXT COLLATE NOCASE,
  Op1 TEXT COLLATE NOCASE, Op2 TEXT COLLATE NOCASE, Op3 TEXT COLLATE NOCASE,
  Param1 TEXT COLLATE NOCASE, Value1 TEXT COLLATE NOCASE, Param2 TEXT COLLATE NOCASE, Value2 TEXT COLLATE NOCASE,
  Param3 TEXT COLLATE NOCASE, Value3 TEXT COLLATE NOCASE, Param4 TEXT COLLATE NOCASE, Value4 TEXT COLLATE NOCASE,
  Param5 TEXT COLLATE NOCASE, Value5 TEXT COLLATE NOCASE, Param6 TEXT COLLATE NOCASE, Value6 TEXT COLLATE NOCASE,
  Param7 TEXT COLLATE NOCASE, Value7 TEXT COLLATE NOCASE, Param8 TEXT COLLATE NOCASE, Value8 TEXT COLLATE NOCASE,
  Param9 TEXT COLLATE NOCASE, Value9 TEXT COLLATE NOCASE, Param10 TEXT COLLATE NOCASE, Value10 TEXT COLLATE NOCASE,
  Reslt TEXT COLLATE NOCASE);
-- R010: fixed assets are not negative (passes); R020: cost of sales do not exceed receivables
-- (fails for C1000 in the first quarter)
INSERT INTO ValRl (ValRl, Seqnr, Opert, Op1, Op2, Op3, Param1, Value1, Param2, Value2) VALUES
  ('R010', '1', '>=', '2', '3', NULL, NULL, NULL, NULL, NULL),
  ('R010', '2', NULL, NULL, NULL, 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000010000'),
  ('R010', '3', NULL, NULL, NULL, '0', NULL, NULL, NULL, NULL),
  ('R020', '1', '<=', '2', '3', NULL, NULL, NULL, NULL, NULL),
  ('R020', '2', NULL, NULL, NULL, 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000050000'),
  ('R020', '3', NULL, NULL, NULL, 'Val_Op_Item', 'PItclg', '01', 'PItem', '0000020000');
CREATE TABLE ValGrp_Rl (ValGr TEXT COLLATE NOCASE, ValRl TEXT COLLATE NOCASE);
INSERT INTO ValGrp_Rl VALUES ('G1', 'R010'), ('G1', 'R020');
CREATE TABLE ValGrp_Unit (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, ValGr TEXT COLLATE NOCASE);
INSERT INTO ValGrp_Unit VALUES ('C1', '100', 'C1000', '003', 'G1'), ('C1', '100', 'C2000', '003', 'G1');
CREATE TABLE ValRl_Mess (ValRl TEXT COLLATE NOCASE, MessType TEXT COLLATE NOCASE, Mess TEXT COLLATE NOCASE);
INSERT INTO ValRl_Mess VALUES ('R010', 'E', 'M010'), ('R020', 'E', 'M020');
CREATE TABLE ValMess (Mess TEXT COLLATE NOCASE, langu TEXT COLLATE NOCASE, txt TEXT COLLATE NOCASE);
INSERT INTO ValMess VALUES ('M010', 'E', 'Fixed assets are negative'), ('M020', 'E', 'Cost of sales exceed receivables');
-- message texts of the engines (parts in LfdNr order)
CREATE TABLE Messages (Langu TEXT COLLATE NOCASE, MsgNr TEXT COLLATE NOCASE, LfdNr SHORT, MsgText TEXT COLLATE NOCASE);
INSERT INTO Messages VALUES ('E', '0467', 1, ', breakdown and entered value differ'),
  ('E', 'B028', 1, 'Sum item'), ('E', 'B028', 2, 'does not match its items'),
  ('E', '0361', 1, 'No validation group for unit'), ('E', '0350', 1, 'Validation error'),
  ('E', 'B035', 1, 'No validation errors');
-- further breakdown fields of VAL_FILC_DB, by the parameter names of ValRl
CREATE TABLE tf040 (r3name TEXT COLLATE NOCASE, accessname TEXT COLLATE NOCASE);
INSERT INTO tf040 VALUES ('PADDFLD1', 'ADDFLD1');
CREATE TABLE ValResult (Dimen TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE,
  Bunit TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE, Perid TEXT COLLATE NOCASE, HB LONG,
  ValGr TEXT COLLATE NOCASE, ValRl TEXT COLLATE NOCASE, Opert TEXT COLLATE NOCASE, Reslt1 TEXT COLLATE NOCASE,
  Reslt2 TEXT COLLATE NOCASE, MessType TEXT COLLATE NOCASE, txt TEXT COLLATE NOCASE);
CREATE TABLE Val_Error (Dimen TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE,
  Bunit TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE, Perid TEXT COLLATE NOCASE, HB LONG,
  Seqnr TEXT COLLATE NOCASE, ValGr TEXT COLLATE NOCASE, ValRl TEXT COLLATE NOCASE, MessType TEXT COLLATE NOCASE,
  txt TEXT COLLATE NOCASE);
CREATE TABLE Val_State (Dimen TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE,
  Bunit TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE, Perid TEXT COLLATE NOCASE, HB SHORT,
  Date TEXT COLLATE NOCASE, Time TEXT COLLATE NOCASE, NumError DOUBLE, NumWarning DOUBLE);
CREATE TABLE ValSet_Result (Dimen TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE,
  Bunit TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE, Perid TEXT COLLATE NOCASE, HB LONG,
  ValGr TEXT COLLATE NOCASE, ValRl TEXT COLLATE NOCASE, Result1 DOUBLE, Result2 DOUBLE);
-- the operand rows of the rules with their values (4.6 engine), and the FILC_DB rows behind them
CREATE TABLE VAL_FILC_DB (ValRl TEXT COLLATE NOCASE, Seqnr TEXT COLLATE NOCASE, Dimen TEXT COLLATE NOCASE,
  Itclg TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, item TEXT COLLATE NOCASE, Buptr TEXT COLLATE NOCASE, Tcurr TEXT COLLATE NOCASE,
  Yracq TEXT COLLATE NOCASE, Sityp TEXT COLLATE NOCASE, Sitem TEXT COLLATE NOCASE,
  ADDFLD1 TEXT COLLATE NOCASE, ADDFLD2 TEXT COLLATE NOCASE, ADDFLD3 TEXT COLLATE NOCASE, ADDFLD4 TEXT COLLATE NOCASE,
  ADDFLD5 TEXT COLLATE NOCASE, ADDFLD6 TEXT COLLATE NOCASE, ADDFLD7 TEXT COLLATE NOCASE, ADDFLD8 TEXT COLLATE NOCASE,
  KzBuptr BIT DEFAULT 0, KzTcurr BIT DEFAULT 0, KzYracq BIT DEFAULT 0, KzSityp BIT DEFAULT 0, KzSitem BIT DEFAULT 0,
  KzSp BIT DEFAULT 0, KzADDFLD1 BIT DEFAULT 0, KzADDFLD2 BIT DEFAULT 0, KzADDFLD3 BIT DEFAULT 0, KzADDFLD4 BIT DEFAULT 0,
  KzADDFLD5 BIT DEFAULT 0, KzADDFLD6 BIT DEFAULT 0, KzADDFLD7 BIT DEFAULT 0, KzADDFLD8 BIT DEFAULT 0,
  HW DOUBLE, SIGN BIT DEFAULT 0, PRIMARY KEY (ValRl, Seqnr));
CREATE TABLE VAL_FILC_DB_COPY (ValRl TEXT COLLATE NOCASE, Seqnr TEXT COLLATE NOCASE, Buptr TEXT COLLATE NOCASE,
  Tcurr TEXT COLLATE NOCASE, Yracq TEXT COLLATE NOCASE, Sityp TEXT COLLATE NOCASE, Sitem TEXT COLLATE NOCASE,
  ADDFLD1 TEXT COLLATE NOCASE, ADDFLD2 TEXT COLLATE NOCASE, ADDFLD3 TEXT COLLATE NOCASE, ADDFLD4 TEXT COLLATE NOCASE,
  ADDFLD5 TEXT COLLATE NOCASE, AddFld6 TEXT COLLATE NOCASE, AddFld7 TEXT COLLATE NOCASE, AddFld8 TEXT COLLATE NOCASE,
  HW DOUBLE);

INSERT INTO MSysQueryDefs VALUES ('GAXL_VALIDATION_TODO', 'SELECT DISTINCT s.Dimen, s.Itclg, s.Rvers, s.Bunit, s.Ryear, s.Perid, ValArea.HB FROM GAXL_FILC_DB AS s, ValArea WHERE s.Errcode Is Null;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('GAXL_VALIDATION_RESULT', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); SELECT IIf(MessType = "E", 0, IIf(MessType = "W", 1, 2)) AS level, txt, ValGr, ValRl, MessType FROM Val_Error WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid] ORDER BY Seqnr;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('VAL_Grp_Perid', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PPerid] Text(255); SELECT ValGr AS Valg FROM ValGrp_Unit WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('ValGrp_Perid', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PPerid] Text(255); SELECT ValGr AS Valg1 FROM ValGrp_Unit WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_XL_Eval_Item', 'PARAMETERS [PDIMEN] Text(255), [PITCLG] Text(255), [PRVERS] Text(255), [PBUNIT] Text(255), [PRYEAR] Text(255), [PPERID] Text(255); INSERT INTO VAL_FILC_DB_COPY (ValRl, Seqnr, Buptr, Tcurr, Yracq, Sitem, HW) SELECT v.ValRl, v.Seqnr, f.Buptr, f.Tcurr, f.Yracq, f.Sitem, f.HW FROM VAL_FILC_DB AS v INNER JOIN FILC_DB AS f ON (f.Item = v.item) AND (f.Itclg = v.Itclg) WHERE v.KzSp = False AND f.Dimen = [PDIMEN] AND f.Itclg = [PITCLG] AND f.Rvers = [PRVERS] AND f.Bunit = [PBUNIT] AND f.Ryear = [PRYEAR] AND f.Perid = [PPERID];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_XL_Eval_SumItem', 'PARAMETERS [PDIMEN] Text(255), [PITCLG] Text(255), [PRVERS] Text(255), [PBUNIT] Text(255), [PRYEAR] Text(255), [PPERID] Text(255); INSERT INTO VAL_FILC_DB_COPY (ValRl, Seqnr, Buptr, Tcurr, Yracq, Sitem, HW) SELECT v.ValRl, v.Seqnr, f.Buptr, f.Tcurr, f.Yracq, f.Sitem, f.HW FROM (VAL_FILC_DB AS v INNER JOIN HierNode AS h ON h.parent_id = v.item) INNER JOIN FILC_DB AS f ON (f.Item = h.node_id) AND (f.Itclg = v.Itclg) WHERE v.KzSp = True AND h.char_id = "RITEM" AND f.Dimen = [PDIMEN] AND f.Itclg = [PITCLG] AND f.Rvers = [PRVERS] AND f.Bunit = [PBUNIT] AND f.Ryear = [PRYEAR] AND f.Perid = [PPERID];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_Op_Item', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255), [PItclg] Text(255), [PItem] Text(255); SELECT Sum(HW) AS HW, Null AS HW1 FROM FILC_DB WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid] AND Itclg = [PItclg] AND Item = [PItem] AND Buptr = "NNNN";', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Del_ValResult', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); DELETE * FROM ValResult WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_BreakCheck', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); SELECT f.HWE AS HW_E, f.AW AS HW_AR, f.Item, t.Txtmi FROM FILC_DB AS f INNER JOIN Item_T AS t ON (f.Item = t.Item) AND (f.Itclg = t.Itclg) WHERE f.AW <> f.HWE AND f.KzAr <> "0000000000000" AND f.Dimen = [PDimen] AND f.Rvers = [PRvers] AND f.Bunit = [PBunit] AND f.Ryear = [PRyear] AND f.Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_BreakCheck_HB2', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); SELECT f.HW1E AS HW_E, f.AW1 AS HW_AR, f.Item, t.Txtmi FROM FILC_DB AS f INNER JOIN Item_T AS t ON (f.Item = t.Item) AND (f.Itclg = t.Itclg) WHERE f.AW1 <> f.HW1E AND f.KzAr <> "0000000000000" AND f.Dimen = [PDimen] AND f.Rvers = [PRvers] AND f.Bunit = [PBunit] AND f.Ryear = [PRyear] AND f.Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_Check_T868B', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); SELECT n.Item AS Ritem, Sum(c.HW) AS SumHW, n.HW AS DBHW FROM FILC_DB AS n INNER JOIN FILC_DB AS c ON (c.Dimen = n.Dimen) AND (c.Rvers = n.Rvers) AND (c.Bunit = n.Bunit) AND (c.Ryear = n.Ryear) AND (c.Perid = n.Perid) AND (c.Buptr = n.Buptr) WHERE n.Item = "0000090000" AND n.Buptr = "NNNN" AND c.Item IN (SELECT value_id FROM CharSetVal WHERE char_id = "RITEM" AND set_id = "PL") AND n.Dimen = [PDimen] AND n.Rvers = [PRvers] AND n.Bunit = [PBunit] AND n.Ryear = [PRyear] AND n.Perid = [PPerid] GROUP BY n.Item, n.HW HAVING Sum(c.HW) <> n.HW;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('ValResult_Change', 'SELECT * FROM ValResult;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_Error_Delete', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); DELETE * FROM Val_Error WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('ValResult_Select2', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255); SELECT MessType, txt, ValGr, ValRl FROM ValResult WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid] UNION ALL SELECT m.MessType, t.txt, g.ValGr, r.ValRl FROM ValGrp_Unit AS u, ValGrp_Rl AS g, ValRl AS r, ValRl_Mess AS m, ValMess AS t WHERE u.Dimen = [PDimen] AND u.Rvers = [PRvers] AND u.Bunit = [PBunit] AND u.Perid = [PPerid] AND g.ValGr = u.ValGr AND r.ValRl = g.ValRl AND r.Reslt = "False" AND m.ValRl = r.ValRl AND t.Mess = m.Mess AND t.langu = (SELECT Langu FROM System);', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('Val_State_Select', 'PARAMETERS [PDimen] Text(255), [PRvers] Text(255), [PBunit] Text(255), [PRyear] Text(255), [PPerid] Text(255), [PHB] Short; SELECT * FROM Val_State WHERE Dimen = [PDimen] AND Rvers = [PRvers] AND Bunit = [PBunit] AND Ryear = [PRyear] AND Perid = [PPerid] AND HB = [PHB];', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('ValGrp_Rl_Select', 'PARAMETERS PValGr Text(255); SELECT ValRl FROM ValGrp_Rl WHERE ValGr = [PValGr] ORDER BY ValRl;', '2026-11-30 10:00:00');
INSERT INTO MSysQueryDefs VALUES ('ValRl_Select', 'PARAMETERS PValRl Text(255); SELECT * FROM ValRl WHERE ValRl = [PValRl] ORDER BY Seqnr;', '2026-11-30 10:00:00');

INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZV0', 'Validation of unit &3 in period &5 (first valuation)');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZV1', 'Validation of unit &3 in period &5 (second valuation)');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZVA', '&1');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZMT', 'No information available');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZMI', 'No validation errors');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('ZNT', 'No text for this validation message');
INSERT INTO GAXL_PROGRAM_TEXTS VALUES ('467', ', breakdown and entered value differ');
