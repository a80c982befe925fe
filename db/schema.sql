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
