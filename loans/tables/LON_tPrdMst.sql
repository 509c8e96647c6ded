-- Loan products (made by the product module).
CREATE TABLE IF NOT EXISTS LON_tPrdMst (PrdID TEXT PRIMARY KEY, PrdDesc TEXT);
