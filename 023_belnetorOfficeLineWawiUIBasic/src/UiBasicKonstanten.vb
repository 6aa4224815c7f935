''' <summary>
''' Groups shared constants: an error number, marker strings, class-name strings, database table
''' names and a property enum. Every value is a Const or an enum member, so it is compiled into each
''' caller, and a changed value reaches another assembly only after that assembly is rebuilt.
''' </summary>
Public Class UiBasicKonstanten

    ''' <summary>
    ''' Declared as Short, so any new error number must lie between -32768 and 32767.
    ''' </summary>
    Public Const ErrLizenzpruefung As Short = 5201

	''' <summary>
	''' Fieldname value that marks placeholder columns. GetImportDefinitionSpaltenClause filters on
	''' it.
	''' </summary>
	Public Const Platzhalter As String = "*"
	Public Const KeyPreset As String = "#"

	Public Const SemaPrepareUserfields As String = "UI Benutzerfelder vorbereiten"

	Public Const UiMappingCode As String = "<Code>"
	Public Const UiMappingIgnore As String = "<Ignore>"


	''' <summary>
	''' Holds only constants, so this structure serves purely as a naming scope, and an instance of
	''' it carries no data.
	''' </summary>
	Public Structure Klassen

		Public Const ClassAdresse As String = "Adresse"
		Public Const ClassKunde As String = "Kunde"
		Public Const ClassLieferant As String = "Lieferant"
		Public Const ClassKontokorrent As String = "Kontokorrent"
		Public Const ClassSakto As String = "SaKto"
		Public Const ClassVertreter As String = "Vertreter"
		Public Const ClassBlz As String = "Bankleitzahl"
		Public Const ClassBic As String = "BIC"

	End Structure

	''' <summary>
	''' Database table names. The mapping tables are chosen in
	''' UiMappingFunctions.GetUiMappingTableName, and TableUiImportDefinition is repeated literally
	''' in UIBasicDataProvider.
	''' </summary>
	Public Structure Tabellen

		Public Const TableUiImportDefinition As String = "abaUAIImportDefinition"


		Public Const TableUiAdressen As String = "abaUIAdressen"
		Public Const TableUiAdressenProtokoll As String = "abaUIAdressenProtokoll"

		Public Const TableUiKtoKorrent As String = "abaUIKontokorrent"
		Public Const TableUiBankVerbD As String = "abaUIBankverbindungenD"

		Public Const TableUiAbsatzPlanungProtokoll As String = "abaUIAbsatzplanungProtokoll"

		Public Const TableUiAbsatzPlanung As String = "abaUIAbsatzplanung"
		Public Const TableUiAbsatzPlanungMapping As String = "abaUIAbsatzplanungMapping"

		Public Const TableUiBelege As String = "abaUIBelege"
		Public Const TableUiBelegeMapping As String = "abaUIBelegeMapping"
		Public Const TableUiBelegeProtokoll As String = "abaUIBelegeProtokoll"

        Public Const TableUiPalettenProtokoll As String = "abaUIPalettenProtokoll"
        Public Const TableUiPaletten As String = "abaUIPaletten"
        Public Const TableUiPalettenMapping As String = "abaUIPalettenMapping"

        Public Const TablePaletten As String = "abaPaletten"
        ''' <summary>
        ''' Unlike the other table names here, this one lacks the aba prefix, so it cannot be
        ''' derived from them by a shared pattern.
        ''' </summary>
        Public Const TableFestkonten As String = "ELBELORFestkonten"


	End Structure

	''' <summary>
	''' With no As clause the enum is Integer-based, and 250203910 stays below the Integer maximum
	''' of 2147483647.
	''' </summary>
	Public Enum abaManPropPalettierung
		ManPropChargeBeiErzeugungSofortFreigeben = 250203910
    End Enum

End Class
