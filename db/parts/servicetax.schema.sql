-- Service-tax vouchers (OM_ServiceTaxTxn, _CPV, _SO): their extra header columns, the tax terms
-- of each GL head and party account, and each account's payments so far this year (TCumAmt).
-- (The cheque and transfer columns TXT... come from variants.schema.sql.)
ALTER TABLE "INT_tMiscTxnHdr" ADD COLUMN IF NOT EXISTS "cashamt" text, ADD COLUMN IF NOT EXISTS "BrID1" text, ADD COLUMN IF NOT EXISTS "PrdID1" text,
  ADD COLUMN IF NOT EXISTS "AcctID1" text, ADD COLUMN IF NOT EXISTS "GLHeadID1" text, ADD COLUMN IF NOT EXISTS "DBrID1" text,
  ADD COLUMN IF NOT EXISTS "DPrdID1" text, ADD COLUMN IF NOT EXISTS "DAcctID1" text, ADD COLUMN IF NOT EXISTS "DGLHeadID1" text,
  ADD COLUMN IF NOT EXISTS "STApp" text, ADD COLUMN IF NOT EXISTS "STRegNo" text, ADD COLUMN IF NOT EXISTS "STPercent" text,
  ADD COLUMN IF NOT EXISTS "STAmt" text, ADD COLUMN IF NOT EXISTS "STEligiblePercentage" text, ADD COLUMN IF NOT EXISTS "STGrossAmt" text,
  ADD COLUMN IF NOT EXISTS "TDSApp" text, ADD COLUMN IF NOT EXISTS "TDSPanNo" text, ADD COLUMN IF NOT EXISTS "TDSPercent" text,
  ADD COLUMN IF NOT EXISTS "TDSAmt" text, ADD COLUMN IF NOT EXISTS "Narration1" text, ADD COLUMN IF NOT EXISTS "TLimit" text,
  ADD COLUMN IF NOT EXISTS "TCumAmt" text, ADD COLUMN IF NOT EXISTS "GST" text;
-- Service tax (rate on the eligible share of the amount, booked to STGLHeadID) and TDS (rate,
-- due once the year's payments pass TLimit, booked to TDSGLHeadID) of payments to a party
-- account under a GL head; PrdID is the product of the party's, tax and TDS lines.
CREATE TABLE "FAS_tSTTerms" (
  "GLHeadID" text NOT NULL, "AcctID" text NOT NULL, "PrdID" text NOT NULL,
  "STApp" text NOT NULL DEFAULT 'N', "STRegNo" text NOT NULL DEFAULT '', "STPercent" numeric NOT NULL DEFAULT 0,
  "STEligiblePercentage" numeric NOT NULL DEFAULT 100, "STGLHeadID" text NOT NULL DEFAULT '',
  "TDSApp" text NOT NULL DEFAULT 'N', "TDSPANNo" text NOT NULL DEFAULT '', "TDSPercent" numeric NOT NULL DEFAULT 0,
  "TLimit" numeric NOT NULL DEFAULT 0, "TDSGLHeadID" text NOT NULL DEFAULT '',
  PRIMARY KEY ("GLHeadID", "AcctID")
);
CREATE TABLE "FAS_tSTCumPmt" ("AcctID" text PRIMARY KEY, "CumAmt" numeric NOT NULL DEFAULT 0);
