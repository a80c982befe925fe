-- Reference data the screens' jobs need.
INSERT INTO "GEN_tListItem" ("Purpose", "SlNo", "Code", "Description") VALUES
  ('FREQ', 1, 'D', 'Daily'), ('FREQ', 2, 'W', 'Weekly'), ('FREQ', 3, 'M', 'Monthly'),
  ('FREQ', 4, 'Q', 'Quarterly'), ('FREQ', 5, 'H', 'Half-yearly'), ('FREQ', 6, 'Y', 'Yearly'),
  ('TSKTY', 1, 'FAS', 'Financial accounting'), ('TSKTY', 2, 'SAM', 'Savings'),
  ('CY', 1, 'INR', 'Indian Rupee'), ('CY', 2, 'USD', 'US Dollar'),
  ('TXNTYP', 1, 'D', 'Debit'), ('TXNTYP', 2, 'C', 'Credit'),
  ('HDCTG', 1, 'A', 'Assets'), ('HDCTG', 2, 'L', 'Liabilities'), ('HDCTG', 3, 'I', 'Income'), ('HDCTG', 4, 'E', 'Expenditure'),
  ('BSOPR', 1, 'LE', 'Less than or equal'), ('BSOPR', 2, 'GE', 'Greater than or equal'), ('BSOPR', 3, 'EQ', 'Equal'),
  ('ACT', 1, 'Component', 'Component'), ('ACT', 2, 'Stored Procedure', 'Stored procedure');

-- BO entry screen: menu BOENTRY0 needs no approval, BOENTRY one; draft BO1 of a new voucher.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('BOENTRY0', 0), ('BOENTRY', 1);
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "CrtdBy", "CrtdDt", "XmlStr") VALUES
  ('BO1', 'BOENTRY', '0|0|15-Dec-2026', '101', 'U01', '14-Dec-2026', '<NewDataSet><INT_tMiscTxnHdr><FASTxnID>0</FASTxnID><BusnDt>15-Dec-2026</BusnDt><IsRvrsl>N</IsRvrsl></INT_tMiscTxnHdr><SAM_tBOEntity><InsGrpID /><FASTxnID>0</FASTxnID><BusnDt>15-Dec-2026</BusnDt><OppBrId>103</OppBrId><InstrDt>15-Dec-2026</InstrDt></SAM_tBOEntity><INT_tMiscTxnDet><BrId /></INT_tMiscTxnDet><TBLCONTROL><IBTNo>0</IBTNo><TranDet_GrdXml>&lt;NewDataSet&gt;&lt;ITEMDET TxnInsGrpSlNo="" TxnIDHdr="" BrID="101" PrdID="GL01" AcctID="" GLHeadID="501010" TxnType="Debit" DrAmt="500" CrAmt="0" TxnCyID="INR" ValueDt="15-Dec-2026" Narration="BO entry" OptnTypeID="GL" BOID="" GrdRecStatus="NI" /&gt;&lt;ITEMDET TxnInsGrpSlNo="" TxnIDHdr="" BrID="101" PrdID="GL01" AcctID="" GLHeadID="501023" TxnType="Credit" DrAmt="0" CrAmt="500" TxnCyID="INR" ValueDt="15-Dec-2026" Narration="BO entry" OptnTypeID="GL" BOID="" GrdRecStatus="NI" /&gt;&lt;/NewDataSet&gt;</TranDet_GrdXml><TranDet_DelRows /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID /><URL /></TBLCONTROLDEF><TBLOMTASK><TaskName /></TBLOMTASK></NewDataSet>');

