-- Service-tax vouchers: one menu per screen (one approval); payments credit the bank (BRS01,
-- 101020) or, for CPV, cash (GL01, 101010); heads for service tax input and TDS payable; the
-- terms of three parties under 501010 (ACC001: ST 15% and TDS 2%; ACC002: TDS only;
-- ACC003: ST 12% on 40%, TDS 10% under its limit) and their payments so far.
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('STTXN', 1), ('STTXNCPV', 1), ('STTXNSO', 1) ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "Approve", "Reject", "SendToEdit") VALUES
  ('101020', 'Bank current account', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N'),
  ('101030', 'Service tax input', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N'),
  ('501030', 'TDS payable', 'C', 'L', '501000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N') ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tMnuGLHead" ("MnuID", "TxnType", "PrdID", "GlHeadID", "AcctID", "OptiontypeId") VALUES
  ('STTXN', 'Credit', 'BRS01', '101020', '', 'GL'), ('STTXNCPV', 'Credit', 'GL01', '101010', '', 'GL'),
  ('STTXNSO', 'Credit', 'BRS01', '101020', '', 'GL');
INSERT INTO "FAS_tSTTerms" VALUES
  ('501010', 'ACC001', 'GL01', 'Y', 'AAACV1234FST001', 15, 100, '101030', 'Y', 'AAACV1234F', 2, 30000, '501030'),
  ('501010', 'ACC002', 'GL01', 'N', '', 0, 100, '', 'Y', 'AAFCB5678K', 2, 30000, '501030'),
  ('501010', 'ACC003', 'GL01', 'Y', 'AABCT9012MST001', 12, 40, '101030', 'Y', 'AABCT9012M', 10, 30000, '501030');
INSERT INTO "FAS_tSTCumPmt" VALUES ('ACC001', 50000), ('ACC002', 40000), ('ACC003', 5000);
