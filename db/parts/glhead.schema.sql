-- GL head master (OM_GLHeadCode): the tree of heads (a top-level head is its own
-- TopLvlHeadId), their categories and currencies. The product row each approved head gets
-- goes into misctrans's FAS_tProduct (columns added in glhead.seed.sql, which loads after it).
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
CREATE TABLE "GEN_tCurrency" ("CyId" text PRIMARY KEY, "CyName" text NOT NULL DEFAULT '');
