-- Loan accounts (made by the account opening module, OM_AcctCreation; rows here come from tests and example/seed.sql). Approved "Y" once a checker passed it;
-- SendToEdit is "Y" while a change waits for approval, "R" after one was rejected. PendTxn is "1" while a special settlement waits for approval.
CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, MemLName TEXT,
  SanctionAmt TEXT, OpeningDt TEXT, ExpiryDt TEXT, Remarks TEXT, MatAmt TEXT, ClsAmt TEXT, IntAmt TEXT, TDSAmt TEXT, DocID TEXT, ReqID TEXT, LstApprvdDt TEXT,
  LnAmt TEXT, EMI TEXT, ROI TEXT, Tenure TEXT, OsAmt TEXT, SchBeginDt TEXT,
  Freezed TEXT, FreezedDt TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  AlterAcctId TEXT, SanctionDt TEXT, AccStatus TEXT, NpaStatus TEXT, DisbStatus TEXT, FirstDisbDt TEXT, LastDisbDt TEXT, PendTxn TEXT,
  OprBrID TEXT, CusBrID TEXT, ValueDt TEXT, ProcessingDt TEXT, TenureYears TEXT, TenureMonths TEXT, TenureDays TEXT, RepayStDt TEXT,
  IntVariance TEXT, IntVarRate TEXT, SplRateID TEXT, AcctLevelAdd TEXT, OldAcctID TEXT, JLOptionChg TEXT, CyID TEXT,
  TotEligibleAmt TEXT, TotGrWt TEXT, TotIgnoreWt TEXT, TotJLValue TEXT, TotNetWt TEXT, TotNoOfJLItems TEXT, Renewal INTEGER, ClosedDt TEXT, Approved TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
