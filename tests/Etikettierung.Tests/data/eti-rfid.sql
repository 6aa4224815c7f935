-- RFID reader of the company (ETI-03): connection RS232 (250200316 = 0), port COM7 (250200317), maker metraTec (250200318 = 1)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200316, 0, '*', '0', 0), (1, 250200317, 0, '*', 'COM7', 0), (1, 250200318, 0, '*', '1', 0)
GO
