-- Customers (made by the customer module).
CREATE TABLE IF NOT EXISTS CUS_tCusMst (CusID TEXT PRIMARY KEY, AccountName TEXT);
