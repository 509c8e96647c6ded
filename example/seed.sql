-- Issue 7: rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
-- Issue 11: rows of other modules for the repayment schedule screen (OM_AcctSchDetl): branch 001, product HL with its rate slab and
-- interest parameters (EFI, monthly), loan account 500 opened 15/10/2026 for 120000 over 12 months, its rate and its balances.
INSERT OR IGNORE INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc) VALUES ('HL', 'Home loan');
INSERT OR IGNORE INTO LON_tPrdIntParam (PrdID, ParamXml) VALUES ('HL', '<NewDataSet><ITEMDET><IntRepayType>EFI</IntRepayType><IntRepayFreq>M</IntRepayFreq><IntRateType>FLT</IntRateType><IRTAllowOverride>True</IRTAllowOverride><ICTAllowOverride>False</ICTAllowOverride><ICmpFAllowOverride>False</ICmpFAllowOverride><ICmpFTAllowOverride>False</ICmpFTAllowOverride><ICFAllowOverride>False</ICFAllowOverride><ICFTAllowOverride>False</ICFTAllowOverride><PDCTAllowOverride>False</PDCTAllowOverride><IRFAllowOverride>False</IRFAllowOverride><IRFTAllowOverride>False</IRFTAllowOverride><IRepTAllowOverride>False</IRepTAllowOverride><ICapFAllowOverride>False</ICapFAllowOverride><ICapFTAllowOverride>False</ICapFTAllowOverride><IAFAllowOverride>False</IAFAllowOverride><IAFTAllowOverride>False</IAFTAllowOverride><IDFAllowOverride>False</IDFAllowOverride><IDFTAllowOverride>False</IDFTAllowOverride></ITEMDET></NewDataSet>');
INSERT INTO LON_tIntSlab (PrdID, EffDate, FromAmt, ToAmt, FromMonths, ToMonths, ROI) SELECT 'HL', '2026-01-01', 0, 10000000, 0, 400, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntSlab WHERE PrdID = 'HL');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName, LnAmt, TenureMonths, TenureDays, OpeningDt, ExpiryDt, RepayStDt, IntVariance, IntVarRate, SplRateID, Approved)
  VALUES ('001', 'HL', '500', 'Asha', '120000', '12', '0', '15/10/2026', '15/10/2027', '15/11/2026', '', '0', '', 'Y');
INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI) SELECT '001', 'HL', '500', '15/10/2026', 12, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntRateDetl WHERE BrID = '001' AND PrdID = 'HL' AND AcctID = '500');
INSERT OR IGNORE INTO LON_tAcctBaln (BrID, PrdID, AcctID, TotOs, AdvColln, TotPrinDueFrm, EMIAmt, DmdStarted) VALUES ('001', 'HL', '500', '100000', '0', '0', '10662', 'Y');
INSERT OR IGNORE INTO LON_tSplRate (SplRateID, SplRateDesc, Rate) VALUES ('STAFF', 'Staff rate', -1);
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
