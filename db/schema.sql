-- Tables of the financial accounting module. Names are quoted as the code spells them, so
-- result sets come back with the code's case. Dates travel as the screens' strings.

-- List items of the drop-downs, one list per purpose.
CREATE TABLE "GEN_tListItem" (
  "Purpose" text NOT NULL,
  "SlNo" integer NOT NULL,
  "Code" text NOT NULL,
  "Description" text NOT NULL,
  PRIMARY KEY ("Purpose", "Code")
);

-- Framework: menus and the number of approvals each needs (0: none).
CREATE TABLE "FRW_tMenu" (
  "MnuID" text PRIMARY KEY,
  "ApprvLvl" integer NOT NULL DEFAULT 1
);

-- Framework: the maker-checker queue of pending entries.
CREATE SEQUENCE "FRW_sHDU";
CREATE TABLE "FRW_tUnAuth" (
  "XmlStr" text NOT NULL,
  "HDU_PK_ID" text PRIMARY KEY DEFAULT nextval('"FRW_sHDU"')::text,
  "MnuID" text NOT NULL,
  "ScrMVal" text NOT NULL,
  "OprBrID" text NOT NULL DEFAULT '',
  "DispFld" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '',
  "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '',
  "LstModDt" text NOT NULL DEFAULT '',
  "ApprvdBy" text NOT NULL DEFAULT ''
);

-- Framework: the entries taken out of the queue by their approval or rejection.
CREATE TABLE "FRW_tUnAuthHist" (LIKE "FRW_tUnAuth");

-- Framework: drafts.
CREATE TABLE "FRW_tDraft" (
  "XmlStr" text NOT NULL,
  "HDU_PK_ID" text PRIMARY KEY DEFAULT nextval('"FRW_sHDU"')::text,
  "MnuID" text NOT NULL,
  "ScrMVal" text NOT NULL DEFAULT '',
  "OprBrID" text NOT NULL DEFAULT '',
  "DispFld" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '',
  "CrtdDt" text NOT NULL DEFAULT ''
);

-- Framework: sequences per purpose, shared by all branches.
CREATE TABLE "FRW_tSeq" (
  "Purpose" text PRIMARY KEY,
  "LastValue" bigint NOT NULL
);

-- Ready-for-EOD screen (OM_ReadyForEOD): what each EOD check reads, one table per module, and
-- the branch EOD status it writes.
CREATE TABLE "GEN_tBranch" ("BrID" text PRIMARY KEY, "BrName" text NOT NULL DEFAULT '');
-- Instrument ledger that the voucher screens' ledger posting writes (header and detail rows; the
-- detail rows carry their header's branch), with the variants' cheque and instrument fields.
CREATE TABLE "INT_tInstLdgrHdr" ("BrID" text NOT NULL DEFAULT '', "PrdID" text NOT NULL DEFAULT '', "AcctID" text NOT NULL DEFAULT '', "OprBrID" text NOT NULL DEFAULT '', "TxnID" text NOT NULL DEFAULT '', "FASTxnID" text NOT NULL DEFAULT '', "GrdRecStatus" text NOT NULL DEFAULT '', "InsGrpID" text NOT NULL DEFAULT '', "JVNo" text NOT NULL DEFAULT '', "OprType" text NOT NULL DEFAULT '', "OprID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '', "CrtdBy" text NOT NULL DEFAULT '', "CyFK" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '', "LstModBy" text NOT NULL DEFAULT '', "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '', "Approve" text NOT NULL DEFAULT '', "Reject" text NOT NULL DEFAULT '', "SendToEdit" text NOT NULL DEFAULT '', "HdrUnqID" text NOT NULL DEFAULT '', "MnLdgrInsGrpID" text NOT NULL DEFAULT '', "MnLdgrInsGrpSlNo" text NOT NULL DEFAULT '', "FrmIDH" text NOT NULL DEFAULT '', "Ldgr" text NOT NULL DEFAULT '', "TxnSrc" text NOT NULL DEFAULT '', "RVersion" text NOT NULL DEFAULT '', "SunRevBrId" text NOT NULL DEFAULT '', "SunRevBusnsDt" text NOT NULL DEFAULT '', "SunRevTxnId" text NOT NULL DEFAULT '', "SunReversed" text NOT NULL DEFAULT '', "IsRvrsl" text NOT NULL DEFAULT '', "TTNDAcctlsas" text NOT NULL DEFAULT '',
  "TXTtrBrID" text, "TXTTrnACNo" text, "TXTCHQSlNo" text, "TXTCHQNo" text, "TTDCHQDt" text, "TXTInFavour" text);
