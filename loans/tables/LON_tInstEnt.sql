-- The loan accounts (made by the loan account module; the tests and example/seed.sql add rows).
CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT, PrdID TEXT, AcctID TEXT, SancAmt TEXT, LnAmt TEXT, EMI TEXT, ROI TEXT, Tenure TEXT,
  PRIMARY KEY (BrID, PrdID, AcctID));
