-- The loan products (made by the product module). AODAppl is "Y" where the product takes an acknowledgement of debt.
CREATE TABLE IF NOT EXISTS LON_tPrdMst (PrdID TEXT PRIMARY KEY, PrdDesc TEXT, AODAppl TEXT);
