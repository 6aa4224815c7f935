-- Seed for the Mutation jobs (080, 081): one logged table and two open trigger messages
DELETE FROM abaMutTabellen;
INSERT INTO abaMutTabellen (Mandant, Tabelle, MitInsert, MitUpdate, MitDelete, IstObligatorisch, Aktiv) VALUES (1, 'ELBELORLagerorte', -1, -1, -1, 0, 0);
DELETE FROM abaMutProtokollTrigger;
INSERT INTO abaMutProtokollTrigger (Tabelle, Meldung, Datum, IstBestaetigt) VALUES ('ELBELORLagerorte', 'Trigger TRIUD_abaMutELBELORLagerorte fehlt', '2026-12-17', 0);
INSERT INTO abaMutProtokollTrigger (Tabelle, Meldung, Datum, IstBestaetigt) VALUES ('ELBELORArtikel', 'Trigger TRIUD_abaMutELBELORArtikel fehlt', '2026-12-17', NULL);
