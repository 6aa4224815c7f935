-- 053 (macro GrundlagenMandanteneinstellungen _Methode=SetStandortBeruecksichtigen, MandantenPropertyManager
-- .SetDisStandortMappingKonfiguriert; DISPO-13): the planning location of the company's locations. Switching location
-- planning off keeps the configured location in DisStandortKonfiguriert and sets DisStandort to 'ohne'; switching it
-- on puts the kept one back and drops rows that never had one.
CREATE TABLE abaDisStandortMapping (
    Mandant smallint NOT NULL,
    DisStandort varchar(255) NULL,
    DisStandortKonfiguriert varchar(255) NULL
)
GO
