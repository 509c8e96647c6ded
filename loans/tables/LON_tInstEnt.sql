-- Loan accounts: one row per branch, product and account. Approved "Y" once a checker passed it; SendToEdit "Y" while a change waits, "R" after one was rejected.
CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, OprBrID TEXT, CusBrID TEXT, CusID TEXT, MemLName TEXT,
  SanctionDt TEXT, SanctionAmt TEXT, ValueDt TEXT, ProcessingDt TEXT, OpeningDt TEXT, ExpiryDt TEXT, TenureYears TEXT, TenureMonths TEXT, TenureDays TEXT, RepayStDt TEXT,
  IntVariance TEXT, IntVarRate TEXT, SplRateID TEXT, AcctLevelAdd TEXT, OldAcctID TEXT, AlterAcctID TEXT, JLOptionChg TEXT, CyID TEXT, LnAmt TEXT,
  TotEligibleAmt TEXT, TotGrWt TEXT, TotIgnoreWt TEXT, TotJLValue TEXT, TotNetWt TEXT, TotNoOfJLItems TEXT, Renewal INTEGER, AcctStatus TEXT, ClosedDt TEXT,
  Approved TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
