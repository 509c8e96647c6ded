-- Balances of loan accounts (kept by the collection module): outstanding, last and next demand dates, advance collected, principal due, the current installment, whether demands started.
CREATE TABLE IF NOT EXISTS LON_tAcctBaln (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, TotOs TEXT, LstDmdDt TEXT, NxtDmdDt TEXT, AdvColln TEXT, TotPrinDueFrm TEXT,
  EMIAmt TEXT, DmdStarted TEXT, PRIMARY KEY (BrID, PrdID, AcctID));
