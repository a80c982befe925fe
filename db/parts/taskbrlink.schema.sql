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
