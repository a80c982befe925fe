-- Task-branch link: menu TSKBRLNK needs one approval, TSKBRLNK0 none; branch 101 (also seeded by readyeod).
INSERT INTO "FRW_tMenu" ("MnuID", "ApprvLvl") VALUES ('TSKBRLNK', 1), ('TSKBRLNK0', 0) ON CONFLICT DO NOTHING;
INSERT INTO "GEN_tBranch" ("BrID", "BrName") VALUES ('101', 'Head office') ON CONFLICT DO NOTHING;
