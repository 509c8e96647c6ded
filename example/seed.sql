-- Rows from modules outside this project, for a try by hand: sqlite3 welnono.db < example/seed.sql
-- (open the database once through the example first, so that the tables exist).
-- Issue 5: a loan account.
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, MemLName, AlterAcctId, SanctionAmt, SanctionDt, AccStatus, FirstDisbDt, Tenure, ROI, EMI)
  VALUES ('001', 'HL', 'A1', 'C1', 'Asha Rao', 'F-A1', '900000', '2026-01-02', 'L', '2026-01-05', '120', '9.5', '12900');
INSERT OR IGNORE INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Housing loan');
INSERT OR IGNORE INTO CUS_tCusMst (CusID, BrID, MemLName, Occupation, YrsinService) VALUES ('C1', '001', 'Asha Rao', 'Teacher', '9'), ('C2', '001', 'Ravi Iyer', 'Clerk', '4');
INSERT OR IGNORE INTO LON_tSecMst (SecCode, SecName, SecType, Margin) VALUES ('S1', 'Gold', 'AM', '25');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID) VALUES ('001', 'HL', '1');
