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
