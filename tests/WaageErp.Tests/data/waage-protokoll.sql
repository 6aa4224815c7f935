-- SCALE-20 / TASK-19: two weighings of scale 1 whose slip is to be printed (DruckEtikett -1, Gedruckt 0),
-- one already printed and one without slip.
DELETE FROM abaWaageProtokoll WHERE WaageId IN (1, 2);
INSERT INTO abaWaageProtokoll (ProtokollId, WaageId, Benutzer, Request, Response, DruckEtikett, Bruttogewicht, Taragewicht, Nettogewicht, Einheit, Gedruckt)
VALUES (101, 1, 'sa', 'SX', 'SX S B 2.054 kg N 1.979 kg T 0.075 kg', -1, 2.054, 0.075, 1.979, 'kg', 0);
INSERT INTO abaWaageProtokoll (ProtokollId, WaageId, Benutzer, Request, Response, DruckEtikett, Bruttogewicht, Taragewicht, Nettogewicht, Einheit, Gedruckt)
VALUES (102, 1, 'sa', 'SX', 'SX S B 5.000 kg N 4.900 kg T 0.100 kg', -1, 5.0, 0.1, 4.9, 'kg', 0);
INSERT INTO abaWaageProtokoll (ProtokollId, WaageId, Benutzer, Request, Response, DruckEtikett, Bruttogewicht, Taragewicht, Nettogewicht, Einheit, Gedruckt)
VALUES (103, 1, 'sa', 'SX', 'SX S B 1.000 kg N 1.000 kg T 0.000 kg', -1, 1.0, 0, 1.0, 'kg', -1);
INSERT INTO abaWaageProtokoll (ProtokollId, WaageId, Benutzer, Request, Response, DruckEtikett, Bruttogewicht, Taragewicht, Nettogewicht, Einheit, Gedruckt)
VALUES (104, 2, 'sa', 'S', 'W001 +    3.000 kg', 0, 3.0, 0, 3.0, 'kg', 0);