-- Branch task parameters: menu BRTSKPRM needs one approval, BRTSKPRM2 two. Task 1 at 21:00 in
-- branch 101 is approved; task 2 there is pending (queue entry BTP1); draft BTP2 holds task 2 at 22:00 in branch 102.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('BRTSKPRM', 1), ('BRTSKPRM2', 2);
INSERT INTO "FAS_tTaskPrmLink" ("TaskID", "BrID", "TskBrLnk_FK", "ExecTime", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit") VALUES
  ('1', '101', 1, '21:00', 'U01', '01-Dec-2026', 'U02', '01-Dec-2026', 'Y', 'N', 'N'),
  ('2', '101', 1, '21:00', 'U01', '14-Dec-2026', '', '', 'N', '', 'Y');
INSERT INTO "FAS_tTaskPrmLinkDtl" VALUES ('1', '101', 1, '21:00', 1, '101'), ('1', '101', 1, '21:00', 2, '#BUSNSDT#'), ('2', '101', 1, '21:00', 1, '#BUSNSDT#');
INSERT INTO "FRW_tUnAuth" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "CrtdBy", "CrtdDt", "XmlStr") VALUES ('BTP1', 'BRTSKPRM', '2|101|1|21:00', '101', 'U01', '14-Dec-2026',
  '<DETAIL><FAS_tTaskPrmLink><TaskID>2</TaskID><BrId>101</BrId><TskBrLnk_FK>1</TskBrLnk_FK><ExecTime>21:00</ExecTime><DBrID /><DTaskID /></FAS_tTaskPrmLink><TBLCONTROL><PrmDet>&lt;ITEMDET PrmSlNo="1" PrmName="BusnsDt" PrmType="Date" PrmValue="#BUSNSDT#" /&gt;</PrmDet><Note /><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></DETAIL>');
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "CrtdBy", "CrtdDt", "XmlStr") VALUES ('BTP2', 'BRTSKPRM', '102|2|1|22:00', '101', 'U01', '14-Dec-2026',
  '<DETAIL><FAS_tTaskPrmLink><TaskID>2</TaskID><BrId>102</BrId><TskBrLnk_FK>1</TskBrLnk_FK><ExecTime>22:00</ExecTime><DBrID /><DTaskID /></FAS_tTaskPrmLink><TBLCONTROL><PrmDet>&lt;ITEMDET PrmSlNo="1" PrmName="BusnsDt" PrmType="Date" PrmValue="#BUSNSDT#" /&gt;</PrmDet><Note /><OprBrID>101</OprBrID></TBLCONTROL><FAS_tTaskPrmEntity><PrmSlNo /></FAS_tTaskPrmEntity><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF></DETAIL>');