CREATE TABLE "INT_tInstLdgrDet" ("TxnIDSubSlNo" text NOT NULL DEFAULT '', "OptnType" text NOT NULL DEFAULT '', "OptnTypeID" text NOT NULL DEFAULT '', "OptnName" text NOT NULL DEFAULT '', "OptnID" text NOT NULL DEFAULT '', "SetlmntID" text NOT NULL DEFAULT '', "SetlmntOptnName" text NOT NULL DEFAULT '', "Amount" numeric, "TxnID" text NOT NULL DEFAULT '', "FASTxnID" text NOT NULL DEFAULT '', "GrdRecStatus" text NOT NULL DEFAULT '', "TokenNo" integer, "ContraOprtnID" text NOT NULL DEFAULT '', "TxnBrID" text NOT NULL DEFAULT '', "TxnPrdID" text NOT NULL DEFAULT '', "TxnACNo" text NOT NULL DEFAULT '', "TxnJVNo" text NOT NULL DEFAULT '', "TxnChqNo" text NOT NULL DEFAULT '', "TxnChqDt" text NOT NULL DEFAULT '', "TxnDraweeBnk" text NOT NULL DEFAULT '', "TxnDraweeBrn" text NOT NULL DEFAULT '', "TxnInFavourof" text NOT NULL DEFAULT '', "ValueDt" text NOT NULL DEFAULT '', "AvailDt" text NOT NULL DEFAULT '', "Narration" text NOT NULL DEFAULT '', "Realised" text NOT NULL DEFAULT '', "RealisedDt" text NOT NULL DEFAULT '', "HdrUnqID" text NOT NULL DEFAULT '', "InsGrpSlNo" text NOT NULL DEFAULT '', "MnLdgrInsGrpID" text NOT NULL DEFAULT '', "MnLdgrInsGrpSlNo" text NOT NULL DEFAULT '', "Ldgr" text NOT NULL DEFAULT '', "TxnType" text NOT NULL DEFAULT '', "BRDID" text NOT NULL DEFAULT '', "OprBrID" text NOT NULL DEFAULT '',
  "TXTtrBrID" text, "TXTTrnACNo" text, "TXTCHQSlNo" text, "TXTCHQNo" text, "TTDCHQDt" text, "TXTInFavour" text, "InstrTyp" text, "TXTMICRNO" text);
CREATE TABLE "SAM_tAcctMst" ("BrID" text NOT NULL DEFAULT '', "AcctID" text PRIMARY KEY, "ClrBal" numeric NOT NULL DEFAULT 0);
CREATE TABLE "CSH_tCashier" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "CashierID" text NOT NULL DEFAULT '', "Closed" text NOT NULL DEFAULT '');
CREATE TABLE "CSH_tVault" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "Closed" text NOT NULL DEFAULT '');
CREATE TABLE "SAM_tPayOrder" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "PONo" text NOT NULL DEFAULT '', "Approve" text NOT NULL DEFAULT '');
CREATE TABLE "SAM_tChqBkReq" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "ReqID" text NOT NULL DEFAULT '', "Printed" text NOT NULL DEFAULT '');
CREATE TABLE "SAM_tRemittance" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "RemID" text NOT NULL DEFAULT '', "Approve" text NOT NULL DEFAULT '');
CREATE TABLE "SAM_tInwClg" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "InstNo" text NOT NULL DEFAULT '', "Realised" text NOT NULL DEFAULT '');
CREATE TABLE "DEP_tTxn" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "TxnID" text NOT NULL DEFAULT '', "Posted" text NOT NULL DEFAULT '');
CREATE TABLE "SAM_tSundry" ("BrID" text NOT NULL DEFAULT '', "SunID" text NOT NULL DEFAULT '', "Amount" numeric NOT NULL DEFAULT 0);
CREATE TABLE "IBT_tTxn" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "TxnID" text NOT NULL DEFAULT '', "Approve" text NOT NULL DEFAULT '');
CREATE TABLE "FAM_tAssetDepr" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "AssetID" text NOT NULL DEFAULT '', "Posted" text NOT NULL DEFAULT '');
CREATE TABLE "IWOW_tClgInst" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "InstNo" text NOT NULL DEFAULT '', "Cleared" text NOT NULL DEFAULT '');
CREATE TABLE "REM_tGLBal" ("BrID" text NOT NULL DEFAULT '', "BusnsDt" text NOT NULL DEFAULT '', "GLHeadID" text NOT NULL DEFAULT '', "HeadName" text NOT NULL DEFAULT '', "GLBal" numeric NOT NULL DEFAULT 0, "SubBal" numeric NOT NULL DEFAULT 0);
CREATE TABLE "FAS_tBrEODStatus" ("BrID" text, "BusnsDt" text, "Freq" text, "EODReady" text NOT NULL DEFAULT '', "UpdBy" text NOT NULL DEFAULT '', "UpdDt" text NOT NULL DEFAULT '', PRIMARY KEY ("BrID", "BusnsDt", "Freq"));

