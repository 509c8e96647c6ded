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
-- Issue 4: account status, sanction and limit screens.
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanProduct', 'SELECT PrdID AS ItemCode, PrdDesc AS ItemDesc FROM LON_tPrdMst ORDER BY PrdID');
-- Which screens (ScrID) or menus (MnuID) keep history of their changes; "*" stands for any.
CREATE TABLE IF NOT EXISTS LON_tHistReq (ScrID TEXT NOT NULL, MnuID TEXT NOT NULL, HistReq TEXT NOT NULL, PRIMARY KEY (ScrID, MnuID));
INSERT OR IGNORE INTO LON_tHistReq VALUES ('*', '*', 'Y');
-- A change to a loan account (fetched or written in mode M) needs the account to exist.
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam) SELECT 'LON_tInstEnt', 'M',
  'SELECT 1 FROM LON_tInstEnt WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID', 'V023', 'Account'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tInstEnt' AND OprTag = 'M' AND MsgCode = 'V023');
-- The defaulters list (DAL_DefaultersLst): a customer on it and the defaults recorded against him; history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tDefaultersList (CusID TEXT PRIMARY KEY, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDefaultersDetl (CusID TEXT NOT NULL, SlNo INTEGER NOT NULL, AcctID TEXT, DefaultDt TEXT, DefaultAmt TEXT, PRIMARY KEY (CusID, SlNo));
CREATE TABLE IF NOT EXISTS LON_tDefaultersList_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, CusID TEXT, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDefaultersDetl_H (HistID INTEGER NOT NULL, CusID TEXT, SlNo INTEGER, AcctID TEXT, DefaultDt TEXT, DefaultAmt TEXT);
-- Limit cancellations and part payments of loan accounts (DAL_LON_CancelLmt), one per account; history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tLmtCancel (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Purpose TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT, Tenure TEXT,
  LnCancelAmt TEXT, RevTenure TEXT, RevEMI TEXT, OsAmt TEXT, SchOsAmt TEXT, SchBeginDt TEXT, Approved TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tLmtCancel_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, Purpose TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT,
  Tenure TEXT, LnCancelAmt TEXT, RevTenure TEXT, RevEMI TEXT, OsAmt TEXT, SchOsAmt TEXT, SchBeginDt TEXT, Approved TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('CancelLmtPurpose', 'SELECT ''Limit Cancellation'' AS ItemCode, ''Limit Cancellation'' AS ItemDesc UNION ALL SELECT ''Part Payment'', ''Part Payment''');
-- Product change requests of loan accounts (DAL_LON_Prdchange); history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tPrdChange (TxnID TEXT, BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, NewPrdID TEXT, Reason TEXT, Attachment TEXT,
  Status TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tPrdChange_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, TxnID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, NewPrdID TEXT, Reason TEXT, Attachment TEXT,
  Status TEXT, LstModBy TEXT, LstModDt TEXT);
-- Updates of the effective date and terms of the deposit held as security for a loan account (DAL_Effectivedate_UPD); history copies by HistID.
CREATE TABLE IF NOT EXISTS LON_tEffDtUpd (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Effectivedt TEXT, DepAmt TEXT, PerdMnth TEXT, MatDt TEXT, ROI TEXT, Freq TEXT,
  MatAmt TEXT, MatAmtChk TEXT, SecId TEXT, PropId TEXT, RezVal TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tEffDtUpd_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, Effectivedt TEXT, DepAmt TEXT, PerdMnth TEXT, MatDt TEXT,
  ROI TEXT, Freq TEXT, MatAmt TEXT, MatAmtChk TEXT, SecId TEXT, PropId TEXT, RezVal TEXT);
