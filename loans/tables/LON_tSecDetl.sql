-- Securities of loan accounts (made by the security module): a deposit held as security, with its realisable value and terms.
CREATE TABLE IF NOT EXISTS LON_tSecDetl (BrID TEXT NOT NULL, PrdID TEXT NOT NULL, AcctID TEXT NOT NULL, SecID TEXT NOT NULL, PropId TEXT, RezVal TEXT,
  DepEffDt TEXT, DepAmt TEXT, PerdMnth TEXT, MatDt TEXT, ROI TEXT, IntFreq TEXT, MatAmt TEXT, PRIMARY KEY (BrID, PrdID, AcctID, SecID));
