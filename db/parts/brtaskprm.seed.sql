-- Branch task parameters: menu BRTSKPRM needs one approval, BRTSKPRM2 two. Task 1 at 21:00 in
-- branch 101 is approved; task 2 there is pending (queue entry BTP1); draft BTP2 holds task 2 at 22:00 in branch 102.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('BRTSKPRM', 1), ('BRTSKPRM2', 2) ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tTaskPrmLink" ("TaskID", "BrID", "TskBrLnk_FK", "ExecTime", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit") VALUES
  ('1', '101', 1, '21:00', 'U01', '01-Dec-2026', 'U02', '01-Dec-2026', 'Y', 'N', 'N'),
  ('2', '101', 1, '21:00', 'U01', '14-Dec-2026', '', '', 'N', '', 'Y');
INSERT INTO "FAS_tTaskPrmLinkDtl" VALUES ('1', '101', 1, '21:00', 1, '101'), ('1', '101', 1, '21:00', 2, '#BUSNSDT#'), ('2', '101', 1, '21:00', 1, '#BUSNSDT#');
INSERT INTO "FRW_tUnAuth" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "CrtdBy", "CrtdDt", "XmlStr") VALUES ('BTP1', 'BRTSKPRM', '2|101|1|21:00', '101', 'U01', '14-Dec-2026',
  '<DETAIL><FAS_tTaskPrmLink><TaskID>2</TaskID><BrId>101</BrId><TskBrLnk_FK>1</TskBrLnk_FK><ExecTime>21:00</ExecTime><DBrID /><DTaskID /></FAS_tTaskPrmLink><TBLCONTROL><PrmDet>&lt;ITEMDET PrmSlNo="1" PrmName="BusnsDt" PrmType="Date" PrmValue="#BUSNSDT#" /&gt;</PrmDet><Note /><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></DETAIL>');
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "CrtdBy", "CrtdDt", "XmlStr") VALUES ('BTP2', 'BRTSKPRM', '102|2|1|22:00', '101', 'U01', '14-Dec-2026',
  '<DETAIL><FAS_tTaskPrmLink><TaskID>2</TaskID><BrId>102</BrId><TskBrLnk_FK>1</TskBrLnk_FK><ExecTime>22:00</ExecTime><DBrID /><DTaskID /></FAS_tTaskPrmLink><TBLCONTROL><PrmDet>&lt;ITEMDET PrmSlNo="1" PrmName="BusnsDt" PrmType="Date" PrmValue="#BUSNSDT#" /&gt;</PrmDet><Note /><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></DETAIL>');
