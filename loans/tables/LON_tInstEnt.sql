-- Loan accounts (made by the loan account module; the tests and example/seed.sql add rows). LnAmt is the amount disbursed.
CREATE TABLE IF NOT EXISTS LON_tInstEnt (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, CusID TEXT, LnAmt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
