CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, MemLName TEXT, AlterAcctId TEXT,
  SanctionAmt TEXT, SanctionDt TEXT, AccStatus TEXT, NpaStatus TEXT, DisbStatus TEXT, LnAmt TEXT, FirstDisbDt TEXT, LastDisbDt TEXT, Tenure TEXT,
  ExpiryDt TEXT, ROI TEXT, EMI TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
