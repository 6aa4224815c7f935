-- RNZ-20: the ERP's log of expiry-date changes: two changes of K-100 batch C1 (the older one commented), one of C2
INSERT INTO dalnoViaMHDProtokoll (Mandant, AenderungsID, Artikelnummer, AuspraegungID, Charge, Kommentar, Bearbeiter) VALUES
 (1, 1, 'K-100', 0, 'C1', 'erste Änderung', 'lager'),
 (1, 2, 'K-100', 0, 'C1', NULL, NULL),
 (1, 3, 'K-100', 0, 'C2', NULL, NULL)
GO