-- GL head master: menus with 0, 1 and 2 approval levels; categories; a small
-- approved tree (100000 Assets > 101010; 500000 Liabilities > 501000 > 501010, 501023), each
-- with its product row (PrdID = the head's id, PrdType GL).
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('GLHEAD0', 0), ('GLHEAD', 1), ('GLHEAD2', 2);
INSERT INTO "FAS_tGLCatgMst" VALUES ('A', 'Assets', 'A'), ('L', 'Liabilities', 'L'), ('I', 'Income', 'L'), ('E', 'Expenditure', 'A');
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit") VALUES
  ('100000', 'Assets', 'D', 'A', '100000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('101010', 'Cash in hand', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('500000', 'Liabilities', 'C', 'L', '500000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501000', 'Current liabilities', 'C', 'L', '500000', 'N', 'N', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501010', 'Sundry creditors', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N'),
  ('501023', 'Pay orders', 'C', 'L', '501000', 'Y', 'Y', 'Y', '', 'U01', '01-Dec-2026', 'Auto', '01-Dec-2026', 'Y', 'N', 'N');
INSERT INTO "FAS_tProduct" ("PrdID", "PrdName", "PrdType", "GLHeadId", "HeadType", "HeadCatg", "PostedHead")
  SELECT "GLHeadId", "HeadName", 'GL', "GLHeadId", "HeadType", "HeadCatg", "PostedHead" FROM "FAS_tGLHead";
-- Head 501090 waits for approval (queue entry GLH1); draft GLH2 holds new head 501095.
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "CrtdBy", "CrtdDt", "Approve", "SendToEdit") VALUES
  ('501090', 'Suspense pending', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'U01', '15-Dec-2026', 'N', 'Y');
INSERT INTO "FRW_tUnAuth" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr") VALUES
  ('GLH1', 'GLHEAD', '501090', '101', 'Suspense pending', 'U01', '15-Dec-2026', '<NewDataSet><TBLCONTROL><GLHeadDet_TreeData/><OprBrID>101</OprBrID></TBLCONTROL><FAS_tGLHead><GLHeadId>501090</GLHeadId><HeadName>Suspense pending</HeadName><HeadType>C</HeadType><HeadCatg>L</HeadCatg><TopLvlHeadId>501000</TopLvlHeadId><DTopLvlHeadId/><PostedHead>Y</PostedHead><DirectPosting>Y</DirectPosting><MultiCyId>N</MultiCyId><CyId>INR</CyId><HasLwLvl>N</HasLwLvl></FAS_tGLHead><FAS_tGLCatgMst><CatgId/><CatgName/><BALCATGID/><BALCatgName/></FAS_tGLCatgMst><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/></TBLOMTASK></NewDataSet>');
INSERT INTO "FRW_tDraft" ("HDU_PK_ID", "MnuID", "ScrMVal", "OprBrID", "DispFld", "CrtdBy", "CrtdDt", "XmlStr")
  SELECT 'GLH2', 'GLHEAD', '501095', '101', 'Draft head', 'U01', '15-Dec-2026', replace(replace("XmlStr", '501090', '501095'), 'Suspense pending', 'Draft head') FROM "FRW_tUnAuth" WHERE "HDU_PK_ID" = 'GLH1';

-- Parameters of the voucher list report: D from the voucher filter table, H from the entity
-- variables, V a literal.
INSERT INTO "RPT_tReportParam" VALUES
  ('VchrLst', 1, 'BrID', '', 'evBrId', 'H', ''),
  ('VchrLst', 2, 'VchrType', 'TBLCONTROL', 'VchrType', 'D', ''),
  ('VchrLst', 3, 'OptionType', 'TBLCONTROL', 'OptionType', 'D', ''),
  ('VchrLst', 4, 'VchrDt', 'TBLCONTROL', 'VchrDt', 'D', ''),
  ('VchrLst', 5, 'FromNo', 'TBLCONTROL', 'FromNo', 'D', ''),
  ('VchrLst', 6, 'ToNo', 'TBLCONTROL', 'ToNo', 'D', ''),
  ('VchrLst', 7, 'RptTitle', '', '', 'V', 'Voucher List');

-- Voucher screens: menus without approval (…0), with one and with two approvals; their default
-- lines; products GL01 (type GL) and BRS01 (type BRS); operations; IBT 9001 of two lines.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('MISCTRN0', 0), ('MISCTRN', 1), ('MISCTRN2', 2),
  ('MISCTDS0', 0), ('MISCTDS', 1), ('MISCTDS2', 2);
INSERT INTO "FAS_tMnuGLHead" ("MnuID", "TxnType", "PrdID", "GlHeadID", "OptiontypeId") VALUES
  ('MISCTRN0', 'Debit', 'GL01', '501010', 'GL'), ('MISCTRN', 'Debit', 'GL01', '501010', 'GL'),
  ('MISCTRN2', 'Debit', 'GL01', '501010', 'GL'), ('MISCTDS0', 'Credit', 'GL01', '501023', 'GL'),
  ('MISCTDS', 'Credit', 'GL01', '501023', 'GL');
INSERT INTO "FAS_tProduct" ("PrdID", "PrdType") VALUES ('GL01', 'GL'), ('BRS01', 'BRS');
INSERT INTO "FAS_tOprtn" ("OprtnId", "OprType", "PrdID") VALUES
  ('OP100', 'MISCTRANCR', ''), ('OP101', 'MISCTRANDR', ''), ('OP102', 'TDS Credit', ''),
  ('OP110', 'MISCTRANCR', 'GL01'), ('OP111', 'MISCTRANDR', 'GL01'), ('OP112', 'TDS Credit', 'GL01'),
  ('OP120', 'MISCTRANCR', 'BRS01'), ('OP121', 'MISCTRANDR', 'BRS01'), ('OP122', 'TDS Credit', 'BRS01');
INSERT INTO "FAS_tBusnsOprtn" ("OprtnId", "DrCr", "OptnType", "OptnName", "SetlmntId", "SetlmntName") VALUES
  ('OP110', 'C', 'GL', 'GL head credit', 'TRF', 'Transfer'), ('OP111', 'D', 'GL', 'GL head debit', 'TRF', 'Transfer'),
  ('OP112', 'C', 'GL', 'TDS payable', 'TRF', 'Transfer'), ('OP120', 'C', 'GL', 'Bank credit', 'TRF', 'Transfer'),
  ('OP121', 'D', 'GL', 'Bank debit', 'TRF', 'Transfer'), ('OP122', 'C', 'GL', 'TDS payable', 'TRF', 'Transfer');
INSERT INTO "IBT_tTxnDet" ("IBTNo", "SlNo", "BrId", "PrdId", "GlHeadId", "TxnType", "TxnAmt", "TxnCyID", "OptnTypeID", "Narration") VALUES
  ('9001', 1, '101', 'GL01', '501010', 'D', 250, 'INR', 'GL', 'IBT 9001 from 102'),
  ('9001', 2, '101', 'GL01', '501023', 'C', 250, 'INR', 'GL', 'IBT 9001 from 102');

-- Ready-for-EOD: branch 101 has nothing open on 15-Dec-2026; 102 has an open cashier and two
-- accounts with a negative balance.
INSERT INTO "GEN_tBranch" ("BrID", "BrName") VALUES ('101', 'Head office'), ('102', 'City branch');
INSERT INTO "SAM_tAcctMst" ("BrID", "AcctID", "ClrBal") VALUES ('101', '101SB001', 500), ('102', '102SB001', -20), ('102', '102SB002', -5);
INSERT INTO "CSH_tCashier" ("BrID", "BusnsDt", "CashierID", "Closed") VALUES ('101', '15-Dec-2026', 'C1', 'Y'), ('102', '15-Dec-2026', 'C1', 'N');

-- Service-tax vouchers: one menu per screen (one approval); payments credit the bank (BRS01,
-- 101020) or, for CPV, cash (GL01, 101010); heads for service tax input and TDS payable; the
-- terms of three parties under 501010 (ACC001: ST 15% and TDS 2%; ACC002: TDS only;
-- ACC003: ST 12% on 40%, TDS 10% under its limit) and their payments so far.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('STTXN', 1), ('STTXNCPV', 1), ('STTXNSO', 1);
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "Approve", "Reject", "SendToEdit") VALUES
  ('101020', 'Bank current account', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N'),
  ('101030', 'Service tax input', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N'),
  ('501030', 'TDS payable', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N');
INSERT INTO "FAS_tMnuGLHead" ("MnuID", "TxnType", "PrdID", "GlHeadID", "AcctID", "OptiontypeId") VALUES
  ('STTXN', 'Credit', 'BRS01', '101020', '', 'GL'), ('STTXNCPV', 'Credit', 'GL01', '101010', '', 'GL'),
  ('STTXNSO', 'Credit', 'BRS01', '101020', '', 'GL');
INSERT INTO "FAS_tSTTerms" VALUES
  ('501010', 'ACC001', 'GL01', 'Y', 'AAACV1234FST001', 15, 100, '101030', 'Y', 'AAACV1234F', 2, 30000, '501030'),
  ('501010', 'ACC002', 'GL01', 'N', '', 0, 100, '', 'Y', 'AAFCB5678K', 2, 30000, '501030'),
  ('501010', 'ACC003', 'GL01', 'Y', 'AABCT9012MST001', 12, 40, '101030', 'Y', 'AABCT9012M', 10, 30000, '501030');
INSERT INTO "FAS_tSTCumPmt" VALUES ('ACC001', 50000), ('ACC002', 40000), ('ACC003', 5000);

-- Task-branch link: menu TSKBRLNK needs one approval, TSKBRLNK0 none.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('TSKBRLNK', 1), ('TSKBRLNK0', 0);

-- Task entity: menus with 0, 1 and 2 approval levels; tasks 1 and 2 approved, task 3 pending
-- (queue entry TE1), a draft of a new task (TE2); the TSK sequence past them.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('TSKENT0', 0), ('TSKENT', 1), ('TSKENT2', 2);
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
INSERT INTO "FRW_tSeq" ("Purpose", "LastValue") VALUES ('TSK', 3);

-- Voucher variants: one menu each (one approval) and its default first line. Payments default
-- to a credit of the bank or cash head, receipts to a debit; BPVRO and BRVRO take their GL head
-- from the screen (501023 and 501010, set by FnInitPage).
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('MTBPV', 1), ('MTBPVRO', 1), ('MTBPVSO', 1),
  ('MTBRV', 1), ('MTBRVRO', 1), ('MTBRVSO', 1), ('MTBRVBLK', 1), ('MTCPV', 1), ('MTCPVSO', 1),
  ('MTCRV', 1), ('MTCRVSO', 1), ('MTCRVBLK', 1), ('MTSO', 1), ('MTBULK', 1);
INSERT INTO "FAS_tMnuGLHead" ("MnuID", "TxnType", "PrdID", "GlHeadID", "AcctID", "OptiontypeId") VALUES
  ('MTBPV', 'Credit', 'GL01', '101020', '', 'GL'), ('MTBPVRO', 'Credit', 'GL01', '501023', '', 'GL'),
  ('MTBPVSO', 'Credit', 'GL01', '101020', '', 'GL'), ('MTBRV', 'Debit', 'GL01', '101020', '', 'GL'),
  ('MTBRVRO', 'Debit', 'GL01', '501010', '', 'GL'), ('MTBRVSO', 'Debit', 'GL01', '101020', '', 'GL'),
  ('MTBRVBLK', 'Debit', 'GL01', '101020', '', 'GL'), ('MTCPV', 'Credit', 'GL01', '101010', '', 'GL'),
  ('MTCPVSO', 'Credit', 'GL01', '101010', '', 'GL'), ('MTCRV', 'Debit', 'GL01', '101010', '', 'GL'),
  ('MTCRVSO', 'Debit', 'GL01', '101010', '', 'GL'), ('MTCRVBLK', 'Debit', 'GL01', '101010', '', 'GL'),
  ('MTSO', 'Debit', 'GL01', '501010', '', 'GL'), ('MTBULK', 'Debit', 'GL01', '501010', '', 'GL');
