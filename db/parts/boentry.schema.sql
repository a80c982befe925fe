-- BO entry screen (OM_BOEntry): the BO entity of a voucher, its opposite branch and instrument
-- date, stored with the voucher (INT_tMiscTxnHdr) under its branch and number.
CREATE TABLE "SAM_tBOEntity" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "InsGrpID" text NOT NULL DEFAULT '',
  "BusnDt" text NOT NULL DEFAULT '', "OppBrId" text NOT NULL DEFAULT '', "InstrDt" text NOT NULL DEFAULT '',
  PRIMARY KEY ("OprBrID", "FASTxnID")
);
