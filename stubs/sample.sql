-- Sample company database for the stand-in host program (stubs/SAFHost): sqlite3 demo.db < stubs/sample.sql
CREATE TABLE grcompany (ID INTEGER PRIMARY KEY, Code TEXT, RegNo TEXT, U_NordeaFactCode TEXT);
CREATE TABLE grcurrency (ID INTEGER PRIMARY KEY, Code TEXT);
CREATE TABLE sdinvoice (ID INTEGER PRIMARY KEY, SourceDocNo INTEGER, DocDate TEXT, PromptDate TEXT, TotalAmount NUMERIC,
  CompanyID INTEGER REFERENCES grcompany (ID), CurrencyID INTEGER REFERENCES grcurrency (ID));
CREATE TABLE useroption (Id INTEGER, Section TEXT, Key TEXT, Value TEXT, PRIMARY KEY (Id, Section, Key));

INSERT INTO grcompany VALUES (1, 'ACME', '10203040', 'NF100'), (2, 'BALTIC', NULL, 'NF200'), (3, 'CORVUS', '30405060', NULL);
INSERT INTO grcurrency VALUES (1, 'EUR'), (2, 'USD');
INSERT INTO sdinvoice VALUES
  (1, 1001, '2026-03-05', '2026-04-04', 1234.5, 1, 1),
  (2, 1002, '2026-03-06', '2026-04-05', 50, 1, 1),
  (3, 1003, '2026-03-09', '2026-04-08', -100.25, 1, 1),
  (4, 1004, '2026-03-10', '2026-04-09', 320, 2, 1),
  (5, 1005, '2026-03-11', '2026-04-10', 780.4, 2, 1),
  (6, 1006, '2026-03-12', '2026-04-11', 99.99, 3, 1),
  (7, 1007, '2026-03-13', '2026-04-12', 450, 1, 2),
  (8, 1008, '2026-03-16', '2026-04-15', NULL, 1, 1);
INSERT INTO useroption VALUES (0, 'Export', 'SDInvoice.NordeaFactClientCode', '1234567');
