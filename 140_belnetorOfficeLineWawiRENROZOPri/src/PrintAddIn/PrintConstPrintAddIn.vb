Namespace PrintAddIn
''' <summary>
''' Public constants are copied into calling assemblies at compile time, so a changed value only
''' takes effect in callers after they are rebuilt.
''' </summary>
Public Class PrintConstPrintAddIn

    'für die Bestimmung des Zusatzfeldes des Paletten, Chargen, Collis etc... 
    '(nur für Tabellen, die über Relation mit dem Beleg oder Atikel verknüpft sind)
    Public Const TableNamePrintAddInPalette As String = "abaTblPrintPositionPaletten"        'Zusatzfelder abaTblFelderPositionPaletten
    ''' <summary>
    ''' Each nested pallet table extends the pallet table name with its level: position, then batch,
    ''' serial number or package, then package batch.
    ''' </summary>
    Public Const TableNamePrintAddInPalettePos As String = "abaTblPrintPositionPalettenPos"
    Public Const TableNamePrintAddInPalettePosChargen As String = "abaTblPrintPositionPalettenPosChargen"
    Public Const TableNamePrintAddInPalettePosSerienNr As String = "abaTblPrintPositionPalettenPosSerienNr"
    Public Const TableNamePrintAddInPalettePosCollis As String = "abaTblPrintPositionPalettenPosCollis"
    Public Const TableNamePrintAddInPalettePosCollisChargen As String = "abaTblPrintPositionPalettenPosCollisChargen"
    'RENROZO AG Extensions
    Public Const TableNamePrintAddInLadungstraeger As String = "abaTblPrintLadungstraeger"
    'RENROZO AG Extensions
    'für die Bestimmung des Tabellennamens für wiederholende Informationsfelder(Palettenposition, positionsPNR-Position etc...) nach Datenherkünfte
    Public Const TableNamePrintMain As String = "tblPrintMain"
    Public Const TableNamePrintCharge As String = "tblPrintCharge"
    Public Const TableNamePrintPositionArtikel As String = "tblPrintPositionArtikel"

    'Tabellennamen für wiederholende Informationsfelder für positionsbezogene Datenherkunft(Aktueller Koopf, Brutto, Dimension, Charge)
    Public Const TableNamePrintAddInChargenDetails As String = "abaTblPrintChargenDetails"
    Public Const TableNamePrintAddInChargenAnalysen As String = "abaTblPrintChargenAnalysen"

    ''' <summary>
    ''' The members carry explicit numbers, so reordering them keeps their values, but renumbering
    ''' one changes every integer compared against or stored for it.
    ''' </summary>
    Public Enum AbfPrintPosType
        ''' <summary>
        ''' Numbers are grouped by tens: 1x headers, 2x and 30 lines, 4x sub-lines, 5x and 6x
        ''' totals, taxes and footers, 71 page break; gaps such as 12 or 13 have no member.
        ''' </summary>
        olAbfPrintErsterKopf = 11
        olAbfPrintErsterKopfRechts = 14
        olAbfPrintArtikelPosition = 21
        olAbfPrintTextPosition = 22
        olAbfPrintGruppenPosition = 23
        olAbfPrintZwSummenPosition = 24
        olAbfPrintAlternativPosition = 25
        olAbfPrintTextGrundvariante = 26
        olAbfPrintVariantenArtikel = 27
        olAbfPrintAlternativVariantenArtikel = 28
        olAbfPrintBildPosition = 29
        olAbfPrintAnzahlungPosition = 30
        olAbfPrintStueckliste = 41
        olAbfPrintSeriennummer = 43
        olAbfPrintCharge = 44
        olAbfPrintLieferinfo = 45
        olAbfPrintRabattBereich = 51
        olAbfPrintZuschlag = 52
        olAbfPrintStaffelrabatt = 53
        olAbfPrintNettoSumme = 54
        olAbfPrintSteuerZeile = 55
        olAbfPrintPJRechnBlock = 56
        olAbfPrintSummenBereich = 57
        olAbfPrintFusstext = 58
        olAbfPrintZKDZeile = 59
        olAbfPrintProjektinfo = 60
        olAbfPrintAnschriften = 61
        olAbfPrintSteuerSumme = 62   'Summenzeile direkt nach den Steuertypen
        olAbfPrintPJRechnSteuer = 63   'Steuerinformationen wenn es ein Projektrechnungsbeleg ist
        olAbfPrintPJRechnSteuerSumme = 64   'Summenzeile direkt nach den Steuertypen wenn es ein Projektrechnungsbeleg ist
        olAbfPrintSteuerLeer = 65   'Summenzeile direkt nach den Steuertypen, aber als Leerzeile
        olAbfPrintPJRechnSteuerLeer = 66   'Summenzeile direkt nach den Steuertypen, aber als Leerzeile wenn es ein Projektrechnungsbeleg ist
        olAbfPrintLieferinfoLieferadressen = 67
        olAbfPrintSeitenumbruch = 71
    End Enum

End Class
End Namespace
