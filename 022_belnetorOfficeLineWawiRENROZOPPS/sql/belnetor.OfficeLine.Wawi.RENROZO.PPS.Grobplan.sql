-- Tables of the rough production plan (belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan): the columns the code reads.
GO
CREATE TABLE abaPpsGrobplanKonfigurationAnzeige (
    Mandant smallint NOT NULL,
    UserName varchar(255) NOT NULL,
    Arbeitsplatznummer varchar(255) NOT NULL,
    Verpackungslinie varchar(255) NULL,
    AnzeigeGrobplan smallint NOT NULL DEFAULT 0,
    AnzeigeGrundproduktion smallint NOT NULL DEFAULT 0,
    PRIMARY KEY (Mandant, UserName, Arbeitsplatznummer)
)
GO
-- The calendar week (DIN 1355 / ISO 8601) of a date as year * 100 + week, the form of the plan's intervals
-- (CalendarWeekDIN1355.ToInt32): the week's year is the year of its Thursday.
CREATE FUNCTION abaGetPpsKalenderwoche (@Datum datetime)
RETURNS int
AS
BEGIN
    RETURN DATEPART(year, DATEADD(day, 3 - ((DATEPART(weekday, @Datum) + 5) % 7), @Datum)) * 100 + DATEPART(iso_week, @Datum)
END
GO
-- The plan's intervals (a week's first day or a working day): memo, minimum stock and supply of the detailed planning;
-- per work place the time per piece and conversion factor of the base production; the intervals locked for planning.
CREATE TABLE abaPpsGrobplanKalenderwochen (
    Mandant smallint NOT NULL,
    Intervall datetime NOT NULL,
    IntervallDauer smallint NULL,
    Kalenderwoche int NULL,
    Memo varchar(max) NULL,
    Mindestbestand decimal(21,8) NULL,
    ZugangLtFeinplan decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Intervall)
)
GO
CREATE TABLE abaPpsGrobplanKalenderwochenGrundprodAP (
    Mandant smallint NOT NULL,
    Intervall datetime NOT NULL,
    IntervallDauer smallint NULL,
    Kalenderwoche int NULL,
    Arbeitsplatznummer varchar(255) NOT NULL,
    Stueckzeit decimal(21,8) NULL,
    Umrechnungsfaktor decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Intervall, Arbeitsplatznummer)
)
GO
CREATE TABLE abaPpsGrobplanKalenderwochenGesperrt (
    Mandant smallint NOT NULL,
    Intervall datetime NOT NULL,
    PRIMARY KEY (Mandant, Intervall)
)
GO