-- Task entity screen (OM_TaskEntity): the task definitions and each task's parameter template.
CREATE TABLE "FAS_tTaskEntity" (
  "TaskID" text PRIMARY KEY,
  "TaskName" text NOT NULL DEFAULT '',
  "TaskType" text NOT NULL DEFAULT '',
  "Purpose" text NOT NULL DEFAULT '',
  "TaskObject" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT '', "Reject" text NOT NULL DEFAULT '', "SendToEdit" text NOT NULL DEFAULT ''
);
CREATE TABLE "FAS_tTaskPrmEntity" (
  "TaskID" text NOT NULL REFERENCES "FAS_tTaskEntity" ON DELETE CASCADE,
  "PrmSlNo" integer NOT NULL,
  "PrmName" text NOT NULL DEFAULT '',
  "PrmType" text NOT NULL DEFAULT '',
  PRIMARY KEY ("TaskID", "PrmSlNo")
);

-- Task-branch link screen (OM_TaskBrLink): a branch's execution time and the tasks it runs,
-- one schedule row per task (paired by SlNo with the grid row; SchdTime is its "ExecTime").
CREATE TABLE "FAS_tTaskBrLink" (
  "BrID" text NOT NULL, "ExecTime" text NOT NULL,
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT '', "Reject" text NOT NULL DEFAULT '', "SendToEdit" text NOT NULL DEFAULT '',
  PRIMARY KEY ("BrID", "ExecTime")
);
CREATE TABLE "FAS_tTaskBrLinkDtl" (
  "BrID" text NOT NULL, "ExecTime" text NOT NULL, "SlNo" integer NOT NULL,
  "TaskID" text NOT NULL DEFAULT '',
  "ExecWhen" text NOT NULL DEFAULT '', "ExecEvery" text NOT NULL DEFAULT '',
  "ExecOn" text NOT NULL DEFAULT '', "SchdTime" text NOT NULL DEFAULT '',
  PRIMARY KEY ("BrID", "ExecTime", "SlNo")
);

-- Branch task parameter screen (OM_BrTaskPrmLink): a task linked to a branch and execution time,
-- and the value of each of the task's parameters (FAS_tTaskPrmEntity.PrmSlNo) for that link.
CREATE TABLE "FAS_tTaskPrmLink" (
  "TaskID" text NOT NULL, "BrID" text NOT NULL, "TskBrLnk_FK" integer NOT NULL DEFAULT 1, "ExecTime" text NOT NULL,
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT '', "Reject" text NOT NULL DEFAULT '', "SendToEdit" text NOT NULL DEFAULT '',
  PRIMARY KEY ("TaskID", "BrID", "TskBrLnk_FK", "ExecTime")
);
CREATE TABLE "FAS_tTaskPrmLinkDtl" (
  "TaskID" text NOT NULL, "BrID" text NOT NULL, "TskBrLnk_FK" integer NOT NULL, "ExecTime" text NOT NULL,
  "PrmSlNo" integer NOT NULL, "PrmValue" text NOT NULL DEFAULT '',
  PRIMARY KEY ("TaskID", "BrID", "TskBrLnk_FK", "ExecTime", "PrmSlNo"),
  FOREIGN KEY ("TaskID", "BrID", "TskBrLnk_FK", "ExecTime") REFERENCES "FAS_tTaskPrmLink" ON DELETE CASCADE
);

