-- Loan products (made by the product module): how accounts are numbered (AutoGenPurp), their default period, rate deviation and renewals.
CREATE TABLE IF NOT EXISTS LON_tPrdMst (PrdID TEXT PRIMARY KEY, PrdDesc TEXT, AutoGenPurp TEXT, PerdAllowOverride TEXT, LnPeriodYrs TEXT, LnPeriodMns TEXT, LnPeriodDays TEXT,
  IsIntDev TEXT, LODIntDev TEXT, LODEligPerc TEXT, MoratoriumFlag TEXT, Renewal INTEGER);
