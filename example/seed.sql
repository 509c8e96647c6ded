-- Issue 8: claims of branch 001 (claim screens OM_PREMETCALC, OM_WARENTNASH).
INSERT OR IGNORE INTO LON_tClaim VALUES ('C1', '001', 'P1', 'A1', 'CLM', '2026-12-01', 'Asha', '1500'), ('C2', '001', 'P1', 'A2', 'CLM', '2026-12-10', 'Ravi', '700');
