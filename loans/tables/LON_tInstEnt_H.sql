-- Copies of loan accounts (LON_tInstEnt) as approved changes left them, by HistID.
CREATE TABLE IF NOT EXISTS LON_tInstEnt_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, CusID TEXT, MemLName TEXT,
  SanctionAmt TEXT, OpeningDt TEXT, ExpiryDt TEXT, Remarks TEXT, LstApprvdDt TEXT,
  Freezed TEXT, FreezedDt TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT,
  OprBrID TEXT, CusBrID TEXT, SanctionDt TEXT, ValueDt TEXT, ProcessingDt TEXT, TenureYears TEXT, TenureMonths TEXT, TenureDays TEXT, RepayStDt TEXT,
  IntVariance TEXT, IntVarRate TEXT, SplRateID TEXT, AcctLevelAdd TEXT, OldAcctID TEXT, AlterAcctID TEXT, JLOptionChg TEXT, CyID TEXT, LnAmt TEXT,
  TotEligibleAmt TEXT, TotGrWt TEXT, TotIgnoreWt TEXT, TotJLValue TEXT, TotNetWt TEXT, TotNoOfJLItems TEXT, Renewal INTEGER, AccStatus TEXT, ClosedDt TEXT, Approved TEXT);
