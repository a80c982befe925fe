-- Task entity: menus with 0, 1 and 2 approval levels; tasks 1 and 2 approved, task 3 pending
-- (queue entry TE1), a draft of a new task (TE2); the TSK sequence past them.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('TSKENT0', 0), ('TSKENT', 1), ('TSKENT2', 2) ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tTaskEntity" ("TaskID", "TaskName", "TaskType", "Purpose", "TaskObject", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit") VALUES
  ('1', 'Interest accrual', 'Stored Procedure', 'Daily interest accrual', 'FAS_pIntAccrual', 'U01', '01-Dec-2026', 'U02', '01-Dec-2026', 'Y', 'N', 'N'),
  ('2', 'GL balancing', 'Component', 'GL balance check', 'FAS.GLBalance', 'U01', '01-Dec-2026', 'U02', '01-Dec-2026', 'Y', 'N', 'N'),
  ('3', 'Loan interest', 'Stored Procedure', 'Loan interest demand', 'FAS_pLoanInt', 'U01', '14-Dec-2026', '', '', 'N', '', 'Y');
INSERT INTO "FAS_tTaskPrmEntity" ("TaskID", "PrmSlNo", "PrmName", "PrmType") VALUES
  ('1', 1, 'BrID', 'Text'), ('1', 2, 'BusnsDt', 'Date'), ('2', 1, 'BusnsDt', 'Date'), ('3', 1, 'BusnsDt', 'Date');
INSERT INTO "FRW_tUnAuth" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr") VALUES
  ('TE1', 'TSKENT', '3', '101', 'Loan interest', 'U01', '14-Dec-2026', '<NewDataSet><FAS_tTaskEntity><TaskID>3</TaskID><TaskName>Loan interest</TaskName><TaskType>Stored Procedure</TaskType><Purpose>Loan interest demand</Purpose><TaskObject>FAS_pLoanInt</TaskObject></FAS_tTaskEntity><TBLCONTROL><PrmDet>&lt;NewDataSet&gt;&lt;ITEMDET PrmSlNo="1" PrmName="BusnsDt" PrmType="Date" /&gt;&lt;/NewDataSet&gt;</PrmDet><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /><PrmName /><PrmType /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></NewDataSet>');
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr") VALUES
  ('TE2', 'TSKENT', '4', '101', 'Deposit maturity', 'U01', '14-Dec-2026', '<NewDataSet><FAS_tTaskEntity><TaskID>4</TaskID><TaskName>Deposit maturity</TaskName><TaskType>Component</TaskType><Purpose>Mature term deposits</Purpose><TaskObject>FAS.DepMaturity</TaskObject></FAS_tTaskEntity><TBLCONTROL><PrmDet>&lt;NewDataSet&gt;&lt;ITEMDET PrmSlNo="1" PrmName="BrID" PrmType="Text" /&gt;&lt;/NewDataSet&gt;</PrmDet><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /><PrmName /><PrmType /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></NewDataSet>');
INSERT INTO "FRW_tSeq" ("Purpose", "BrID", "LastValue") VALUES ('TSK', '101', 3) ON CONFLICT DO NOTHING;
