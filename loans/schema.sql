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
-- Issue 9: loan application, in-principle, risk, letter of credit and receipt number screens.
-- Screens that keep a history copy of each write of their records (FnIsHistory).
CREATE TABLE IF NOT EXISTS LON_tScrHist (ScrID TEXT PRIMARY KEY, KeepHist TEXT NOT NULL);
INSERT OR IGNORE INTO LON_tScrHist VALUES ('RNM01', 'Y'), ('RNM02', 'Y');
-- Receipt number changes of deposit accounts.
CREATE TABLE IF NOT EXISTS DEP_tDupCertDetl (BrID TEXT, PrdID TEXT, AcctID TEXT, ReceiptNo TEXT, NewReceiptNo TEXT, Remarks TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS DEP_tDupCertDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, ReceiptNo TEXT,
  NewReceiptNo TEXT, Remarks TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('DepProduct', 'SELECT DISTINCT PrdID AS ItemCode, PrdID AS ItemDesc FROM DEP_tDepAcctMst WHERE BrID = @p_BrID ORDER BY PrdID');
-- Risk and in-principle assessments; the loan accounts' records they read; risk rates by product and score.
CREATE TABLE IF NOT EXISTS BRS_tInstEnt (BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, OBnkID TEXT, OBrID TEXT, AcctName TEXT, SigAuthority TEXT,
  BnkAcctID TEXT, AcctOpeningDate TEXT, Status TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS BRS_tInstEnt_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SeqNo TEXT, OBnkID TEXT, OBrID TEXT,
  AcctName TEXT, SigAuthority TEXT, BnkAcctID TEXT, AcctOpeningDate TEXT, Status TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tAcctMIS (AcctID TEXT PRIMARY KEY, occup TEXT, SANC_IIR TEXT, incomeapp TEXT, Purpose TEXT, SANC_LCR TEXT);
CREATE TABLE IF NOT EXISTS LON_tRiskRate (PrdID TEXT, MinScore REAL, MaxScore REAL, RiskRate TEXT);
-- Loan applications and their joint applicants.
CREATE TABLE IF NOT EXISTS LON_tLnApplnReg (BrID TEXT, PrdID TEXT, LANo TEXT, CusID TEXT, MemNo TEXT, Title TEXT, Initial TEXT, MemLName TEXT, ReceiptDate TEXT,
  LnAmt TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, LANo));
CREATE TABLE IF NOT EXISTS LON_tLnApplnReg_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, LANo TEXT, CusID TEXT, MemNo TEXT, Title TEXT,
  Initial TEXT, MemLName TEXT, ReceiptDate TEXT, LnAmt TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tLnApplnRegdetl (BrID TEXT, PrdID TEXT, LANo TEXT, SlNo INTEGER, JointID TEXT, MemberNo TEXT, AppFName TEXT, AppLName TEXT,
  PRIMARY KEY (BrID, PrdID, LANo, SlNo));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanProduct', 'SELECT PrdID AS ItemCode, PrdDesc AS ItemDesc FROM LON_tPrdMst ORDER BY PrdID');
