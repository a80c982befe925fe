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
-- The ledger detail rows carry their header's branch, so branches' numbers never mix (here, not
-- in ledger.schema.sql, because readyeod.schema.sql creates the table after that file).
ALTER TABLE "INT_tInstLdgrDet" ADD COLUMN IF NOT EXISTS "OprBrID" text NOT NULL DEFAULT '';
