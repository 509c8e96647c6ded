-- Deposit accounts (made by the deposits module): Status "C" is closed; ROI is the yearly rate.
CREATE TABLE IF NOT EXISTS DEP_tDepAcctMst (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, AccountName TEXT, DepAmt TEXT, DepDt TEXT, MatDt TEXT,
  AccType TEXT, ROI TEXT, Status TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
