-- Voucher screens: menus without approval (…0), with one and with two approvals; their default
-- lines; products GL01 (type GL) and BRS01 (type BRS); operations; IBT 9001 of two lines.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('MISCTRN0', 0), ('MISCTRN', 1), ('MISCTRN2', 2),
  ('MISCTDS0', 0), ('MISCTDS', 1), ('MISCTDS2', 2) ON CONFLICT DO NOTHING;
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
