-- Rows from modules outside this project, for a try by hand: sqlite3 welnono.db < example/seed.sql
-- (open the database once through the example first, so that the tables exist).
-- Issue 5: a loan account.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, AlterAcctId, SanctionAmt, SanctionDt, AccStatus, FirstDisbDt, Tenure, ROI, EMI)
  VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao', 'F-A1', '900000', '2026-01-02', 'L', '2026-01-05', '120', '9.5', '12900');
INSERT OR IGNORE INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch');
