-- Customers (made by the customer module).
CREATE TABLE IF NOT EXISTS CUS_tCusMst (CusID TEXT PRIMARY KEY, BrID TEXT, MemLName TEXT, Occupation TEXT, YrsinService TEXT);
