-- A seed for trying EDKB16 against the SQL Server stand-in: application 16, the host's known
-- objects, and four documents: 1 is accepted, 2 is refused (the host knows no object 999),
-- 3 has no interface data, 4 is done already.
INSERT INTO applikation (applikationnr, bezeichnung) VALUES (16, 'EDKB16');
INSERT INTO avq_objekt (obj_nr, bezeichnung) VALUES (1001, 'Kunde 1001'), (1002, 'Kunde 1002');
INSERT INTO dokument_docm (dokument_docmnr, dokumentid, status) VALUES (1, 'DOK0001', 0), (2, 'DOK0002', 0), (3, 'DOK0003', 0), (4, 'DOK0004', 2);
INSERT INTO avq_schnittstelle VALUES (1, 1001, 5, 'T-1', 2, 310, 7, 'drucken'), (2, 999, 5, 'T-2', 2, 310, 7, 'drucken'),
                                     (4, 1002, 5, 'T-4', 2, 310, 7, 'drucken');
