-- The loans tables. A write to an approved row keeps a copy in the table's history (_H).
CREATE TABLE IF NOT EXISTS LON_tListQuery (Purpose TEXT PRIMARY KEY, SqlText TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tSectorType (SectorCode TEXT PRIMARY KEY, SectorName TEXT, HighLevel TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSectorType_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SectorCode TEXT, SectorName TEXT,
  HighLevel TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
-- List items: the query of each purpose.
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SectorType', 'SELECT SectorCode AS ItemCode, SectorName AS ItemDesc FROM LON_tSectorType WHERE Approved = ''Y'' ORDER BY SectorCode');
-- Business rules (BRValidation.ClsBRValidation): a query per table and operation that holds when it gives a true value.
CREATE TABLE IF NOT EXISTS LON_tBRRule (TblName TEXT NOT NULL, OprTag TEXT NOT NULL, RuleSql TEXT NOT NULL, MsgCode TEXT NOT NULL, MsgParam TEXT);
-- Issue 10: loan account creation (OM_AcctCreation).
-- The loan group each screen routes on, and the product each menu opens.
CREATE TABLE IF NOT EXISTS LON_tScrGroup (ScrID TEXT PRIMARY KEY, GroupID TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tMnuPrd (MnuID TEXT PRIMARY KEY, PrdID TEXT NOT NULL);
-- A product's charges (a percentage of the sanctioned amount, at least MinAmt) and an account's.
CREATE TABLE IF NOT EXISTS LON_tPrdCharge (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, ChrgPerc REAL, MinAmt REAL, PRIMARY KEY (PrdID, ChargeID));
CREATE TABLE IF NOT EXISTS LON_tAcctCharges (BrID TEXT, PrdID TEXT, AcctID TEXT, ChargeID TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
-- Gold-loan items of an account, and the gold market rate in force from a date (ISO).
CREATE TABLE IF NOT EXISTS LON_tJLDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, Coll_ID TEXT, ItemDesc TEXT, NoOfItems TEXT, GrossWt TEXT, NetWt TEXT,
  ItemValue TEXT, GrdRecStatus TEXT, APPROVE TEXT, SENDTOEDIT TEXT, CRTDBY TEXT, CRTDDT TEXT);
CREATE TABLE IF NOT EXISTS LON_tJLRate (PrdID TEXT NOT NULL, EffDt TEXT NOT NULL, JLMrktRate TEXT, IgnorePer TEXT, PRIMARY KEY (PrdID, EffDt));
-- Rates: a product's slabs from a date (ISO), the special rates added to them, and the rate each account got.
CREATE TABLE IF NOT EXISTS LON_tIntSlab (PrdID TEXT NOT NULL, EffDate TEXT NOT NULL, FromAmt REAL, ToAmt REAL, FromMonths REAL, ToMonths REAL, ROI REAL);
CREATE TABLE IF NOT EXISTS LON_tSplRate (SplRateID TEXT PRIMARY KEY, SplRateDesc TEXT, Rate REAL);
CREATE TABLE IF NOT EXISTS LON_tIntRateDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, EffDate TEXT, GrossROI REAL, NetROI REAL, BusnsDt TEXT, CrtdBy TEXT);
-- Interest parameters: a product's (an XML with the row ITEMDET) and an account's, with their history.
CREATE TABLE IF NOT EXISTS LON_tPrdIntParam (PrdID TEXT PRIMARY KEY, ParamXml TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS LON_tActIntParam (BrID TEXT, PrdID TEXT, AcctID TEXT, ParamXml TEXT, PrdParamXml TEXT, Approved TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tActIntParam_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, ParamXml TEXT, PrdParamXml TEXT, Approved TEXT, LnkID INTEGER);
-- The deposit products a loan against deposit may lend on.
CREATE TABLE IF NOT EXISTS LON_tLODDepPrd (LnPrdID TEXT NOT NULL, DepPrdID TEXT NOT NULL, DepPrdDesc TEXT, PRIMARY KEY (LnPrdID, DepPrdID));
-- Postings of gold loans (disbursement, cash paid on a renewal).
CREATE TABLE IF NOT EXISTS LON_tTxn (TxnID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, TxnDt TEXT, Kind TEXT, Amount REAL, CrtdBy TEXT);
-- The parameters of a report in their order, read from the screen data (section D) or its environment (H).
CREATE TABLE IF NOT EXISTS LON_tRptParam (RptCode TEXT NOT NULL, ParamOrder INTEGER NOT NULL, ParameterName TEXT, ParamTblName TEXT, ParameterField TEXT, ParamSection TEXT,
  PRIMARY KEY (RptCode, ParamOrder));
INSERT OR IGNORE INTO LON_tScrGroup VALUES ('LSDL', 'DL'), ('LSJL', 'JL'), ('LSJLS', 'JL'), ('LSJLB', 'JL'), ('LSLOD', 'LOD'), ('LSCCR', 'CCR'), ('LS11', 'JL'), ('LS14', 'JL'), ('LS15', 'JL');
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SplRt', 'SELECT SplRateID AS ItemCode, SplRateDesc AS ItemDesc FROM LON_tSplRate ORDER BY SplRateID'),
  ('AChrg', 'SELECT ChargeID AS ItemCode, ChargeID AS ItemDesc FROM LON_tPrdCharge WHERE PrdID = @p_PrdID ORDER BY ChargeID');
