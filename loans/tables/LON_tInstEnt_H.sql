-- Copies of loan accounts (LON_tInstEnt) as approved changes left them, by HistID.
CREATE TABLE IF NOT EXISTS LON_tInstEnt_H (HistID INTEGER PRIMARY KEY AUTOINCREMENT, BrID TEXT, PrdID TEXT, AcctID TEXT, CusID TEXT, MemLName TEXT,
  SanctionAmt TEXT, OpeningDt TEXT, ExpiryDt TEXT, Remarks TEXT, LstApprvdDt TEXT,
  Freezed TEXT, FreezedDt TEXT, SendToEdit TEXT, LstModBy TEXT, LstModDt TEXT);
