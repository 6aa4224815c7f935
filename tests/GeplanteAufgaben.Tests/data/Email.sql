-- Seed for the task Email: the mail server (global settings, abaSysConfig) and one queued mail of company 123.
INSERT INTO abaSysConfig (Tree, Token, Property, Value) VALUES ('Email', 'Smtp', 'Host', '127.0.0.1');
INSERT INTO abaSysConfig (Tree, Token, Property, Value) VALUES ('Email', 'Smtp', 'Port', '2525');
INSERT INTO abaSysConfig (Tree, Token, Property, Value) VALUES ('Email', 'Smtp', 'User', 'versand');
INSERT INTO abaSysConfig (Tree, Token, Property, Value) VALUES ('Email', 'Smtp', 'Password', 'geheim');
INSERT INTO abaSysConfig (Tree, Token, Property, Value) VALUES ('Email', 'Smtp', 'EnableSsl', '0');
GO
INSERT INTO abaMailVersand (Mandant, SoftwareId, VerursacherTyp, VerursacherBezeichnung, VerursacherName, ErstelltDatum, MailTo, MailFrom, MailSubject, MailBody, IstGesendet, IstFehlgeschlagen)
VALUES (123, 30, 1, 'Belegfreigabe', 'sa', GETDATE(), 'lager@example.test', 'erp@example.test', 'Kommissionierlager', 'Bitte Lager 4 auffuellen', 0, 0)
GO
