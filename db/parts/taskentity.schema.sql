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
