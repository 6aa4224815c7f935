-- The MDE processing task (006 VerarbeitungMdeBelege -> 076) on the pallet documents of mde-pal-seed.sql: the types WE
-- and WEK are processed automatically with 074's builders (076's factory takes 078's pallet variant of each), PFR
-- releases pallets with 078's PalFreigabe, PAV is a type that is only set processed (istVerarbeitenNOP).
UPDATE abaMdeBelegarten SET IstAutoVerarbeiten = -1, Command = 'Version:=Sage100;type:=belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildAbf' WHERE Kennzeichen = 'WE'
GO
UPDATE abaMdeBelegarten SET IstAutoVerarbeiten = -1, Command = 'Version:=Sage100;type:=belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildLagerKorrektur;BewegungsartEntnahme:=KE;BewegungsartZugang:=KZ;KorrekturModus:=0' WHERE Kennzeichen = 'WEK'
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen IN ('PFR', 'PAV')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, IstAutoVerarbeiten, Command)
VALUES ('PFR', 'Palettenfreigabe', 0, 0, -1, 8, 'ELS', 0, -1, 'Version:=Sage100;type:=belnetor.Sage100.Wawi.Mde.RENROZO, belnetor.Sage100.Wawi.Mde.RENROZO.Builders.PalFreigabe;FreigabeStatus:=1;PalettenStatusAendern:=-1')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, IstAutoVerarbeiten, istVerarbeitenNOP, Command)
VALUES ('PAV', 'Palettenavis', 0, 0, -1, 9, 'ELS', 0, -1, -1, 'Version:=Sage100;type:=belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildDummy')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'MDE01' AND MdeBelID IN (2612180106, 2612180107)
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'MDE01' AND MdeBelID IN (2612180106, 2612180107)
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr, FaBelID)
VALUES ('MDE01', 1, 7, 2612180106, 'PFR', 'Palettenfreigabe', 'ELS', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026, 0),
       ('MDE01', 1, 7, 2612180107, 'PAV', 'Palettenavis', 'ELS', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Chargenpflicht, Nachweispflicht, Status)
VALUES (1, 'MDE01', 7, 2612180106, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0),
       (1, 'MDE01', 7, 2612180107, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0)
GO
