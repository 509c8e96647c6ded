-- Rows from modules outside this project, for a try by hand: sqlite3 welnono.db < example/seed.sql
-- (open the database once through the example first, so that the tables exist).
-- Issue 5: a loan account.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, AlterAcctId, SanctionAmt, AccStatus, FirstDisbDt)
  VALUES ('001', 'HL', 'A1', 'C1', 'F-A1', '900000', 'L', '2026-01-05');
