-- ZK-12 on the host runner (after the seeds of 108): purchase documents print through the print add-in and the report
-- engine (print mode 3)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '3')
GO
