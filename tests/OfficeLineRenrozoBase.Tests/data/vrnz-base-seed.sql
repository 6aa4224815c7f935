-- Company data for the traceability basics 131 and their COM face 170 (VRNZ-06 ... VRNZ-11, COM-02).
-- VRNZ-06: a pallet licence (37) whose key the licence library cannot verify; no batch licence (38).
INSERT INTO abaLizenzen (Mandant, SoftwareId, Lizenznehmer, Lizenzschluessel, GueltigBis, Anzahl, Version) VALUES (1, 37, 'Muster GmbH', 'A1B2-C3D4-E5F6', '2030-12-31', 5, 9)
GO
-- Company properties: production variant, business number, designations of pallets and release states.
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203919, 0, '*', 'BRARARIX'), (1, 250203920, 0, '*', '4711'),
    (1, 250203712, 0, '*', 'Palette'), (1, 250203714, 0, '*', 'VE'), (1, 250203804, 0, '*', 'Gesperrt (Labor)'), (1, 250203829, 0, '*', 'frei')
GO
-- VRNZ-08: two shifts.
INSERT INTO abaProduktionSchichten (Mandant, SchichtID, Schichtnummer, SchichtArt, Beginn, Bearbeiter) VALUES (1, 11, 1, 1, '2026-12-18 06:00:00', 'Meier'), (1, 12, 2, 2, '2026-12-18 14:00:00', 'Schulz')
GO
-- VRNZ-09: the AppDesigner packages of the pallet labels (type 0) and the reports they hold (language-neutral and German).
INSERT INTO abaDruckAppDesignerEinstellungen (Mandant, EtikettenTyp, PartnerId, PackageId, GroupName) VALUES (1, 0, 'BEL', 'Etiketten', 'Palette'), (1, 1, 'BEL', 'Etiketten', 'Charge')
GO
INSERT INTO USysMetadataCache (ResourceType, Name, Language, KeyValue, PartnerId, PackageId, GroupName) VALUES
    ('ReportParts', 'Palettenetikett A5', 'zzz', 'rpt-pal-a5', 'BEL', 'Etiketten', 'Palette'),
    ('ReportParts', 'Palettenetikett "gross"', 'zzz', 'rpt-pal-a4', 'BEL', 'Etiketten', 'Palette'),
    ('ReportParts', 'Palettenetikett A5', 'de', 'rpt-pal-a5', 'BEL', 'Etiketten', 'Palette'),
    ('ReportParts', 'Chargenetikett', 'zzz', 'rpt-ch', 'BEL', 'Etiketten', 'Charge')
GO
-- VRNZ-11: protocol rows of type 3 (two open, one already printed, one after the print) and one of type 4.
INSERT INTO tELBELORProtokoll (ProtokollTyp, Belegnummer, StatusKz) VALUES (3, '1001', NULL), (3, '1002', 0), (3, '1003', 5), (4, '1004', 0), (3, '1005', 0)
GO
-- the shift counter stands at the last shift
INSERT INTO obvetorTan (Mandant, Schluessel, Wert) VALUES (1, 'abaSchicht', 12)
GO
