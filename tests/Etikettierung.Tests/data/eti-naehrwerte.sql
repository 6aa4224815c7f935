-- 063 (ETI-16): a nutrition value printed bold, not italic
INSERT INTO abaNaehrwerte (Mandant, Id, ParentId, Bezeichnung, Mengeneinheit, Nks, SortierIndex, IstFettSchrift, IstKursivSchrift, IstPflichtfeld, IstDruck) VALUES (1, 5, 0, 'Fett', 'g', 1, 1, -1, 0, 0, -1)
GO
