-- Scales of company 1 for the terminal (175) opened by 107's AppLibrary call WaageStatus:
-- scale 1 = Mettler Toledo ICS4/6 stand-in on 127.0.0.1:4711, scale 2 = Kern KXS stand-in on 127.0.0.1:4712.
DELETE FROM abaWaage WHERE Mandant = 1;
INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, MitMemo, MitEtikett, Masseeinheit, Decimalstellen, Aktiv)
VALUES (1, 1, 'Packtisch Mettler', 'belnetor.Waage.MettlerToledo, belnetor.Waage.MettlerToledo.ICSS4__ICS6__TCPIPProvider',
        'IPAddress=127.0.0.1;Port=4711;Timeout=3000;WaageNummer=1', 30, 0, -1, 'kg', 3, -1);
INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, MitMemo, MitEtikett, Masseeinheit, Decimalstellen, Aktiv)
VALUES (1, 2, 'Wareneingang Kern', 'belnetor.Waage.Kern, belnetor.Waage.Kern.KernTcpIpKxsTmProvider',
        'IPAddress=127.0.0.1;Port=4712;Timeout=3000;WaageNummer=2', 60, 0, 0, 'kg', 3, -1);
-- AppDesigner weighing-slip reports (data service ReportWiegeschein lists Name LIKE 'rptWiegeschein').
DELETE FROM USysMetadataCache WHERE ResourceType = 'ReportParts' AND Name LIKE 'rptWiegeschein%';
INSERT INTO USysMetadataCache (ResourceType, Name, Language, KeyValue, Title, PartnerId, PackageId, GroupName)
VALUES ('ReportParts', 'rptWiegeschein', 'zzz', 'rptWiegeschein_A4.100000023.Waage', 'Wiegeschein A4', '100000023', 'Waage', NULL);