-- Voucher screens (OM_MiscTrans, OM_MiscTransTDS and the variants): the voucher header and its
-- lines, keyed by branch and FASTxnID (the IGRP number), and the reference data they read. The
-- header holds the bank variants' cheque and payee fields (TXT...) and the service-tax vouchers'
-- party, tax and TDS fields; a line holds the bulk forms' EMI flag.
CREATE TABLE "INT_tMiscTxnHdr" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "InsGrpID" text NOT NULL DEFAULT '',
  "IBTNo" text NOT NULL DEFAULT '0', "BusnDt" text NOT NULL DEFAULT '', "IsRvrsl" text NOT NULL DEFAULT '',
  "JVNo" text NOT NULL DEFAULT '', "TxnID" text NOT NULL DEFAULT '', "MnuID" text NOT NULL DEFAULT '',
  "Attach" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT 'N', "Reject" text NOT NULL DEFAULT 'N', "SendToEdit" text NOT NULL DEFAULT 'Y',
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '', "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "ApprvdBy" text NOT NULL DEFAULT '', "ApprvdDt" text NOT NULL DEFAULT '', "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  "TXTtrBrID" text, "TXTTrnACNo" text, "TXTCHQSlNo" text, "TXTCHQNo" text, "TTDCHQDt" text, "TXTInFavour" text,
  "cashamt" text, "BrID1" text, "PrdID1" text, "AcctID1" text, "GLHeadID1" text, "DBrID1" text, "DPrdID1" text, "DAcctID1" text, "DGLHeadID1" text,
  "STApp" text, "STRegNo" text, "STPercent" text, "STAmt" text, "STEligiblePercentage" text, "STGrossAmt" text,
  "TDSApp" text, "TDSPanNo" text, "TDSPercent" text, "TDSAmt" text, "Narration1" text, "TLimit" text, "TCumAmt" text, "GST" text,
  PRIMARY KEY ("OprBrID", "FASTxnID")
);
CREATE TABLE "INT_tMiscTxnDet" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "TxnInsGrpSlNo" text NOT NULL, "TxnID" text NOT NULL DEFAULT '',
  "BrId" text NOT NULL DEFAULT '', "PrdId" text NOT NULL DEFAULT '', "AcctId" text NOT NULL DEFAULT '', "GlHeadId" text NOT NULL DEFAULT '',
  "OprType" text NOT NULL DEFAULT '', "OprID" text NOT NULL DEFAULT '', "OptnType" text NOT NULL DEFAULT '',
  "OptnTypeID" text NOT NULL DEFAULT '', "OptnID" text NOT NULL DEFAULT '', "TxnType" text NOT NULL DEFAULT '',
  "TxnAmt" numeric NOT NULL, "TxnCyID" text NOT NULL DEFAULT '', "ValueDt" text NOT NULL DEFAULT '',
  "AvailDt" text NOT NULL DEFAULT '', "ProcessingDt" text NOT NULL DEFAULT '', "Narration" text NOT NULL DEFAULT '',
  "Realised" text NOT NULL DEFAULT '', "RealisedDt" text NOT NULL DEFAULT '', "EMICHG" text,
  PRIMARY KEY ("OprBrID", "FASTxnID", "TxnInsGrpSlNo"),
  FOREIGN KEY ("OprBrID", "FASTxnID") REFERENCES "INT_tMiscTxnHdr" ON DELETE CASCADE
);
-- Each menu's default first line (FnGetGLHead_BVP).
CREATE TABLE "FAS_tMnuGLHead" (
  "MnuID" text PRIMARY KEY, "TxnType" text NOT NULL, "PrdID" text NOT NULL, "GlHeadID" text NOT NULL,
  "AcctID" text NOT NULL DEFAULT '', "OptiontypeId" text NOT NULL DEFAULT ''
);
-- Products and their type (ledger, sequence prefix).
CREATE TABLE "FAS_tProduct" ("PrdID" text PRIMARY KEY, "PrdType" text NOT NULL, "PrdName" text NOT NULL DEFAULT '', "GLHeadId" text NOT NULL DEFAULT '',
  "HeadType" text NOT NULL DEFAULT '', "HeadCatg" text NOT NULL DEFAULT '', "PostedHead" text NOT NULL DEFAULT '');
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

