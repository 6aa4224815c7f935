-- RNZ-30 (091 on the app server stand-in): the scanner at work place AP07 sends "AP07START"; order 5001 is the
-- labelling started there (printer Etikett-01, 24 per shipping unit).
INSERT INTO abaPalEtiComm2Arbeitsplatz (Mandant, CommCommand, Arbeitsplatz) VALUES (1, 'AP07START', 'AP07')
GO
UPDATE ELBELORPpsFaBelege SET USER_StatusVEEtikettierung = 1, USER_ArbeitsplatzVEEtikettierung = 'AP07', USER_DruckerVEEtikettierung = 'Etikett-01', USER_MengeHandelseinheitVEEtikettierung = 24 WHERE Mandant = 1 AND BelID = 5001
GO
