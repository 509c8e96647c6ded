-- Issue 7: rows of the bills module for the post-dated cheque screens: company C1's staff and their loan accounts.
INSERT OR IGNORE INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, CmpName, BrID, PRDID, AcctID, AcctName, StaffNo, InstAmt) VALUES
  ('C1', 'Acme', '001', 'HL', '77', 'Asha', 'S1', '4000'), ('C1', 'Acme', '001', 'HL', '78', 'Ravi', 'S2', '3000');
-- Issue 11: rows of other modules for the repayment schedule screen (OM_AcctSchDetl): branch 001, product HL with its rate slab and
-- interest parameters (EFI, monthly), loan account 500 opened 15/10/2026 for 120000 over 12 months, its rate and its balances.
INSERT OR IGNORE INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main');
INSERT OR IGNORE INTO LON_tPrdMst (PrdID, PrdDesc, Scheme) VALUES ('HL', 'Home loan', 'Standard');
INSERT OR IGNORE INTO LON_tPrdIntParam (PrdID, ParamXml) VALUES ('HL', '<NewDataSet><ITEMDET><IntRepayType>EFI</IntRepayType><IntRepayFreq>M</IntRepayFreq><IntRateType>FLT</IntRateType><IRTAllowOverride>True</IRTAllowOverride><ICTAllowOverride>False</ICTAllowOverride><ICmpFAllowOverride>False</ICmpFAllowOverride><ICmpFTAllowOverride>False</ICmpFTAllowOverride><ICFAllowOverride>False</ICFAllowOverride><ICFTAllowOverride>False</ICFTAllowOverride><PDCTAllowOverride>False</PDCTAllowOverride><IRFAllowOverride>False</IRFAllowOverride><IRFTAllowOverride>False</IRFTAllowOverride><IRepTAllowOverride>False</IRepTAllowOverride><ICapFAllowOverride>False</ICapFAllowOverride><ICapFTAllowOverride>False</ICapFTAllowOverride><IAFAllowOverride>False</IAFAllowOverride><IAFTAllowOverride>False</IAFTAllowOverride><IDFAllowOverride>False</IDFAllowOverride><IDFTAllowOverride>False</IDFTAllowOverride></ITEMDET></NewDataSet>');
INSERT INTO LON_tIntSlab (PrdID, EffDate, FromAmt, ToAmt, FromMonths, ToMonths, ROI) SELECT 'HL', '2026-01-01', 0, 10000000, 0, 400, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntSlab WHERE PrdID = 'HL');
INSERT OR IGNORE INTO LON_tInstEnt (BrID, PrdID, AcctID, MemLName, LnAmt, TenureMonths, TenureDays, OpeningDt, ExpiryDt, RepayStDt, IntVariance, IntVarRate, SplRateID, Approved)
  VALUES ('001', 'HL', '500', 'Asha', '120000', '12', '0', '15/10/2026', '15/10/2027', '15/11/2026', '', '0', '', 'Y');
INSERT INTO LON_tIntRateDetl (BrID, PrdID, AcctID, EffDate, GrossROI, NetROI) SELECT '001', 'HL', '500', '15/10/2026', 12, 12
  WHERE NOT EXISTS (SELECT 1 FROM LON_tIntRateDetl WHERE BrID = '001' AND PrdID = 'HL' AND AcctID = '500');
INSERT OR IGNORE INTO LON_tAcctBaln (BrID, PrdID, AcctID, TotOs, AdvColln, TotPrinDueFrm, EMIAmt, DmdStarted) VALUES ('001', 'HL', '500', '100000', '0', '0', '10662', 'Y');
INSERT OR IGNORE INTO LON_tSplRate (SplRateID, SplRateDesc, Rate) VALUES ('STAFF', 'Staff rate', -1);
