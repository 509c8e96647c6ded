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
-- Issue 3: masters of asset class, charges, document type, inspection, interest, special rate, security and jewel market rate.
CREATE TABLE IF NOT EXISTS LON_tAssetClass (AssetCode TEXT PRIMARY KEY, AssetDesc TEXT, SecAmtChk TEXT, SecPercentLBound TEXT, SecPercentUBound TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tAssetClass_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, AssetCode TEXT, AssetDesc TEXT, SecAmtChk TEXT, SecPercentLBound TEXT,
  SecPercentUBound TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCharge (ChargeId TEXT PRIMARY KEY, ChargeName TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tCharge_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, ChargeId TEXT, ChargeName TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDocumentType (DocCode TEXT PRIMARY KEY, DocName TEXT, HighLevel TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tDocumentType_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, DocCode TEXT, DocName TEXT, HighLevel TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInsHead (InsCode TEXT PRIMARY KEY, InsCatg TEXT, TopLvl TEXT, LowLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInsHead_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, InsCode TEXT, InsCatg TEXT, TopLvl TEXT, LowLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tSplRateMst (SplRateID TEXT PRIMARY KEY, SplRateName TEXT, HighLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS SAM_tSplRateMst_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SplRateID TEXT, SplRateName TEXT, HighLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tJLRate (PrdID TEXT NOT NULL, BusnsDt TEXT NOT NULL, JLMrktRate TEXT, IgnoreRate TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  PRIMARY KEY (BusnsDt, PrdID));
CREATE TABLE IF NOT EXISTS LON_tJLRate_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, PrdID TEXT, BusnsDt TEXT, JLMrktRate TEXT, IgnoreRate TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
-- A new jewel market rate needs a date and product without one (V034); a rate to modify must exist (V035).
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam)
  SELECT 'LON_tJLRate', 'N', 'SELECT NOT EXISTS (SELECT 1 FROM LON_tJLRate WHERE BusnsDt = @BusnsDt AND PrdID = @PrdID)', 'V034', 'Market rate|business date'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tJLRate' AND OprTag = 'N');
INSERT INTO LON_tBRRule (TblName, OprTag, RuleSql, MsgCode, MsgParam)
  SELECT 'LON_tJLRate', 'M', 'SELECT EXISTS (SELECT 1 FROM LON_tJLRate WHERE BusnsDt = @BusnsDt AND PrdID = @PrdID)', 'V035', 'Market rate|business date'
  WHERE NOT EXISTS (SELECT 1 FROM LON_tBRRule WHERE TblName = 'LON_tJLRate' AND OprTag = 'M');
CREATE TABLE IF NOT EXISTS LON_tSecMaster (SecCode TEXT PRIMARY KEY, SecName TEXT, TopLevel TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tSecMaster_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, SecCode TEXT, SecName TEXT, TopLevel TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('SecMaster', 'SELECT SecCode AS ItemCode, SecName AS ItemDesc FROM LON_tSecMaster WHERE Approved = ''Y'' ORDER BY SecCode');
CREATE TABLE IF NOT EXISTS LON_tInterestMst (CODE TEXT PRIMARY KEY, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
CREATE TABLE IF NOT EXISTS LON_tInterestMst_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, CODE TEXT, DESCR TEXT, Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
INSERT OR IGNORE INTO LON_tListQuery VALUES
  ('InterestMaster', 'SELECT CODE AS ItemCode, DESCR AS ItemDesc FROM LON_tInterestMst WHERE Approved = ''Y'' ORDER BY CODE');
