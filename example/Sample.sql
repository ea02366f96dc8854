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
INSERT INTO GAXL_CHAR_DEF VALUES ('PERID', 0, 0, 0, 'Period', 'L', 0, 3, 'Perid', -1, -1, 0, 0, 0, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('BUNIT', -1, -1, 0, 'Consolidation unit', '', 0, 6, 'Bunit', -1, -1, -1, -1, -1, -1, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('RITEM', -1, -1, 0, 'Item', 'A', 0, 10, 'Item', -1, -1, -1, -1, -1, 0, 0, 0);
INSERT INTO GAXL_CHAR_DEF VALUES ('KEYFIG', 0, 0, 0, 'Key figure', '', 0, 10, NULL, -1, -1, 0, 0, 0, 0, 0, 0);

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
CREATE TABLE item (itclg TEXT COLLATE NOCASE, item TEXT COLLATE NOCASE, sign TEXT COLLATE NOCASE, Qunit TEXT COLLATE NOCASE);
INSERT INTO item VALUES ('01', '0000010000', '+', NULL), ('01', '0000020000', '+', NULL), ('01', '0000030000', '-', NULL),
  ('01', '0000040000', '-', 'PC'), ('01', '0000050000', '+', 'PC');
CREATE TABLE Item_T (Itclg TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE, Txtmi TEXT COLLATE NOCASE);
INSERT INTO Item_T VALUES ('01', '0000010000', 'Fixed assets'), ('01', '0000020000', 'Receivables'),
  ('01', '0000030000', 'Equity'), ('01', '0000040000', 'Revenue'), ('01', '0000050000', 'Cost of sales');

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

-- Key-figure data: values in local currency (HW) and quantities (Qty), credit values negative
CREATE TABLE FILC_DB (Dimen TEXT COLLATE NOCASE, Rvers TEXT COLLATE NOCASE, Ryear TEXT COLLATE NOCASE,
  Perid TEXT COLLATE NOCASE, Bunit TEXT COLLATE NOCASE, Itclg TEXT COLLATE NOCASE, Item TEXT COLLATE NOCASE,
  Tcurr TEXT COLLATE NOCASE, sign TEXT COLLATE NOCASE, KzSp TEXT COLLATE NOCASE, HW DOUBLE, Qty DOUBLE);
INSERT INTO FILC_DB VALUES
  ('C1', '100', '2026', '003', 'C1000', '01', '0000010000', 'EUR', '+', '', 500, NULL),
  ('C1', '100', '2026', '003', 'C1000', '01', '0000020000', 'EUR', '+', '', 120.5, NULL),
  ('C1', '100', '2026', '003', 'C1000', '01', '0000030000', 'EUR', '-', '', -400, NULL),
  ('C1', '100', '2026', '003', 'C1000', '01', '0000040000', 'EUR', '-', '', -1000, 40),
  ('C1', '100', '2026', '003', 'C1000', '01', '0000050000', 'EUR', '+', '', 600, 40),
  ('C1', '100', '2026', '003', 'C2000', '01', '0000020000', 'EUR', '+', '', 80.25, NULL),
  ('C1', '100', '2026', '003', 'C2000', '01', '0000040000', 'EUR', '-', '', -300, 15),
  ('C1', '100', '2026', '003', 'C2000', '01', '0000050000', 'EUR', '+', '', 200, 15),
  ('C1', '100', '2026', '003', 'C3000', '01', '0000020000', 'USD', '+', '', 50, NULL),
  ('C1', '100', '2026', '003', 'C3000', '01', '0000040000', 'USD', '-', '', -250, 10),
  ('C1', '100', '2026', '003', 'C3000', '01', '0000050000', 'USD', '+', '', 150, 10),
  ('C1', '100', '2026', '006', 'C1000', '01', '0000040000', 'EUR', '-', '', -2100, 85),
  ('C1', '200', '2026', '003', 'C1000', '01', '0000040000', 'EUR', '-', '', -1200, 45),
  ('C2', '100', '2026', '003', 'M1000', '01', '0000040000', 'EUR', '-', '', -1300, 55);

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
