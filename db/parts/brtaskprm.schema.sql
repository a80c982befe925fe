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
