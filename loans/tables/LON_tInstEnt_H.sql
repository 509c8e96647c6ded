-- Copies of loan accounts as each write left them (LON_tInstEnt); HistID is the key a history view opens.
CREATE TABLE IF NOT EXISTS LON_tInstEnt_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, OprBrID TEXT, CusBrID TEXT, CusID TEXT, MemLName TEXT,
  SanctionDt TEXT, SanctionAmt TEXT, ValueDt TEXT, ProcessingDt TEXT, OpeningDt TEXT, ExpiryDt TEXT, TenureYears TEXT, TenureMonths TEXT, TenureDays TEXT, RepayStDt TEXT,
  IntVariance TEXT, IntVarRate TEXT, SplRateID TEXT, AcctLevelAdd TEXT, OldAcctID TEXT, AlterAcctID TEXT, JLOptionChg TEXT, CyID TEXT, LnAmt TEXT,
  TotEligibleAmt TEXT, TotGrWt TEXT, TotIgnoreWt TEXT, TotJLValue TEXT, TotNetWt TEXT, TotNoOfJLItems TEXT, Renewal INTEGER, AcctStatus TEXT, ClosedDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
