-- Voucher screens (OM_MiscTrans, OM_MiscTransTDS and the variants): the voucher header and its
-- lines, keyed by branch and FASTxnID (the branch's IGRP number), and the reference data they read.
CREATE TABLE "INT_tMiscTxnHdr" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "InsGrpID" text NOT NULL DEFAULT '',
  "IBTNo" text NOT NULL DEFAULT '0', "BusnDt" text NOT NULL DEFAULT '', "IsRvrsl" text NOT NULL DEFAULT '',
  "JVNo" text NOT NULL DEFAULT '', "TxnID" text NOT NULL DEFAULT '', "MnuID" text NOT NULL DEFAULT '',
  "Attach" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT 'N', "Reject" text NOT NULL DEFAULT 'N', "SendToEdit" text NOT NULL DEFAULT 'Y',
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '', "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "ApprvdBy" text NOT NULL DEFAULT '', "ApprvdDt" text NOT NULL DEFAULT '', "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  PRIMARY KEY ("OprBrID", "FASTxnID")
);
CREATE TABLE "INT_tMiscTxnDet" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "TxnInsGrpSlNo" text NOT NULL, "TxnID" text NOT NULL DEFAULT '',
  "BrId" text NOT NULL DEFAULT '', "PrdId" text NOT NULL DEFAULT '', "AcctId" text NOT NULL DEFAULT '', "GlHeadId" text NOT NULL DEFAULT '',
  "OprType" text NOT NULL DEFAULT '', "OprID" text NOT NULL DEFAULT '', "OptnType" text NOT NULL DEFAULT '',
  "OptnTypeID" text NOT NULL DEFAULT '', "OptnID" text NOT NULL DEFAULT '', "TxnType" text NOT NULL DEFAULT '',
  "TxnAmt" numeric NOT NULL, "TxnCyID" text NOT NULL DEFAULT '', "ValueDt" text NOT NULL DEFAULT '',
  "AvailDt" text NOT NULL DEFAULT '', "ProcessingDt" text NOT NULL DEFAULT '', "Narration" text NOT NULL DEFAULT '',
  "Realised" text NOT NULL DEFAULT '', "RealisedDt" text NOT NULL DEFAULT '',
  PRIMARY KEY ("OprBrID", "FASTxnID", "TxnInsGrpSlNo"),
  FOREIGN KEY ("OprBrID", "FASTxnID") REFERENCES "INT_tMiscTxnHdr" ON DELETE CASCADE
);
-- Each menu's default first line (FnGetGLHead_BVP).
CREATE TABLE "FAS_tMnuGLHead" (
  "MnuID" text PRIMARY KEY, "TxnType" text NOT NULL, "PrdID" text NOT NULL, "GlHeadID" text NOT NULL,
  "AcctID" text NOT NULL DEFAULT '', "OptiontypeId" text NOT NULL DEFAULT ''
);
-- Products and their type (ledger, sequence prefix).
CREATE TABLE "FAS_tProduct" ("PrdID" text PRIMARY KEY, "PrdType" text NOT NULL);
-- Operations by type: one per product, and the generic one (PrdID '') used as contra.
CREATE TABLE "FAS_tOprtn" ("OprtnId" text PRIMARY KEY, "OprType" text NOT NULL, "PrdID" text NOT NULL DEFAULT '');
-- Options and settlement of each business operation and side.
CREATE TABLE "FAS_tBusnsOprtn" (
  "OprtnId" text NOT NULL, "DrCr" text NOT NULL, "OptnType" text NOT NULL, "OptnName" text NOT NULL,
  "SetlmntId" text NOT NULL, "SetlmntName" text NOT NULL, PRIMARY KEY ("OprtnId", "DrCr")
);
-- Lines of inter-branch transfers, loaded into a new voucher by IBT number.
CREATE TABLE "IBT_tTxnDet" (
  "IBTNo" text NOT NULL, "SlNo" integer NOT NULL, "BrId" text NOT NULL, "PrdId" text NOT NULL,
  "AcctId" text NOT NULL DEFAULT '', "GlHeadId" text NOT NULL, "TxnType" text NOT NULL, "TxnAmt" numeric NOT NULL,
  "TxnCyID" text NOT NULL, "OptnTypeID" text NOT NULL DEFAULT '', "Narration" text NOT NULL DEFAULT '',
  PRIMARY KEY ("IBTNo", "SlNo")
);
