-- 053 (macro DispoArtikelStatBenutzerCalculateRav, DISPO-08): what the active, unended framework contracts still hold,
-- per contract type (EK/VK), article, variant and planning location (the contract's user field USER_Standort that 052's
-- RahmenvertragBuildEngine writes; 'ohne' without one): the contract quantity in base units (Rahmenmenge in the
-- contract's unit times UmrechnungsfaktorVKEK) less the base quantity called off, not below 0.
CREATE VIEW abaDisRahmenvertragHerkunft
AS
SELECT r.Mandant, r.Typ, r.Artikelnummer, ISNULL(r.AuspraegungId, 0) AS AuspraegungID, ISNULL(r.USER_Standort, 'ohne') AS Standort,
       CASE WHEN ISNULL(r.Rahmenmenge, 0) * ISNULL(NULLIF(r.UmrechnungsfaktorVKEK, 0), 1) - ISNULL(r.MengeBasisAbgerufen, 0) > 0
            THEN ISNULL(r.Rahmenmenge, 0) * ISNULL(NULLIF(r.UmrechnungsfaktorVKEK, 0), 1) - ISNULL(r.MengeBasisAbgerufen, 0)
            ELSE 0 END AS GGBestelltOffen
FROM ELBELORRahmenvertrag r
WHERE ISNULL(r.Aktiv, 0) <> 0 AND ISNULL(r.IstBeendet, 0) = 0
GO
