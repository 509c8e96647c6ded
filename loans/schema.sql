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
-- Issue 5: security, collateral, guarantor, insurance and advance screens.
-- The mortgage details of a loan account (OM_LoanMort).
CREATE TABLE IF NOT EXISTS LON_tLoanMort (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, MortBy TEXT, DODeedDt TEXT, DOCDt TEXT, DOMDt TEXT,
  EcumFrmDt TEXT, EcumToDt TEXT, FurEcumFrmDt TEXT, FurEcumToDt TEXT, Pincode TEXT, DocType TEXT, SubReg TEXT, DocNum TEXT, District TEXT, Taluka TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tLoanMort_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, MortBy TEXT, DODeedDt TEXT, DOCDt TEXT,
  DOMDt TEXT, EcumFrmDt TEXT, EcumToDt TEXT, FurEcumFrmDt TEXT, FurEcumToDt TEXT, Pincode TEXT, DocType TEXT, SubReg TEXT, DocNum TEXT, District TEXT, Taluka TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('LoanMort', 'SELECT AcctID AS ItemCode, MortBy AS ItemDesc FROM LON_tLoanMort ORDER BY AcctID');
-- The security valuation of a loan account (OM_LON_SecValue).
CREATE TABLE IF NOT EXISTS LON_tSecValue (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SecID TEXT, PropID TEXT, RezVal TEXT, DMSEC TEXT,
  DSSEC TEXT, Bulk TEXT, Latitude TEXT, Longitude TEXT, Satis TEXT, CBOTypofProperty TEXT, CBOTypeOfTrans TEXT, TXTBuilderName TEXT, TXTProjectName TEXT,
  TXTSpecify TEXT, CBOCommercial TEXT, CBOIndHouse TEXT, CBOVacant TEXT, Attach TEXT, Property TEXT, Marketval TEXT, MarBui TEXT, Asondate TEXT, Updateon TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tSecValue_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SecID TEXT, PropID TEXT, RezVal TEXT,
  DMSEC TEXT, DSSEC TEXT, Bulk TEXT, Latitude TEXT, Longitude TEXT, Satis TEXT, CBOTypofProperty TEXT, CBOTypeOfTrans TEXT, TXTBuilderName TEXT,
  TXTProjectName TEXT, TXTSpecify TEXT, CBOCommercial TEXT, CBOIndHouse TEXT, CBOVacant TEXT, Attach TEXT, Property TEXT, Marketval TEXT, MarBui TEXT,
  Asondate TEXT, Updateon TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecValue', 'SELECT AcctID AS ItemCode, RezVal AS ItemDesc FROM LON_tSecValue ORDER BY AcctID');
-- The insurance policy of a loan account (OM_LON_Insurance).
CREATE TABLE IF NOT EXISTS LON_tInsurance (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, cusid TEXT, Acctname TEXT, Accstatus TEXT,
  Sancdate TEXT, Disbstat TEXT, Lontenure TEXT, Expdate TEXT, Insuexecby TEXT, Comminu TEXT, Loanroi TEXT, Loanemi TEXT, Policynatur TEXT, Policover
  TEXT, Insurtype TEXT, Polino TEXT, policer TEXT, Polibene TEXT, Policostdt TEXT, Policoendt TEXT, Poliprstdt TEXT, Poliprendt TEXT, Lstprpaidt TEXT,
  Lstnxtdudt TEXT, Preamt TEXT, Gsttax TEXT, Toprem TEXT, Prpayfr TEXT, Polinomi TEXT, Popapar TEXT, Addicovdet TEXT, Addrdetail TEXT, Processedby TEXT,
  ID TEXT, contdet TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tInsurance_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, cusid TEXT, Acctname TEXT,
  Accstatus TEXT, Sancdate TEXT, Disbstat TEXT, Lontenure TEXT, Expdate TEXT, Insuexecby TEXT, Comminu TEXT, Loanroi TEXT, Loanemi TEXT, Policynatur
  TEXT, Policover TEXT, Insurtype TEXT, Polino TEXT, policer TEXT, Polibene TEXT, Policostdt TEXT, Policoendt TEXT, Poliprstdt TEXT, Poliprendt TEXT,
  Lstprpaidt TEXT, Lstnxtdudt TEXT, Preamt TEXT, Gsttax TEXT, Toprem TEXT, Prpayfr TEXT, Polinomi TEXT, Popapar TEXT, Addicovdet TEXT, Addrdetail TEXT,
  Processedby TEXT, ID TEXT, contdet TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Insurance', 'SELECT AcctID AS ItemCode, Polino AS ItemDesc FROM LON_tInsurance ORDER BY AcctID');
-- The valuations of a security (OM_SecurityValuation); valuation ids come from sequence SECD.
CREATE TABLE IF NOT EXISTS LON_tSecDetl (ValuationID TEXT PRIMARY KEY, BrID TEXT, PrdId TEXT, AcctID TEXT, SecID TEXT, Market_Value TEXT, Realize_Value TEXT,
  Appraisal_Value TEXT, GuideLine_Value TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSecDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, ValuationID TEXT, BrID TEXT, PrdId TEXT, AcctID TEXT, SecID TEXT,
  Market_Value TEXT, Realize_Value TEXT, Appraisal_Value TEXT, GuideLine_Value TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecValuation', 'SELECT ValuationID AS ItemCode, SecID AS ItemDesc FROM LON_tSecDetl WHERE Approved = ''Y'' ORDER BY ValuationID');
-- The advocates (OM_AdvDetl); advocate ids come from sequence AdvId, their addresses are SAM_tAddDetl rows of purpose AdvId.
CREATE TABLE IF NOT EXISTS SAM_tAdvDetl (AdvId TEXT PRIMARY KEY, BrID TEXT, AdvLName TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT, LstApprvdBy TEXT,
  LstApprvdDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tAdvDetl_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, AdvId TEXT, BrID TEXT, AdvLName TEXT, Approve TEXT, Reject TEXT,
  SendToEdit TEXT, LstApprvdBy TEXT, LstApprvdDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Advocate', 'SELECT AdvId AS ItemCode, AdvLName AS ItemDesc FROM SAM_tAdvDetl WHERE Approve = ''Y'' ORDER BY AdvId');
-- The guarantors of loan accounts (OM_GuarDetl): a link per account and guarantor, the guarantor's worth, and copies of an account's links per approval (HistNo).
CREATE TABLE IF NOT EXISTS LON_tGuarAcctLink (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, GuarID TEXT NOT NULL, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, GuarID));
CREATE TABLE IF NOT EXISTS LON_tGuarAcctLink_H (HistNo INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, GuarID TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tGuarDetl (GuarID TEXT PRIMARY KEY, CusID TEXT, Dateofvalue TEXT, CurrentWorth TEXT, SurityType TEXT, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Guarantor', 'SELECT g.GuarID AS ItemCode, c.MemLName AS ItemDesc FROM LON_tGuarDetl g LEFT JOIN CUS_tCusMst c ON c.CusID = g.CusID WHERE g.Approved = ''Y'' ORDER BY g.GuarID');
-- The collaterals of loan accounts (OM_CollDetl): a link per account and collateral, the collateral (ids from sequence COLT) and its documents;
-- each approval copies the account's links and collaterals under a new HistNo.
CREATE TABLE IF NOT EXISTS LON_tCollatAcctLink (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, Coll_ID TEXT NOT NULL, Approved TEXT, SendToEdit TEXT,
  LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, Coll_ID));
CREATE TABLE IF NOT EXISTS LON_tCollatAcctLink_H (HistNo INTEGER, BrID TEXT, PrdID TEXT, AcctID TEXT, Coll_ID TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDetl (Coll_ID TEXT PRIMARY KEY, CollType TEXT, SecCode TEXT, InsurReq TEXT, SecWorth TEXT, Margin TEXT,
  Value_per_Unit TEXT, PledgeToBank TEXT, PledgeToOthIns TEXT, InsurAmt TEXT, InsurPremAmt TEXT, Income TEXT, FaceValue TEXT, SurrenderValue TEXT,
  ArticleValue TEXT, TotValue TEXT, ValueOfStock TEXT, SalesTrnOver TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDetl_H (HistNo INTEGER, Coll_ID TEXT, CollType TEXT, SecCode TEXT, InsurReq TEXT, SecWorth TEXT, Margin TEXT,
  Value_per_Unit TEXT, PledgeToBank TEXT, PledgeToOthIns TEXT, InsurAmt TEXT, InsurPremAmt TEXT, Income TEXT, FaceValue TEXT, SurrenderValue TEXT,
  ArticleValue TEXT, TotValue TEXT, ValueOfStock TEXT, SalesTrnOver TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCollatDocuments (Coll_ID TEXT NOT NULL, SeqNo TEXT NOT NULL, DocName TEXT, PRIMARY KEY (Coll_ID, SeqNo));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('Collateral', 'SELECT d.Coll_ID AS ItemCode, d.CollType AS ItemDesc FROM LON_tCollatDetl d WHERE d.Approved = ''Y'' ORDER BY d.Coll_ID');
-- The security details kept for TDS of a loan account (OM_LON_SecTDS).
CREATE TABLE IF NOT EXISTS LON_tSecTDS (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SecId TEXT, PropId TEXT, RezVal TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE IF NOT EXISTS LON_tSecTDS_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, SecId TEXT, PropId TEXT, RezVal TEXT,
  LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecTDS', 'SELECT AcctID AS ItemCode, SecId AS ItemDesc FROM LON_tSecTDS ORDER BY AcctID');
