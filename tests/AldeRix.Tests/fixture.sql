-- The rows the tests read: company C1, department D1, user U1, cash account 1000, month March 2025.
TRUNCATE potasks, potasksnotice, messagelog, messageread, sysmenu, accompcode, glcode, gltrnxmain, stktrnxmain, redsatrnxmain,
  redpmtrnxmain, employee, hrlmleavetrnx, hrlmeventleave, requestjournal, redlotinfo, redpmbillagrm;
INSERT INTO potasks VALUES (1, 'A', 'X', 'U1', 0), (2, 'A', 'X', 'U1', 0), (3, 'B', 'X', 'U1', 0), (4, 'A', 'U1', 'Y', 0),
  (5, 'C', 'U1', 'Y', 0), (6, 'B', 'U1', 'U1', 1);
INSERT INTO potasksnotice VALUES (2, 'U1');
INSERT INTO messagelog VALUES (1, 1, 'hello'), (2, 4, 'read already'), (3, 3, '');
INSERT INTO messageread VALUES (2, 'U1');
INSERT INTO sysmenu VALUES ('STK', 1), ('redpm', 0);
INSERT INTO accompcode VALUES ('C1', '2025-01-01');
INSERT INTO glcode VALUES ('ORX', 'D1', 'stk', 'C1', '1000', ''), ('ORY', 'D1', 'stk', 'C1', '', '1000'), ('JVZ', 'D1', 'stk', 'C1', '1100', '');
INSERT INTO gltrnxmain (source, compcode, acctno, acctlink, docno, amount, balance, dateacct) VALUES
  ('GL', 'C1', '1000', 0, 'JV001', 500, 0, '2025-02-15'), ('GL', 'C1', '1000', 0, 'OR001', 200, 0, '2025-03-05'),
  ('GL', 'C1', '1000', 0, 'PV001', -50, 0, '2025-03-20'), ('GL', 'C1', '1000', 0, 'JV002', 9, 0, '2025-04-02'),
  ('AP', 'C1', 'S1', 4, 'PI001', -300, 300, '2025-03-01'), ('AP', 'C1', 'S2', 4, 'PI002', -100, 80, '2025-03-01'),
  ('AR', 'C1', 'R1', 3, 'IV001', 400, 400, '2025-03-01'), ('AR', 'C1', 'R1', 3, 'IV002', 100, 60, '2025-03-02');
INSERT INTO stktrnxmain (glcode, deptcode, compcode, docno, partyid, amount, balance, drcr, void, gstvoid, datetrnx, dateacct) VALUES
  ('ORX', 'D1', 'C1', 6, 'P1', 100, 0, 1, 0, 0, '2025-02-20', '2025-02-20'), ('ORY', 'D1', 'C1', 7, 'P1', 30, 0, 0, 0, 0, '2025-03-10', '2025-03-10'),
  ('IV1', 'D1', 'C1', 8, 'P1', 250, 250, 0, 0, 0, '2025-03-11', '2025-03-11'), ('IV1', 'C1', 'C1', 9, 'P2', 40, 0, 1, 0, 0, '2025-03-12', '2025-03-12'),
  ('JVZ', 'D1', 'C1', 10, 'P1', 25, 0, 1, 0, 0, '2025-03-13', '2025-03-13');
INSERT INTO redpmtrnxmain (glcode, deptcode, compcode, docno, partyid, amount, balance, drcr, void, gstvoid, datetrnx, dateacct) VALUES
  ('OR1', 'D1', 'C1', 1, 'T1', 70, 0, 1, 0, 0, '2025-03-01', '2025-03-01'), ('IV1', 'D1', 'C1', 2, 'T1', 90, 90, 0, 0, 0, '2025-03-01', '2025-03-01');
INSERT INTO redsatrnxmain (glcode, deptcode, compcode, docno, partyid, amount, balance, drcr, void, gstvoid, datetrnx, dateacct) VALUES
  ('OR1', 'D1', 'C1', 1, 'B1', 15, 0, 1, 0, 0, '2025-03-01', '2025-03-01'), ('PB1', 'D1', 'C1', 2, 'B1', 45, 45, 0, 0, 0, '2025-03-01', '2025-03-01');
INSERT INTO employee VALUES (1, '2020-01-01', NULL), (2, '2020-01-01', NULL), (3, '2020-01-01', '2021-01-01'), (4, '2020-01-01', NULL);
INSERT INTO hrlmleavetrnx VALUES (1, 1, 'AL', 'C1', current_date - 1, current_date + 1, NULL), (2, 2, 'AL', 'C1', current_date - 5, current_date - 3, NULL),
  (3, 3, 'AL', 'C1', current_date, current_date, NULL), (4, 2, 'AL', 'C1', current_date, current_date, current_date), (5, 4, 'AL', 'C1', current_date, current_date, NULL);
INSERT INTO hrlmeventleave VALUES ('AL', 'C1');
INSERT INTO requestjournal VALUES (1, localtimestamp), (2, current_date - 2);
INSERT INTO redlotinfo VALUES (1, 'D1'), (2, 'D1'), (3, 'D2');
INSERT INTO redpmbillagrm VALUES ('L1', 1, 2, 1000), ('L2', 2, 1, 500), ('L3', 3, 2, 700);
