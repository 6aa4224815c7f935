-- Company 1 for the RENROZO batch handlers (086). Load after rnz-seed.sql.
-- User fields of the production order head the batch generation writes: batch of the order, last best-before date.
-- User "lager" may not change the lock-reason form (no update right on abaFrmMainSperrgruende).
INSERT INTO USysSecurityPrivileges (UserName, Mandant, Permission, [Option], Recht, Erlaubt) VALUES ('lager', 1, 'abaFrmMainSperrgruende', 'Form', 'U', 0)
GO