-- GL head master (OM_GLHeadCode): the tree of heads (a top-level head is its own
-- TopLvlHeadId) and their categories. The product row each approved head gets
-- goes into FAS_tProduct.
CREATE TABLE "FAS_tGLHead" (
  "GLHeadId" text PRIMARY KEY,
  "HeadName" text NOT NULL DEFAULT '', "HeadType" text NOT NULL DEFAULT '',
  "HeadCatg" text NOT NULL DEFAULT '', "TopLvlHeadId" text NOT NULL DEFAULT '',
  "PostedHead" text NOT NULL DEFAULT '', "DirectPosting" text NOT NULL DEFAULT '',
  "MultiCyId" text NOT NULL DEFAULT '', "CyId" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '', "LstModDt" text NOT NULL DEFAULT '',
  "LstApprvdBy" text NOT NULL DEFAULT '', "LstApprvdDt" text NOT NULL DEFAULT '',
  "Approve" text NOT NULL DEFAULT '', "Reject" text NOT NULL DEFAULT '', "SendToEdit" text NOT NULL DEFAULT ''
);
CREATE TABLE "FAS_tGLCatgMst" ("CatgId" text PRIMARY KEY, "CatgName" text NOT NULL DEFAULT '', "BALCATGID" text NOT NULL DEFAULT '');

-- Ledger posting (clsInstLdgrPosting): the FAS voucher of an approved voucher, its FASDet row
-- and its TransactionDetails lines.
CREATE TABLE "FAS_tDayTransHdr" ("BrID" text, "FASTxnID" text, "BusnDt" text NOT NULL DEFAULT '', "CrtdBy" text NOT NULL DEFAULT '', "CrtdDt" text NOT NULL DEFAULT '', PRIMARY KEY ("BrID", "FASTxnID"));
CREATE TABLE "FAS_tDayTrans" ("OprtngBrID" text, "FASTxnID" text, "SlNo" integer, "VchType" text NOT NULL DEFAULT '', "VchNo" text NOT NULL DEFAULT '', "PrdID" text NOT NULL DEFAULT '', "GLHeadID" text NOT NULL DEFAULT '', "AcctID" text NOT NULL DEFAULT '', "AcctBrID" text NOT NULL DEFAULT '', "ValDt" text NOT NULL DEFAULT '', "AvalDt" text NOT NULL DEFAULT '', "TxnType" text NOT NULL DEFAULT '', "DrAmt" text NOT NULL DEFAULT '', "CrAmt" text NOT NULL DEFAULT '', "CyID" text NOT NULL DEFAULT '', "Narration" text NOT NULL DEFAULT '', "InitFrom" text NOT NULL DEFAULT '', "IsRvrsl" text NOT NULL DEFAULT '', PRIMARY KEY ("OprtngBrID", "FASTxnID", "SlNo"));
-- Report parameters (DAL_Report.FnGetParamByOrder), in order per report.
CREATE TABLE "RPT_tReportParam" ("ReportName" text, "ParamOrder" integer, "ParameterName" text NOT NULL, "ParamTblName" text NOT NULL DEFAULT '', "ParameterField" text NOT NULL DEFAULT '', "ParamSection" text NOT NULL, "ParamValue" text NOT NULL DEFAULT '', PRIMARY KEY ("ReportName", "ParamOrder"));

-- BO entry screen (OM_BOEntry): the BO entity of a voucher, its opposite branch and instrument
-- date, stored with the voucher (INT_tMiscTxnHdr) under its branch and number.
CREATE TABLE "SAM_tBOEntity" (
  "OprBrID" text NOT NULL, "FASTxnID" text NOT NULL, "InsGrpID" text NOT NULL DEFAULT '',
  "BusnDt" text NOT NULL DEFAULT '', "OppBrId" text NOT NULL DEFAULT '', "InstrDt" text NOT NULL DEFAULT '',
  PRIMARY KEY ("OprBrID", "FASTxnID"),
  FOREIGN KEY ("OprBrID", "FASTxnID") REFERENCES "INT_tMiscTxnHdr" ON DELETE CASCADE
);

-- Service-tax vouchers (OM_ServiceTaxTxn, _CPV, _SO): the tax terms of each GL head and party
-- account, and each account's payments so far this year (TCumAmt).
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
