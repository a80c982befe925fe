-- Tables of the financial accounting module. Names are quoted as the code spells them, so
-- result sets come back with the code's case. Dates travel as the screens' strings.

-- List items of the drop-downs, one list per purpose.
CREATE TABLE "GEN_tListItem" (
  "Purpose" text NOT NULL,
  "SlNo" integer NOT NULL,
  "Code" text NOT NULL,
  "Description" text NOT NULL,
  PRIMARY KEY ("Purpose", "Code")
);

-- Framework: menus and the number of approvals each needs (0: none).
CREATE TABLE "FRW_tMenu" (
  "MnuID" text PRIMARY KEY,
  "ApprvLvl" integer NOT NULL DEFAULT 1
);

-- Framework: the maker-checker queue of pending entries.
CREATE SEQUENCE "FRW_sHDU";
CREATE TABLE "FRW_tUnAuth" (
  "XmlStr" text NOT NULL,
  "HDU_PK_ID" text PRIMARY KEY DEFAULT nextval('"FRW_sHDU"')::text,
  "MnuID" text NOT NULL,
  "ScrMVal" text NOT NULL,
  "OprBrID" text NOT NULL DEFAULT '',
  "DispFld" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '',
  "CrtdDt" text NOT NULL DEFAULT '',
  "LstModBy" text NOT NULL DEFAULT '',
  "LstModDt" text NOT NULL DEFAULT '',
  "ApprvdBy" text NOT NULL DEFAULT ''
);

-- Framework: drafts.
CREATE TABLE "FRW_tDraft" (
  "XmlStr" text NOT NULL,
  "HDU_PK_ID" text PRIMARY KEY DEFAULT nextval('"FRW_sHDU"')::text,
  "MnuID" text NOT NULL,
  "ScrMVal" text NOT NULL DEFAULT '',
  "OprBrID" text NOT NULL DEFAULT '',
  "DispFld" text NOT NULL DEFAULT '',
  "CrtdBy" text NOT NULL DEFAULT '',
  "CrtdDt" text NOT NULL DEFAULT ''
);

-- Framework: sequences per purpose and branch.
CREATE TABLE "FRW_tSeq" (
  "Purpose" text NOT NULL,
  "BrID" text NOT NULL,
  "LastValue" bigint NOT NULL,
  PRIMARY KEY ("Purpose", "BrID")
);
