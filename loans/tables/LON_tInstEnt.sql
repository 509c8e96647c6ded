-- The loan accounts (made by the loan account module; the tests and example/seed.sql add rows). PendTxn is "1" while a change waits for approval.
CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT, PrdID TEXT, AcctID TEXT, AccountName TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT, Tenure TEXT, PendTxn TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
