-- GL head master: menus with 0, 1 and 2 approval levels; categories, currencies; a small
-- approved tree (100000 Assets > 101010; 500000 Liabilities > 501000 > 501010, 501023), each
-- with its product row (PrdID = the head's id, PrdType GL).
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('GLHEAD0', 0), ('GLHEAD', 1), ('GLHEAD2', 2) ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tGLCatgMst" VALUES ('A', 'Assets', 'A'), ('L', 'Liabilities', 'L'), ('I', 'Income', 'L'), ('E', 'Expenditure', 'A');
INSERT INTO "GEN_tCurrency" VALUES ('INR', 'Indian Rupee'), ('USD', 'US Dollar');
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit") VALUES
  ('100000', 'Assets', 'D', 'A', '100000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('101010', 'Cash in hand', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('500000', 'Liabilities', 'C', 'L', '500000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501000', 'Current liabilities', 'C', 'L', '500000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501010', 'Sundry creditors', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501023', 'Pay orders', 'C', 'L', '501000', 'Y', 'Y', 'Y', '', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N');
ALTER TABLE "FAS_tProduct" ADD COLUMN IF NOT EXISTS "PrdName" text NOT NULL DEFAULT '', ADD COLUMN IF NOT EXISTS "GLHeadId" text NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS "HeadType" text NOT NULL DEFAULT '', ADD COLUMN IF NOT EXISTS "HeadCatg" text NOT NULL DEFAULT '', ADD COLUMN IF NOT EXISTS "PostedHead" text NOT NULL DEFAULT '';
INSERT INTO "FAS_tProduct" ("PrdID", "PrdName", "PrdType", "GLHeadId", "HeadType", "HeadCatg", "PostedHead")
  SELECT "GLHeadId", "HeadName", 'GL', "GLHeadId", "HeadType", "HeadCatg", "PostedHead" FROM "FAS_tGLHead";
-- Head 501090 waits for approval (queue entry GLH1); draft GLH2 holds new head 501095.
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "CrtdBy", "CrtdDt", "Approve", "SendToEdit") VALUES
  ('501090', 'Suspense pending', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'U01', '15-Dec-2026', 'N', 'Y');
INSERT INTO "FRW_tUnAuth" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr") VALUES
  ('GLH1', 'GLHEAD', '501090', '101', 'Suspense pending', 'U01', '15-Dec-2026', '<NewDataSet><TBLCONTROL><GLHeadDet_TreeData/><OprBrID>101</OprBrID></TBLCONTROL><FAS_tGLHead><GLHeadId>501090</GLHeadId><HeadName>Suspense pending</HeadName><HeadType>C</HeadType><HeadCatg>L</HeadCatg><TopLvlHeadId>501000</TopLvlHeadId><DTopLvlHeadId/><PostedHead>Y</PostedHead><DirectPosting>Y</DirectPosting><MultiCyId>N</MultiCyId><CyId>INR</CyId><HasLwLvl>N</HasLwLvl></FAS_tGLHead><FAS_tGLCatgMst><CatgId/><CatgName/><BALCATGID/><BALCatgName/></FAS_tGLCatgMst><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/></TBLOMTASK></NewDataSet>');
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr")
  SELECT 'GLH2', 'GLHEAD', '501095', '101', 'Draft head', 'U01', '15-Dec-2026', replace(replace("XmlStr", '501090', '501095'), 'Suspense pending', 'Draft head') FROM "FRW_tUnAuth" WHERE "HDU_PK_ID" = 'GLH1';
