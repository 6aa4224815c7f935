-- Follow-up release types (property 82): FGA is followed by FGAB (whose code holds FGA), FGAB by FGC.
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsVerladungVK, IstKommissionierung, IstLagerbewegung, IstVKBeleg, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StuecklistenModusRL) VALUES ('FGA', 'Folge A', 0, 0, 0, 0, 0, 0, 0, 0, 91, 1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsVerladungVK, IstKommissionierung, IstLagerbewegung, IstVKBeleg, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StuecklistenModusRL) VALUES ('FGAB', 'Folge B', 0, 0, 0, 0, 0, 0, 0, 0, 92, 1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsVerladungVK, IstKommissionierung, IstLagerbewegung, IstVKBeleg, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StuecklistenModusRL) VALUES ('FGC', 'Folge C', 0, 0, 0, 0, 0, 0, 0, 0, 93, 1)
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Datentyp, Cache, Wert, Bezeichnung) VALUES (1, 0, 82, 'FGA', 0, 0, 'FGAB', 'Folgefreigabe')
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Datentyp, Cache, Wert, Bezeichnung) VALUES (1, 0, 82, 'FGAB', 0, 0, 'FGC', 'Folgefreigabe')
GO
