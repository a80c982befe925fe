-- Voucher variants: one menu each (one approval) and its default first line. Payments default
-- to a credit of the bank or cash head, receipts to a debit; BPVRO and BRVRO take their GL head
-- from the screen (501023 and 501010, set by FnInitPage).
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('MTBPV', 1), ('MTBPVRO', 1), ('MTBPVSO', 1),
  ('MTBRV', 1), ('MTBRVRO', 1), ('MTBRVSO', 1), ('MTBRVBLK', 1), ('MTCPV', 1), ('MTCPVSO', 1),
  ('MTCRV', 1), ('MTCRVSO', 1), ('MTCRVBLK', 1), ('MTSO', 1), ('MTBULK', 1) ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tGLHead" ("GLHeadId", "HeadName", "HeadType", "HeadCatg", "TopLvlHeadId", "PostedHead", "DirectPosting", "MultiCyId", "CyId", "Approve", "Reject", "SendToEdit")
  VALUES ('101020', 'Bank current account', 'D', 'A', '100000', 'Y', 'Y', 'N', 'INR', 'Y', 'N', 'N') ON CONFLICT DO NOTHING;
INSERT INTO "FAS_tMnuGLHead" ("MnuID", "TxnType", "PrdID", "GlHeadID", "AcctID", "OptiontypeId") VALUES
  ('MTBPV', 'Credit', 'GL01', '101020', '', 'GL'), ('MTBPVRO', 'Credit', 'GL01', '501023', '', 'GL'),
  ('MTBPVSO', 'Credit', 'GL01', '101020', '', 'GL'), ('MTBRV', 'Debit', 'GL01', '101020', '', 'GL'),
  ('MTBRVRO', 'Debit', 'GL01', '501010', '', 'GL'), ('MTBRVSO', 'Debit', 'GL01', '101020', '', 'GL'),
  ('MTBRVBLK', 'Debit', 'GL01', '101020', '', 'GL'), ('MTCPV', 'Credit', 'GL01', '101010', '', 'GL'),
  ('MTCPVSO', 'Credit', 'GL01', '101010', '', 'GL'), ('MTCRV', 'Debit', 'GL01', '101010', '', 'GL'),
  ('MTCRVSO', 'Debit', 'GL01', '101010', '', 'GL'), ('MTCRVBLK', 'Debit', 'GL01', '101010', '', 'GL'),
  ('MTSO', 'Debit', 'GL01', '501010', '', 'GL'), ('MTBULK', 'Debit', 'GL01', '501010', '', 'GL');
