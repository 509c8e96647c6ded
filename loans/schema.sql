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
-- Issue 8: claims, their exports, and the demand screens.
-- The claims of the claim screens (dates as yyyy-MM-dd); an export records each claim it wrote to a file.
CREATE TABLE IF NOT EXISTS LON_tClaim (ClaimID TEXT PRIMARY KEY, BrID TEXT, PrdID TEXT, AcctID TEXT, TxnType TEXT, TxnDt TEXT, Payee TEXT, Amount TEXT);
CREATE TABLE IF NOT EXISTS LON_tClaimExport (ExportID INTEGER PRIMARY KEY AUTOINCREMENT, ClaimID TEXT, BrID TEXT, FileName TEXT, ExportedBy TEXT, ExportedDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('ClaimTxnType', 'SELECT DISTINCT TxnType AS ItemCode, TxnType AS ItemDesc FROM LON_tClaim ORDER BY TxnType');
-- Demands raised on a loan account (OM_DemandCharges, OM_ManualLoanDemand): a header and its charge lines; an
-- approved write keeps a copy of both in the history (HistID). SendToEdit is "Y" while a write waits for approval, "R" after a rejection.
CREATE TABLE IF NOT EXISTS LON_tDemandHdr (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, DemandHdrID TEXT NOT NULL, BusnDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, DemandHdrID));
CREATE TABLE IF NOT EXISTS LON_tDemandHdr_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, DemandHdrID TEXT, BusnDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDemandDet (BrID TEXT, PrdID TEXT, AcctID TEXT, DemandHdrID TEXT, ChargeID TEXT, OptnType TEXT, OptnTypeID TEXT, DemAmt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDemandDet_H (HistID INTEGER, ChargeID TEXT, OptnType TEXT, OptnTypeID TEXT, DemAmt TEXT);
-- The charges of a product: a fixed amount and a percentage of a base amount; only an active charge may be demanded.
CREATE TABLE IF NOT EXISTS LON_tPrdChrg (PrdID TEXT, ChargeID TEXT, ChrgDesc TEXT, OptnType TEXT, OptnTypeID TEXT, FixedAmt TEXT, ChrgPct TEXT, IsActive TEXT,
  PRIMARY KEY (PrdID, ChargeID));
-- The demand option types of a product.
CREATE TABLE IF NOT EXISTS LON_tDmdOptn (PrdID TEXT, OptnType TEXT, OptnDesc TEXT, PRIMARY KEY (PrdID, OptnType));
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('DemandCharge', 'SELECT DISTINCT ChargeID AS ItemCode, ChrgDesc AS ItemDesc FROM LON_tPrdChrg WHERE IsActive = ''Y'' ORDER BY ChargeID');
