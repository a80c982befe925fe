-- Ready-for-EOD: branch 101 has nothing open on 15-Dec-2026; 102 has an open cashier and two
-- accounts with a negative balance.
INSERT INTO "GEN_tBranch" ("BrID", "BrName") VALUES ('101', 'Head office'), ('102', 'City branch') ON CONFLICT DO NOTHING;
INSERT INTO "SAM_tAcctMst" ("BrID", "AcctID", "ClrBal") VALUES ('101', '101SB001', 500), ('102', '102SB001', -20), ('102', '102SB002', -5);
INSERT INTO "CSH_tCashier" ("BrID", "BusnsDt", "CashierID", "Closed") VALUES ('101', '15-Dec-2026', 'C1', 'Y'), ('102', '15-Dec-2026', 'C1', 'N');
