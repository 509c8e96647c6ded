-- Rows from modules outside this project, for a try by hand: sqlite3 welnono.db < example/seed.sql
-- (open the database once through the example first, so that the tables exist).
-- Issue 10: a branch, a customer, a deposit, and the products of the account creation screen
-- (DL1 demand loan on menu M02, JL1 gold loan on M03, LOD1 loan against deposit on M04, CC1 cash credit on M05).
INSERT OR IGNORE INTO GEN_tBranch VALUES ('001', 'Main branch');
INSERT OR IGNORE INTO CUS_tCusMst (CusID, BrID, MemLName, SurType, MemFatHusLName, MemId, DOB, WhetherRepatriate, Status) VALUES ('C1', '001', 'Asha Rao', 'Mrs', 'Ravi Rao', 'M1', '01/01/1980', 'N', 'A');
INSERT OR IGNORE INTO DEP_tDepAcctMst VALUES ('001', 'FD1', 'D1', 'C1', 'Asha Rao', '100000', '15/12/2025', '15/12/2027', 'FD', '7', 'A');
INSERT OR IGNORE INTO LON_tPrdMst VALUES ('DL1', 'Demand loan', 'LNDL', 'Y', '1', '12', '0', 'N', '0', '0', 'Y', 2),
  ('JL1', 'Gold loan', 'LNJL', 'N', '0', '6', '0', 'N', '0', '0', 'N', 2), ('LOD1', 'Loan against deposit', 'LNLOD', 'N', '0', '0', '0', 'Y', '2', '90', 'N', 0),
  ('CC1', 'Cash credit', 'LNCC', 'Y', '1', '0', '0', 'N', '0', '0', 'N', 0);
INSERT OR IGNORE INTO LON_tMnuPrd VALUES ('M02', 'DL1'), ('M01', 'DL1'), ('M03', 'JL1'), ('M04', 'LOD1'), ('M05', 'CC1');
INSERT OR IGNORE INTO LON_tPrdCharge VALUES ('DL1', '1', 1, 100), ('JL1', '1', 0.5, 50);
INSERT OR IGNORE INTO LON_tIntSlab VALUES ('DL1', '2026-01-01', 0, 10000000, 0, 120, 11), ('JL1', '2026-01-01', 0, 10000000, 0, 120, 9), ('CC1', '2026-01-01', 0, 10000000, 0, 120, 12);
INSERT OR IGNORE INTO LON_tJLRate VALUES ('JL1', '2026-01-01', '5000', '5');
INSERT OR IGNORE INTO LON_tLODDepPrd VALUES ('LOD1', 'FD1', 'Fixed deposit');
INSERT OR IGNORE INTO LON_tPrdIntParam VALUES ('DL1', '<NewDataSet><ITEMDET IntRepayType="EFI" IntRepayFreq="M" IntRateType="F" IRTAllowOverride="1" ICTAllowOverride="0" ICmpFAllowOverride="0" ICmpFTAllowOverride="0" ICFAllowOverride="0" ICFTAllowOverride="0" PDCTAllowOverride="0" IRFAllowOverride="0" IRFTAllowOverride="0" IRepTAllowOverride="0" ICapFAllowOverride="0" ICapFTAllowOverride="0" IAFAllowOverride="0" IAFTAllowOverride="0" IDFAllowOverride="0" IDFTAllowOverride="0"/></NewDataSet>');
