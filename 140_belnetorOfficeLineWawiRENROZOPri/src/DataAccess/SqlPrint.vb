' Builds parameterised SQL commands that write palette, palette position, charge, serial number,
' colli, load carrier and charge analysis data into the info-print tables of a print engine. Each
' public builder gets the table name from the engine and builds the column list and the VALUES
' list from one private template, called twice. It creates the command through the client's
' generic connection and then passes it to a matching fill routine, which binds one parameter for
' each name in the template. Templates and fill routines must therefore produce the same names.
' The user-field helpers extend both sides with the same filtered set of user-defined fields. The
' charge and charge analysis builders wrap their insert in an IF NOT EXISTS test, so repeated
' calls within one print run merge into the existing row or skip the insert. All builders return
' the command unexecuted.
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Integration
Imports abaEnum = belnetor.OfficeLine.Integration.Print.abaEnum

Namespace DataAccess

	'!---------------------------------------------------------------------------
	'! Die Klasse Funktionen dieser Klasse führen die über Datenbankbefehle aus
	'!---------------------------------------------------------------------------
	Partial Public Class SqlPrint

		'!--------------------------------------------------------------------------------------
		'! 1. Funktion : PalettePrintSaveCommand
		'!
		'! Beschreibung       : Erzeugt einen Datenbankbefehl (Object vom Typ IGenericCommand),
		'!                      der eine Information zu einer Palette in die im Parameter
		'!                    	  "printEngine" angegebene Infodruck-Sprint-Tabelle AbaPrintPaletten
		'!                      einfügt.
		'! Parameter          : palette 	  ... Information zur Palette
		'!                      printEngine ... Infodruck-Engine
		'!--------------------------------------------------------------------------------------
		Public Shared Function PalettePrintSaveCommand(ByVal palette As Palette, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			' The statement has three parts: the target table, the column list and the parameter
			' list; the column list and the parameter list come from the same template, so their
			' entries correspond one to one.
			Dim insertCommandText As New System.Text.StringBuilder

			' DataSourceNameEkVk resolves the physical name of the AbaPrintPaletten print table in
			' Infodruck mode; the resolved name is written into the SQL text and is not bound as a
			' parameter.
			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPaletten", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex und BelID ... auflisten
			insertCommandText.Append(String.Format(PalettePrintSqlInsertCommandTemplate(palette, printEngine), ""))

			' Formatting the template with an empty string removes every {0} placeholder, so
			' "{0}ConnID , {0}ID" becomes "ConnID , ID"; formatting it with "@" gives "@ConnID ,
			' @ID", which are the parameter names the fill routine binds.
			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex, @BelID
			insertCommandText.Append(String.Format(PalettePrintSqlInsertCommandTemplate(palette, printEngine), "@"))
			' The template is evaluated twice here, and each evaluation checks the palette's user
			' fields against the print table again; both passes must yield the same fields in the
			' same order, or the column and value counts of the INSERT differ.
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePrintFillCommand(palette, printEngine, result)

			' The command comes back with every parameter bound but not yet executed, so the row
			' is written only when the caller runs it; building the command already consumed one
			' NextDruckIndex value inside the fill routine.
			Return result
		End Function

		''' <summary>
		''' Writes one row to AbaPrintPalettenFormatiert from four values that the caller already
		''' supplies as text: the NVE and the palette ID, each raw and formatted. No Palette object,
		''' document IDs or user fields are involved, so the column list is fixed at the five shared
		''' columns plus these four.
		''' </summary>
		Public Shared Function PalettenFormatiertPrintSaveCommand(ByVal nve As String, ByVal nveFormatted As String, ByVal palID As String, ByVal palIdFormatted As String, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			' Same pattern as PalettePrintSaveCommand, but the template takes no arguments because
			' it has no user-defined fields to filter.
			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenFormatiert", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PaletteFormatiertPrintSqlInsertCommandTemplate(), ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PaletteFormatiertPrintSqlInsertCommandTemplate(), "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePrintFormatiertFillCommand(nve, nveFormatted, palID, palIdFormatted, printEngine, result)

			Return result
		End Function

		'!--------------------------------------------------------------------------------------
		'! 2. Funktion : palettePositionPrintSaveCommand
		'!
		'! Beschreibung       : Erzeugt einen Datenbankbefehl (Object vom Typ IGenericCommand),
		'!                      der eine Information zu einer Palettenposition in die im Parameter
		'!                    	  "printEngine" angegebene Infodruck-Sprint-Tabelle AbaPrintPalettenPos
		'!                      einfügt.
		'! Parameter          : palPos    ... Information zur Palettenposition
		'!                      printEngine ... Infodruck-Engine
		'!--------------------------------------------------------------------------------------
		Public Shared Function PalettePositionPrintSaveCommand(ByVal palPos As PalettePosition, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			' The position template appends the position's user-defined fields that exist in
			' AbaPrintPalettenPos, so the number of columns varies with the table layout and the
			' position's user properties.
			Dim insertCommandText As New System.Text.StringBuilder

			' The table is resolved in Infodruck mode like the other builders, so every row of
			' this print run lands in the same set of print tables.
			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenPos", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PalettePositionPrintSqlInsertCommandTemplate(palPos, printEngine), ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PalettePositionPrintSqlInsertCommandTemplate(palPos, printEngine), "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePositionPrintFillCommand(palPos, printEngine, result)

			Return result
		End Function

		''' <summary>
		''' Writes one charge of a palette position to AbaPrintPalettenPosCh. The position supplies
		''' Versandeinheit, Belegjahr and StID, which tie the row to its position row; the charge
		''' supplies Charge and Menge. The template is fixed and has no user fields.
		''' </summary>
		Public Shared Function PalettePositionChargePrintSaveCommand(ByVal palPos As PalettePosition, ByVal charge As belnetor.OfficeLine.Integration.Charge, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			' The template is passed without parentheses; because it takes no arguments, the call
			' behaves the same as with parentheses.
			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenPosCh", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PalettePositionChargePrintSqlInsertCommandTemplate, ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PalettePositionChargePrintSqlInsertCommandTemplate, "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePositionChargePrintFillCommand(palPos, charge, printEngine, result)

			Return result
		End Function

		''' <summary>
		''' Writes one serial number of a palette position to AbaPrintPalettenPosSn, keyed by the
		''' same Versandeinheit, Belegjahr and StID triple as the other position detail tables.
		''' </summary>
		Public Shared Function PalettePositionSerienNrPrintSaveCommand(ByVal palPos As PalettePosition, ByVal serienNr As SeriennummernEintrag, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenPosSn", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PalettePositionSerienNrPrintSqlInsertCommandTemplate, ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PalettePositionSerienNrPrintSqlInsertCommandTemplate, "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePositionSerienNrPrintFillCommand(palPos, serienNr, printEngine, result)

			Return result
		End Function

		''' <summary>
		''' Writes one colli of a palette position to AbaPrintPalettenPosCollis with its ColliID,
		''' GRAI and quantity.
		''' </summary>
		Public Shared Function PalettePositionColliPrintSaveCommand(ByVal palPos As PalettePosition, ByVal colli As Integration.Colli, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenPosCollis", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PalettePositionColliPrintSqlInsertCommandTemplate, ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PalettePositionColliPrintSqlInsertCommandTemplate, "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePositionColliPrintFillCommand(palPos, colli, printEngine, result)

			Return result
		End Function

		''' <summary>
		''' Writes to the same table, AbaPrintPalettenPosCollis, as
		''' PalettePositionColliPrintSaveCommand, but its column list has Charge where the other has
		''' GRAI, and Menge comes from the charge rather than the colli; columns left out of a given
		''' INSERT get their column default or NULL.
		''' </summary>
		Public Shared Function PalettePositionColliChargePrintSaveCommand(ByVal palPos As PalettePosition, ByVal colli As Integration.Colli, ByVal charge As Integration.Charge, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintPalettenPosCollis", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex ... auflisten
			insertCommandText.Append(String.Format(PalettePositionColliChargePrintSqlInsertCommandTemplate, ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex
			insertCommandText.Append(String.Format(PalettePositionColliChargePrintSqlInsertCommandTemplate, "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			PalettePositionColliChargePrintFillCommand(palPos, colli, charge, printEngine, result)

			Return result
		End Function

		'!--------------------------------------------------------------------------------------
		'! 3. Funktion : LadungstraegerPrintSaveCommand
		'!
		'! Beschreibung       : Erzeugt einen Datenbankbefehl (Object vom Typ IGenericCommand),
		'!                      der eine Information zu einem Ladungsträger in die im Parameter
		'!                    	  "printEngine" angegebene Infodruck-Sprint-Tabelle AbaPrintLadungstraeger
		'!                      einfügt.
		'! Parameter          : lt       ... Ladungsträgerinformation
		'!                      wirkung  ... Wert >= 0 Positiv, Wert < 0 Negativ
		'!                      printEngine ... Infodruck-Engine
		'!--------------------------------------------------------------------------------------
		Public Shared Function LadungstraegerPrintSaveCommand(ByVal lt As Integration.Paletten.ILadungstraeger, ByVal wirkung As Short, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			' The wirkung argument is not stored in any column; it only selects the caption for
			' VerursacherBezeichnung in LadungstraegerPrintFillCommand.
			Dim insertCommandText As New System.Text.StringBuilder

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintLadungstraeger", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex und BelID ... auflisten
			insertCommandText.Append(String.Format(LadungstraegerPrintSqlInsertCommandTemplate(lt, printEngine), ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex, @BelID
			insertCommandText.Append(String.Format(LadungstraegerPrintSqlInsertCommandTemplate(lt, printEngine), "@"))
			insertCommandText.Append(")")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			LadungstraegerPrintFillCommand(lt, printEngine, wirkung, result)

			Return result
		End Function

		'!--------------------------------------------------------------------------------------
		'! 4. Funktion : ChargePrintSaveCommand
		'!
		'! Beschreibung       : Erzeugt einen Datenbankbefehl (Object vom Typ IGenericCommand),
		'!                      der eine Information zu einer Charge in die im Parameter
		'!                    	  "printEngine" angegebene Infodruck-Sprint-Tabelle AbaPrintChargenDetails
		'!                      einfügt bzw. einen vorhandenen Eintrag ergänzt.
		'! Parameter          : charge       ... Chargeninformation
		'! 						printEngine  ... Infodruck-Engine
		'!--------------------------------------------------------------------------------------
		Public Shared Function ChargePrintSaveCommand(ByVal charge As ChargenEintrag, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			' Builds one T-SQL batch of the form IF NOT EXISTS ... BEGIN INSERT ... END ELSE BEGIN
			' UPDATE ... END, so all charge rows of one print run with the same charge and article
			' number collapse into a single row.
			Dim insertCommandText As New System.Text.StringBuilder

			' This condition serves both the existence test and the UPDATE. All four of its
			' parameters are also insert columns, so ChargePrintFillCommand already binds them.
			' Because Artikelnummer is part of the key, the same charge under two different
			' articles still gives two rows.
			Dim whereClauseConntext As String = "ConnID = @ConnID AND InfodruckId = @InfodruckId AND Charge = @Charge AND Artikelnummer = @Artikelnummer"

			'Romeo 22452: (Import) Mehrfache Druckzeilen bei Wareneingang mit 2 Paletten und 2 Artikeln mit gleicher Charge
			insertCommandText.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", printEngine.DataSourceNameEkVk("AbaPrintChargenDetails", abaEnum.DataSourceModus.Infodruck), whereClauseConntext)
			' The insert branch runs only when no matching row exists, so the first position of a
			' charge fixes every column the update branch leaves alone, such as Verfallsdatum,
			' Bezeichnung1, Belegnummer and LiefermengeBasis.
			insertCommandText.Append(" BEGIN ")

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintChargenDetails", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex und BelID ... auflisten
			insertCommandText.Append(String.Format(ChargePrintSqlInsertCommandTemplate(), ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex, @BelID
			insertCommandText.Append(String.Format(ChargePrintSqlInsertCommandTemplate(), "@"))
			insertCommandText.Append(")")

			insertCommandText.Append(" END ")
			' When the row already exists, the ELSE branch extends it instead of inserting a
			' duplicate line for the same charge and article.
			insertCommandText.Append(" ELSE ")
			insertCommandText.Append(" BEGIN ")

			insertCommandText.AppendFormat(" UPDATE {0} SET  ", printEngine.DataSourceNameEkVk("AbaPrintChargenDetails", abaEnum.DataSourceModus.Infodruck))
			' ExistParameter("Sortierung") is evaluated here to choose the SET text, and again in
			' ChargePrintFillCommand to decide whether @Sortierung is bound. The two stay
			' consistent only while the bag is not changed between the two calls.
			insertCommandText.Append(ChargeSqlUpdateCommandText(printEngine.Bag.ExistParameter("Sortierung")))

			' The UPDATE reuses the same key condition as the existence test, so it targets
			' exactly the row that made IF NOT EXISTS false.
			insertCommandText.AppendFormat(" WHERE {0}", whereClauseConntext)
			insertCommandText.Append(" END ")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			ChargePrintFillCommand(charge, printEngine, result)

			Return result
		End Function

		''' <summary>
		''' This insert-only variant adds AnalysenID to the key; unlike ChargePrintSaveCommand, the
		''' batch has no ELSE branch, so an existing matching row is left untouched.
		''' </summary>
		Public Shared Function ChargenAnalysePrintSaveCommand(ByVal chargenAnalye As dalnoViaAnalyse, ByVal belPosStID As Integer, ByVal printEngine As PrintEngineBelegAbf) As IGenericCommand

			Dim insertCommandText As New System.Text.StringBuilder

			' The key is ConnID, InfodruckId, Charge, Artikelnummer and AnalysenID. A second call
			' with the same five values inserts nothing, so an analysis that two positions share
			' is printed once per run.
			Dim whereClauseConntext As String = "ConnID = @ConnID AND InfodruckId = @InfodruckId AND Charge = @Charge AND Artikelnummer = @Artikelnummer AND AnalysenID = @AnalysenID"

			'Romeo 22452: (Import) Mehrfache Druckzeilen bei Wareneingang mit 2 Paletten und 2 Artikeln mit gleicher Charge
			insertCommandText.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", printEngine.DataSourceNameEkVk("AbaPrintChargenAnalysen", abaEnum.DataSourceModus.Infodruck), whereClauseConntext)
			' The INSERT is wrapped in BEGIN/END so that IF NOT EXISTS applies to the whole
			' statement.
			insertCommandText.Append(" BEGIN ")

			insertCommandText.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintChargenAnalysen", abaEnum.DataSourceModus.Infodruck))

			'Sprint-Spalten ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex und BelID ... auflisten
			insertCommandText.Append(String.Format(ChargenAnalysePrintSqlInsertCommandTemplate(), ""))

			insertCommandText.Append(") VALUES (")
			' Parameter-Namen als Werte einfügen,  ... @ConnID, @ID, @InfodruckId, @InfodruckDatum, @DruckIndex, @BelID
			insertCommandText.Append(String.Format(ChargenAnalysePrintSqlInsertCommandTemplate(), "@"))
			insertCommandText.Append(")")

			' The batch ends after the insert block, so no update happens for an existing row.
			insertCommandText.Append(" END ")

			' Datenbank-Befehl erzeugen
			Dim result As IGenericCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(insertCommandText.ToString, True)

			' Parameter mit Werten füllen
			ChargenAnalysePrintFillCommand(chargenAnalye, belPosStID, printEngine, result)

			' Like the other builders, the command is returned unexecuted with all analysis
			' parameters bound by ChargenAnalysePrintFillCommand.
			Return result
		End Function

#Region "Einfügebefehlsqueries für Tabellen aufbereiten"

		''' <summary>
		''' Returns a comma-separated column list in which every name carries a {0} placeholder.
		''' Callers format it once with "" for the columns and once with "@" for the parameter
		''' names. The palette and engine arguments are used only for the user-defined fields
		''' appended at the end.
		''' </summary>
		Private Shared Function PalettePrintSqlInsertCommandTemplate(ByVal palette As Palette, ByVal printEngine As PrintEngineBelegAbf) As String
			Dim strQry As New System.Text.StringBuilder

			' The first five columns are the same in every template of this region, and every fill
			' routine binds them first, from the engine's print-run values.
			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			' BelID, BelPosID and BelPosStID are always in the list, so PalettePrintFillCommand
			' binds 0 when no document or position is current instead of omitting them.
			strQry.Append(", {0}BelID")		' Parameter @BelID angeben
			strQry.Append(", {0}BelPosID")		' Parameter @BelPosID angeben
			strQry.Append(", {0}BelPosStID")		' Parameter @BelPosStID angeben

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}VersandeinheitFormatiert")	' Parameter @VersandeinheitFormatiert angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}PalID")
			strQry.Append(", {0}PalIDFormatiert")	' Parameter PalIDFormatiert angeben
			strQry.Append(", {0}RFID")	' Parameter RFID angeben
			strQry.Append(", {0}Langtext")	' Parameter Langtext angeben
			strQry.Append(", {0}Nettogewicht")	' Parameter Nettogewicht angeben
			strQry.Append(", {0}Bruttogewicht")  ' Parameter Bruttogewicht angeben
			strQry.Append(", {0}Taragewicht")  ' Parameter Taragewicht angeben
			strQry.Append(", {0}LagerplatzID")  ' Parameter LagerplatzID angeben
			strQry.Append(", {0}Lagerkennung")  ' Parameter Lagerkennung angeben

			' Appends ", {0}" followed by the field name for each palette user field found in
			' AbaPrintPaletten; UserFieldsFillCommand later binds the same subset in the same
			' order.
			UserFieldsSqlInsertCommandTemplate(palette.UserProperties, "AbaPrintPaletten", printEngine, strQry)

			' The result still contains the {0} placeholders; only the String.Format calls in the
			' builder turn it into real SQL.
			Return strQry.ToString
		End Function

		''' <summary>
		''' Fixed list with no user-defined fields, so this template needs no arguments and always
		''' gives nine columns.
		''' </summary>
		Private Shared Function PaletteFormatiertPrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}VersandeinheitFormatiert")	' Parameter @VersandeinheitFormatiert angeben
			strQry.Append(", {0}PalID")
			strQry.Append(", {0}PalIDFormatiert")	' Parameter PalIDFormatiert angeben

			Return strQry.ToString
		End Function

		''' <summary>
		''' Template for AbaPrintPalettenPos: the five shared columns, the position fields and then
		''' the position's user fields filtered against that table.
		''' </summary>
		Private Shared Function PalettePositionPrintSqlInsertCommandTemplate(ByVal palPos As PalettePosition, ByVal printEngine As PrintEngineBelegAbf) As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}StID")
			strQry.Append(", {0}ReferenzStID")
			strQry.Append(", {0}Stuecklistentyp")
			strQry.Append(", {0}StuecklistenAndruck")
			strQry.Append(", {0}Artikelnummer")	' Parameter @Artikelnummer angeben
			strQry.Append(", {0}AuspraegungID")
			strQry.Append(", {0}Bezeichnung1")
			strQry.Append(", {0}Bezeichnung2")
			strQry.Append(", {0}Menge")		' Parameter @Menge angeben
			strQry.Append(", {0}Mengeneinheit")
			strQry.Append(", {0}Langtext")

			' The position's user properties are checked against AbaPrintPalettenPos, not against
			' the palette table, because each print table has its own set of user columns.
			UserFieldsSqlInsertCommandTemplate(palPos.UserProperties, "AbaPrintPalettenPos", printEngine, strQry)

			Return strQry.ToString
		End Function

		''' <summary>
		''' Fixed list for AbaPrintPalettenPosCh; Versandeinheit, Belegjahr and StID identify the
		''' owning position, Charge and Menge the charge.
		''' </summary>
		Private Shared Function PalettePositionChargePrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}StID")
			strQry.Append(", {0}Charge")
			strQry.Append(", {0}Menge")		' Parameter @Menge angeben

			Return strQry.ToString
		End Function

		''' <summary>
		''' Fixed list for AbaPrintPalettenPosSn; one row is written for each serial number, with
		''' the same position triple as the other detail tables.
		''' </summary>
		Private Shared Function PalettePositionSerienNrPrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}StID")
			strQry.Append(", {0}SerienNr")		' Parameter SerienNr angeben

			Return strQry.ToString
		End Function

		''' <summary>
		''' Fixed list for a colli row; the colli-with-charge template uses the same table but puts
		''' Charge where this one has GRAI.
		''' </summary>
		Private Shared Function PalettePositionColliPrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}StID")

			strQry.Append(", {0}ColliID")		' Parameter ColliID angeben
			strQry.Append(", {0}GRAI")		' Parameter GRAI angeben
			strQry.Append(", {0}Menge")		' Parameter Menge angeben

			Return strQry.ToString
		End Function

		''' <summary>
		''' Fixed list for a colli row that also carries a charge; it leaves out GRAI, which
		''' PalettePositionColliChargePrintFillCommand does not bind.
		''' </summary>
		Private Shared Function PalettePositionColliChargePrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Versandeinheit")	' Parameter @Versandeinheit angeben
			strQry.Append(", {0}Belegjahr")
			strQry.Append(", {0}StID")

			strQry.Append(", {0}ColliID")		' Parameter ColliID angeben
			strQry.Append(", {0}Charge")		' Parameter Charge angeben
			strQry.Append(", {0}Menge")		' Parameter Menge angeben

			Return strQry.ToString
		End Function

		''' <summary>
		''' Template for AbaPrintLadungstraeger; VerursacherBezeichnung is derived at fill time from
		''' Verursacher and wirkung, not read from the load carrier.
		''' </summary>
		Private Shared Function LadungstraegerPrintSqlInsertCommandTemplate(ByVal lt As Integration.Paletten.ILadungstraeger, ByVal printEngine As PrintEngineBelegAbf) As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}BelID")		' Parameter @BelID angeben

			strQry.Append(", {0}Ladungstraeger")	' Parameter @Ladungstraeger angeben
			strQry.Append(", {0}Verursacher")
			strQry.Append(", {0}LadungstraegerBezeichnung")	' Parameter @LadungstraegerBezeichnung angeben
			strQry.Append(", {0}VerursacherBezeichnung")	' Parameter @VerursacherBezeichnung angeben
			strQry.Append(", {0}Anzahl")	' Parameter @Anzahl angeben
			strQry.Append(", {0}Breite")	' Parameter @Breite angeben
			strQry.Append(", {0}Gewicht")	' Parameter @Gewicht angeben
			strQry.Append(", {0}Hoehe")	' Parameter @Hoehe angeben
			strQry.Append(", {0}Lademeter")	' Parameter @Lademeter angeben
			strQry.Append(", {0}Laenge")	' Parameter @Laenge angeben
			strQry.Append(", {0}Artikelnummer")	' Parameter @Artikelnummer angeben
			strQry.Append(", {0}Matchcode")	' Parameter @Matchcode angeben

			' The load carrier's user properties are filtered against AbaPrintLadungstraeger
			' before they become columns.
			UserFieldsSqlInsertCommandTemplate(lt.UserProperties, "AbaPrintLadungstraeger", printEngine, strQry)

			Return strQry.ToString
		End Function

		Private Shared Function ChargePrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}Artikelnummer")	'Parameter @Artikelnummer angeben
			strQry.Append(", {0}Charge")		'Parameter @Charge angeben
			strQry.Append(", {0}Verfallsdatum")
			strQry.Append(", {0}FABelID")
			strQry.Append(", {0}BelID")		'Parameter @BelID angeben
			strQry.Append(", {0}BelPosIDs")
			strQry.Append(", {0}Positionsnummern")
			strQry.Append(", {0}Bezeichnung1")
			strQry.Append(", {0}Bezeichnung2")
			strQry.Append(", {0}Belegnummer")
			strQry.Append(", {0}ReferenzBelID")
			strQry.Append(", {0}Referenznummer")
			strQry.Append(", {0}Referenzzeichen")
			strQry.Append(", {0}LiefermengeBasis")
			strQry.Append(", {0}LiefermengeBasisME")
			strQry.Append(", {0}Liefermenge")
			strQry.Append(", {0}LiefermengeNks")
			strQry.Append(", {0}LiefermengeME")
			strQry.Append(", {0}Chargenmenge")
			strQry.Append(", {0}ChargenmengeME")
			strQry.Append(", {0}ChargenmengeBasis")
			strQry.Append(", {0}ChargenmengeBasisME")
			strQry.Append(", {0}ChargenmengeNks")
			strQry.Append(", {0}PalettennummernKurz")
			strQry.Append(", {0}PalettennummernLang")

			Return strQry.ToString
		End Function

		''' <summary>
		''' Insert columns for AbaPrintChargenAnalysen; besides the formatted values, Nks, Typ and
		''' Size are stored so that the print layout can interpret Istwert and Sollwert.
		''' </summary>
		Private Shared Function ChargenAnalysePrintSqlInsertCommandTemplate() As String
			Dim strQry As New System.Text.StringBuilder

			strQry.Append("{0}ConnID ")
			strQry.Append(", {0}ID")
			strQry.Append(", {0}InfodruckId")
			strQry.Append(", {0}InfodruckDatum")
			strQry.Append(", {0}DruckIndex")

			strQry.Append(", {0}BelID")		'Parameter @BelID angeben
			strQry.Append(", {0}BelPosID")		'Parameter @BelPosID angeben
			strQry.Append(", {0}BelPosStID")		'Parameter @BelPosStID angeben

			strQry.Append(", {0}Positionsnummer")	'Parameter @Positionsnummer angeben
			strQry.Append(", {0}Artikelnummer")	'Parameter @Artikelnummer angeben
			strQry.Append(", {0}Charge")		'Parameter @Charge angeben
			strQry.Append(", {0}AnalysenReferenz")
			strQry.Append(", {0}AnalysenID")
			strQry.Append(", {0}MerkmalID")
			strQry.Append(", {0}MerkmalBezeichnung")
			strQry.Append(", {0}MerkmalGruppe")
			strQry.Append(", {0}MerkmalGruppeBezeichnung")
			strQry.Append(", {0}Istwert")
			strQry.Append(", {0}Sollwert")
			strQry.Append(", {0}ToleranzAbsolutMin")
			strQry.Append(", {0}ToleranzAbsolutMax")
			strQry.Append(", {0}IstAusserToleranz")
			strQry.Append(", {0}Probendatum")
			strQry.Append(", {0}Bemerkungen")
			strQry.Append(", {0}Nks")
			strQry.Append(", {0}Typ")
			strQry.Append(", {0}Size")
			strQry.Append(", {0}IstwertOperator")

			Return strQry.ToString
		End Function

		''' <summary>
		''' Builds the SET list for the update branch. Text columns are extended with a ", "
		''' separator and quantities are summed; ISNULL treats a stored NULL as "" or 0, so the
		''' first addition does not turn the result into NULL.
		''' </summary>
		Private Shared Function ChargeSqlUpdateCommandText(ByVal stueckliste As Boolean) As String
			Dim result As New System.Text.StringBuilder
			' Example: stored BelPosIDs "101" and incoming @BelPosIDs "105" give "101, 105"; a
			' stored NULL or "" gives just "105".
			result.Append(" BelPosIDs = CASE WHEN ISNULL(BelPosIDs, '') = '' THEN @BelPosIDs ELSE BelPosIDs + ', ' + @BelPosIDs END")
			If Not stueckliste Then
				' Without Sortierung, position numbers are joined exactly like BelPosIDs, for
				' example "2" then "2, 4".
				result.Append(", Positionsnummern = CASE WHEN ISNULL(Positionsnummern, '') = '' THEN @Positionsnummern ELSE Positionsnummern + ', ' + @Positionsnummern END")
			Else
				' With Sortierung, each appended position number carries the bag's sort value in
				' brackets: a first call with 2 and 1 gives "2 (1)", and a second with 4 and 3
				' gives "2 (1), 4 (3)".
				result.Append(", Positionsnummern = CASE WHEN ISNULL(Positionsnummern, '') = '' THEN @Positionsnummern + ' (' + @Sortierung + ')'" & _
														" ELSE Positionsnummern + ', ' + @Positionsnummern + ' (' + @Sortierung + ')' END")
			End If
			' Example: stored ChargenmengeBasis 5 plus @ChargenmengeBasis 3 gives 8. The delivery
			' quantity columns such as LiefermengeBasis and Liefermenge are not in this SET list
			' and keep the first position's values.
			result.Append(", ChargenmengeBasis = ISNULL(ChargenmengeBasis, 0) + @ChargenmengeBasis")
			result.Append(", Chargenmenge = ISNULL(Chargenmenge, 0) + @Chargenmenge")
			' Palette numbers have a second guard: an empty incoming value leaves the stored list
			' as it is, so stored "P1" stays "P1" for "" and becomes "P1, P2" for "P2", without a
			' trailing separator.
			result.Append(", PalettennummernKurz = CASE WHEN ISNULL(PalettennummernKurz, '') = '' THEN @PalettennummernKurz ELSE CASE WHEN ISNULL(@PalettennummernKurz, '') = '' THEN PalettennummernKurz ELSE PalettennummernKurz + ', ' + @PalettennummernKurz END END")
			' Same two-level rule as PalettennummernKurz, applied to the long form of the palette
			' numbers.
			result.Append(", PalettennummernLang = CASE WHEN ISNULL(PalettennummernLang, '') = '' THEN @PalettennummernLang ELSE CASE WHEN ISNULL(@PalettennummernLang, '') = '' THEN PalettennummernLang ELSE PalettennummernLang + ', ' + @PalettennummernLang END END")

			Return result.ToString
		End Function

#End Region

#Region "Queries mit Werten füllen"

		''' <summary>
		''' Binds one parameter for each name that PalettePrintSqlInsertCommandTemplate produces
		''' with "@", in the same order; AppendInParameter takes the name without the @ prefix.
		''' </summary>
		Private Shared Sub PalettePrintFillCommand(ByVal palette As Palette, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			' ConnID, InfodruckId and InfodruckDatum come from the engine and are identical for
			' every row of one print run; ID is taken from currentTableItemIndex.
			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			' NextDruckIndex is called exactly once for each built command, so rows receive their
			' DruckIndex in the order their commands are built.
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			' A missing document gives BelID 0 rather than an omitted parameter, because the
			' column is always in the template.
			If printEngine.Beleg IsNot Nothing Then
				command.AppendInParameter("BelID", GetType(Int32), printEngine.Beleg.Handle)
			Else
				command.AppendInParameter("BelID", GetType(Int32), 0)
			End If
			If printEngine.BelegPosition IsNot Nothing Then
				command.AppendInParameter("BelPosID", GetType(Int32), printEngine.BelegPosition.Handle)
			Else
				command.AppendInParameter("BelPosID", GetType(Int32), 0)
			End If
			' BelPosStID is always bound as 0 for palette rows; only the charge analysis rows
			' receive a caller-supplied value.
			command.AppendInParameter("BelPosStID", GetType(Int32), 0)

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palette.Versandeinheit)
			' The raw Versandeinheit and its formatted text are both stored; formatting depends on
			' the client (Mandant), so it uses the engine's Mandant.
			Dim versandeinheitFormatiert As String = Paletten.BasicFunctions.FormatVersandeinheit(printEngine.Mandant, palette.Versandeinheit)
			command.AppendInParameter("VersandeinheitFormatiert", GetType(String), versandeinheitFormatiert)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palette.Belegjahr)
			command.AppendInParameter("PalID", GetType(System.Int32), palette.PalId)
			' The palette number is formatted through the same client-dependent helper, so PalID
			' and PalIDFormatiert can differ in their text.
			Dim palIDFormatiert As String = Paletten.BasicFunctions.FormatPalettennummer(printEngine.Mandant, palette.PalId)
			command.AppendInParameter("PalIDFormatiert", GetType(String), palIDFormatiert)
			command.AppendInParameter("RFID", GetType(String), palette.RFID)
			command.AppendInParameter("Langtext", GetType(String), palette.Langtext)
			command.AppendInParameter("Nettogewicht", GetType(Decimal), palette.Nettogewicht)
			command.AppendInParameter("Bruttogewicht", GetType(Decimal), palette.Bruttogewicht)
			command.AppendInParameter("Taragewicht", GetType(Decimal), palette.Taragewicht)
			command.AppendInParameter("LagerplatzID", GetType(Int32), palette.LagerplatzID)
			' Lagerkennung is not a palette property; it is looked up from the palette's
			' LagerplatzID for the engine's client.
			command.AppendInParameter("Lagerkennung", GetType(String), Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(printEngine.Mandant, palette.LagerplatzID))

			' Iterates the same UserProperties with the same table name as the template, so the
			' bound user parameters match the appended @ names.
			UserFieldsFillCommand(palette.UserProperties, "AbaPrintPaletten", printEngine, command)
		End Sub

		''' <summary>
		''' Binds the nine parameters of the formatted palette table directly from the caller's
		''' strings; nothing is formatted or looked up here.
		''' </summary>
		Private Shared Sub PalettePrintFormatiertFillCommand(ByVal nve As String, ByVal nveFormatted As String, ByVal palID As String, ByVal palIdFormatted As String, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			' Versandeinheit and PalID are bound as String here, while PalettePrintFillCommand
			' binds them as Int64 and Int32 from a Palette object.
			command.AppendInParameter("Versandeinheit", GetType(System.String), nve)
			command.AppendInParameter("VersandeinheitFormatiert", GetType(String), nveFormatted)
			command.AppendInParameter("PalID", GetType(System.String), palID)
			command.AppendInParameter("PalIDFormatiert", GetType(String), palIdFormatted)
		End Sub

		''' <summary>
		''' Binds the position row; every value except the five shared ones comes straight from the
		''' PalettePosition.
		''' </summary>
		Private Shared Sub PalettePositionPrintFillCommand(ByVal palPos As PalettePosition, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palPos.Versandeinheit)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palPos.Belegjahr)
			command.AppendInParameter("StID", GetType(System.Int16), palPos.StID)
			command.AppendInParameter("ReferenzStID", GetType(System.Int16), palPos.ReferenzStID)
			command.AppendInParameter("Stuecklistentyp", GetType(System.Int16), palPos.StuecklistenTyp)
			' StuecklistenAndruck is converted with CShort before binding, because the parameter
			' is declared as Int16.
			command.AppendInParameter("StuecklistenAndruck", GetType(System.Int16), CShort(palPos.StuecklistenAndruck))
			command.AppendInParameter("Artikelnummer", GetType(System.String), palPos.Artikelnummer)
			command.AppendInParameter("AuspraegungID", GetType(Int32), palPos.AuspraegungID)
			command.AppendInParameter("Bezeichnung1", GetType(String), palPos.Bezeichnung1)
			command.AppendInParameter("Bezeichnung2", GetType(String), palPos.Bezeichnung2)
			command.AppendInParameter("Menge", GetType(System.Decimal), palPos.Menge)
			command.AppendInParameter("Mengeneinheit", GetType(System.String), palPos.Mengeneinheit)
			command.AppendInParameter("Langtext", GetType(System.String), palPos.Langtext)

			' The user fields are filtered against AbaPrintPalettenPos, matching
			' PalettePositionPrintSqlInsertCommandTemplate.
			UserFieldsFillCommand(palPos.UserProperties, "AbaPrintPalettenPos", printEngine, command)
		End Sub

		''' <summary>
		''' Binds the charge-on-position row: the position triple ties it to the owning position,
		''' and Charge and Menge come from the charge.
		''' </summary>
		Private Shared Sub PalettePositionChargePrintFillCommand(ByVal palPos As PalettePosition, ByVal charge As belnetor.OfficeLine.Integration.Charge, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palPos.Versandeinheit)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palPos.Belegjahr)
			command.AppendInParameter("StID", GetType(System.Int16), palPos.StID)

			' The quantity bound is the charge's own Menge, not the position's total quantity.
			command.AppendInParameter("Charge", GetType(System.String), charge.Charge)
			command.AppendInParameter("Menge", GetType(System.Decimal), charge.Menge)

		End Sub

		''' <summary>
		''' Binds the serial number row; apart from the shared columns and the position triple, only
		''' the serial number string is stored.
		''' </summary>
		Private Shared Sub PalettePositionSerienNrPrintFillCommand(ByVal palPos As PalettePosition,
																   ByVal serienNr As SeriennummernEintrag,
																   ByVal printEngine As PrintEngineBelegAbf,
																   ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palPos.Versandeinheit)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palPos.Belegjahr)
			command.AppendInParameter("StID", GetType(System.Int16), palPos.StID)

			command.AppendInParameter("SerienNr", GetType(System.String), serienNr.Seriennummer)
		End Sub

		''' <summary>
		''' Binds the colli row; Menge comes from the colli here, while in the colli-with-charge
		''' variant it comes from the charge.
		''' </summary>
		Private Shared Sub PalettePositionColliPrintFillCommand(ByVal palPos As PalettePosition, ByVal colli As Integration.Colli, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palPos.Versandeinheit)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palPos.Belegjahr)
			command.AppendInParameter("StID", GetType(System.Int16), palPos.StID)

			' ColliID and GRAI identify the colli; GRAI is bound as text.
			command.AppendInParameter("ColliID", GetType(System.Int32), colli.ColliId)
			command.AppendInParameter("GRAI", GetType(System.String), colli.GRAI)
			command.AppendInParameter("Menge", GetType(System.Decimal), colli.Menge)

		End Sub

		''' <summary>
		''' Binds a colli row that carries a charge instead of a GRAI; it writes to the same table
		''' as the plain colli row.
		''' </summary>
		Private Shared Sub PalettePositionColliChargePrintFillCommand(ByVal palPos As PalettePosition,
																	   ByVal colli As Integration.Colli,
																	   ByVal charge As Integration.Charge,
																	   ByVal printEngine As PrintEngineBelegAbf,
																	   ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("Versandeinheit", GetType(System.Int64), palPos.Versandeinheit)
			command.AppendInParameter("Belegjahr", GetType(System.Int16), palPos.Belegjahr)
			command.AppendInParameter("StID", GetType(System.Int16), palPos.StID)

			command.AppendInParameter("ColliID", GetType(System.Int32), colli.ColliId)
			' Charge and Menge both come from the charge; the colli contributes only its ColliID.
			command.AppendInParameter("Charge", GetType(System.String), charge.Charge)
			command.AppendInParameter("Menge", GetType(System.Decimal), charge.Menge)

		End Sub

		''' <summary>
		''' Binds the load-carrier row. The parameter order here differs from the template
		''' (VerursacherBezeichnung is bound last), which is harmless because the command matches
		''' parameters by name in the SQL text.
		''' </summary>
		Private Shared Sub LadungstraegerPrintFillCommand(ByVal lt As Integration.Paletten.ILadungstraeger, ByVal printEngine As PrintEngineBelegAbf, ByVal wirkung As Short, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			' BelID falls back to 0 when the engine has no current document, as for palettes.
			If printEngine.Beleg IsNot Nothing Then
				command.AppendInParameter("BelID", GetType(System.Int32), printEngine.Beleg.Handle)
			Else
				command.AppendInParameter("BelID", GetType(System.Int32), 0)
			End If

			command.AppendInParameter("Ladungstraeger", GetType(System.String), lt.Kennzeichen)
			command.AppendInParameter("Verursacher", GetType(System.Int32), lt.Verursacher)
			command.AppendInParameter("LadungstraegerBezeichnung", GetType(System.String), lt.Bezeichnung)
			command.AppendInParameter("Anzahl", GetType(System.Int16), lt.Anzahl)
			command.AppendInParameter("Breite", GetType(System.Decimal), lt.Breite)
			command.AppendInParameter("Gewicht", GetType(System.Decimal), lt.Gewicht)
			command.AppendInParameter("Hoehe", GetType(System.Decimal), lt.Hoehe)
			command.AppendInParameter("Lademeter", GetType(System.Decimal), lt.Lademeter)
			command.AppendInParameter("Laenge", GetType(System.Decimal), lt.Laenge)
			command.AppendInParameter("Artikelnummer", GetType(System.String), lt.Artikelnummer)
			command.AppendInParameter("Matchcode", GetType(System.String), lt.Matchcode)
			' The caption starts empty, so any Verursacher value other than the three handled
			' cases is stored as "".
			Dim verursacherBez As String = ""

			' For zero or positive wirkung, each Verursacher gets its own caption: Automatik gives
			' CaptionLTAuto, Rueckgabe gives CaptionLTRueck and Lieferant gives CaptionLTLief.
			If wirkung >= 0 Then
				Select Case lt.Verursacher
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Automatik  'automatik
						verursacherBez = My.Resources.CaptionLTAuto
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Rueckgabe  'Rückgabe
						verursacherBez = My.Resources.CaptionLTRueck
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Lieferant  'Lieferant
						verursacherBez = My.Resources.CaptionLTLief
				End Select
			Else
				' For negative wirkung, the Rueckgabe and Lieferant captions are swapped and
				' Automatik keeps its own; for example, wirkung -1 with Verursacher Rueckgabe
				' yields CaptionLTLief.
				Select Case lt.Verursacher
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Automatik  'automatik
						verursacherBez = My.Resources.CaptionLTAuto
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Rueckgabe  'Rückgabe
						verursacherBez = My.Resources.CaptionLTLief
					Case Integration.Paletten.PalettenEnum.AbfLadungstraegerVerursacher.Lieferant  'Lieferant
						verursacherBez = My.Resources.CaptionLTRueck
				End Select
			End If

			' The caption is bound after the Select Case so that both branches feed the same
			' parameter.
			command.AppendInParameter("VerursacherBezeichnung", GetType(System.String), verursacherBez)

			UserFieldsFillCommand(lt.UserProperties, "AbaPrintLadungstraeger", printEngine, command)

		End Sub

		''' <summary>
		''' Beleg and BelegPosition are used here without a Nothing check, so this routine needs
		''' both to be set on the engine, unlike PalettePrintFillCommand.
		''' </summary>
		Private Shared Sub ChargePrintFillCommand(ByVal charge As ChargenEintrag, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("BelID", GetType(System.Int32), printEngine.Beleg.Handle)
			' The position handle is bound as text because the update branch joins it into the
			' comma-separated BelPosIDs list.
			command.AppendInParameter("BelPosIDs", GetType(String), printEngine.BelegPosition.Handle.ToString)
			command.AppendInParameter("Positionsnummern", GetType(String), printEngine.BelegPosition.Positionsnummer)
			' @Sortierung is bound only when the bag holds it, which matches the condition
			' ChargeSqlUpdateCommandText used to decide whether the SET text references it.
			If printEngine.Bag.ExistParameter("Sortierung") Then command.AppendInParameter("Sortierung", GetType(String), printEngine.Bag.StringValues("Sortierung"))
			command.AppendInParameter("Artikelnummer", GetType(System.String), printEngine.BelegPosition.Artikelnummer)
			command.AppendInParameter("Charge", GetType(System.String), charge.Charge)
			' Verfallsdatum and FABelID are not read from the charge directly; they are looked up
			' through the ChargenEintrag helpers with the client and the position's article
			' number.
			command.AppendInParameter("Verfallsdatum", GetType(System.DateTime), Integration.Extensions.ChargenEintrag.VerfallsdatumGet(charge, printEngine.Mandant, printEngine.BelegPosition.Artikelnummer))
			command.AppendInParameter("FABelID", GetType(System.Int32), Integration.Extensions.ChargenEintrag.FaBelIdGet(charge, printEngine.Mandant, printEngine.BelegPosition.Artikelnummer))
			command.AppendInParameter("Bezeichnung1", GetType(String), printEngine.BelegPosition.Bezeichnung1)
			command.AppendInParameter("Bezeichnung2", GetType(String), printEngine.BelegPosition.Bezeichnung2)
			' The document number is stored in its formatted form, together with the handle of the
			' reference document and its reference number and reference mark.
			command.AppendInParameter("Belegnummer", GetType(String), printEngine.Beleg.BelegnummerFormatiert)
			command.AppendInParameter("ReferenzBelID", GetType(System.Int32), printEngine.Beleg.HandleReferenzbeleg)
			command.AppendInParameter("Referenznummer", GetType(String), printEngine.Beleg.Referenznummer)
			command.AppendInParameter("Referenzzeichen", GetType(String), printEngine.Beleg.Referenzzeichen)

			command.AppendInParameter("LiefermengeBasis", GetType(System.Decimal), printEngine.BelegPosition.MengeBasis)
			command.AppendInParameter("LiefermengeBasisME", GetType(String), printEngine.BelegPosition.BasisMengeneinheit)
			' ChargenmengeBasis takes the charge's own quantity, while LiefermengeBasis takes the
			' whole position's base quantity; only ChargenmengeBasis is summed when the row
			' already exists.
			command.AppendInParameter("ChargenmengeBasis", GetType(Decimal), charge.Menge)
			command.AppendInParameter("ChargenmengeBasisME", GetType(String), printEngine.BelegPosition.BasisMengeneinheit)

			' The remaining values come from the engine's Bag. A missing key binds "" or 0 rather
			' than skipping the parameter, because every one of these names is in the insert list.
			If printEngine.Bag.ExistParameter("LiefermengeME") Then
				command.AppendInParameter("LiefermengeME", GetType(String), printEngine.Bag.StringValues("LiefermengeME"))
			Else
				command.AppendInParameter("LiefermengeME", GetType(String), "")
			End If

			If printEngine.Bag.ExistParameter("ChargenmengeME") Then
				command.AppendInParameter("ChargenmengeME", GetType(String), printEngine.Bag.StringValues("ChargenmengeME"))
			Else
				command.AppendInParameter("ChargenmengeME", GetType(String), "")
			End If

			If printEngine.Bag.ExistParameter("Liefermenge") Then
				command.AppendInParameter("Liefermenge", GetType(Decimal), printEngine.Bag.DecimalValues("Liefermenge"))
			Else
				command.AppendInParameter("Liefermenge", GetType(Decimal), 0)
			End If

			If printEngine.Bag.ExistParameter("LiefermengeNks") Then
				command.AppendInParameter("LiefermengeNks", GetType(Short), printEngine.Bag.ShortValues("LiefermengeNks"))
			Else
				command.AppendInParameter("LiefermengeNks", GetType(Short), 0)
			End If

			' A missing Chargenmenge binds 0, so in the update branch the stored sum stays
			' unchanged for that call.
			If printEngine.Bag.ExistParameter("Chargenmenge") Then
				command.AppendInParameter("Chargenmenge", GetType(Decimal), printEngine.Bag.DecimalValues("Chargenmenge"))
			Else
				command.AppendInParameter("Chargenmenge", GetType(Decimal), 0)
			End If

			If printEngine.Bag.ExistParameter("ChargenmengeNks") Then
				command.AppendInParameter("ChargenmengeNks", GetType(Short), printEngine.Bag.ShortValues("ChargenmengeNks"))
			Else
				command.AppendInParameter("ChargenmengeNks", GetType(Short), 0)
			End If

			' An empty PalettennummernKurz from a missing key lets the update branch keep the
			' stored palette list unchanged.
			If printEngine.Bag.ExistParameter("PalettennummernKurz") Then
				command.AppendInParameter("PalettennummernKurz", GetType(String), printEngine.Bag.StringValues("PalettennummernKurz"))
			Else
				command.AppendInParameter("PalettennummernKurz", GetType(String), "")
			End If

			If printEngine.Bag.ExistParameter("PalettennummernLang") Then
				command.AppendInParameter("PalettennummernLang", GetType(String), printEngine.Bag.StringValues("PalettennummernLang"))
			Else
				command.AppendInParameter("PalettennummernLang", GetType(String), "")
			End If

		End Sub

		''' <summary>
		''' Binds an analysis row. Like ChargePrintFillCommand, it reads Beleg and BelegPosition
		''' without a Nothing check, so both must be set on the engine.
		''' </summary>
		Private Shared Sub ChargenAnalysePrintFillCommand(ByVal chargenAnalyse As dalnoViaAnalyse, ByVal belPosStID As Integer, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			Call command.AppendInParameter("ConnID", GetType(System.Int32), printEngine.ConnectionID)
			Call command.AppendInParameter("ID", GetType(System.Int16), printEngine.currentTableItemIndex)
			Call command.AppendInParameter("InfodruckId", GetType(System.Int32), printEngine.InfodruckID)
			Call command.AppendInParameter("InfodruckDatum", GetType(System.DateTime), printEngine.InfodruckDatum)
			Call command.AppendInParameter("DruckIndex", GetType(System.Int16), printEngine.NextDruckIndex())

			command.AppendInParameter("BelID", GetType(System.Int32), printEngine.Beleg.Handle)
			command.AppendInParameter("BelPosID", GetType(System.Int32), printEngine.BelegPosition.Handle)
			' BelPosStID is the only position-level ID supplied by the caller instead of the
			' engine.
			command.AppendInParameter("BelPosStID", GetType(System.Int32), belPosStID)

			command.AppendInParameter("Positionsnummer", GetType(System.String), printEngine.BelegPosition.Positionsnummer)
			'Romeo 68271: Falsche Analysemerkmal auf Wareneingang zugeordnet	' Analyse Artikelnummer statt BelegPosition
			command.AppendInParameter("Artikelnummer", GetType(System.String), chargenAnalyse.Artikelnummer)
			' The analysis's Charge and Artikelnummer, together with AnalysenID, are also key
			' values of the IF NOT EXISTS test, so they decide whether the row is skipped.
			command.AppendInParameter("Charge", GetType(System.String), chargenAnalyse.Charge)
			' Any reference that contains the substring "EMPTY" is stored as an empty string;
			' String.Contains compares case-sensitively.
			If Not chargenAnalyse.AnalysenReferenz.Contains("EMPTY") Then
				command.AppendInParameter("AnalysenReferenz", GetType(System.String), chargenAnalyse.AnalysenReferenz)
			Else
				command.AppendInParameter("AnalysenReferenz", GetType(System.String), "")
			End If
			' AnalysenID completes the existence key; MerkmalID is stored but is not part of that
			' key.
			command.AppendInParameter("AnalysenID", GetType(System.Int32), chargenAnalyse.AnalysenID)
			command.AppendInParameter("MerkmalID", GetType(System.Int32), chargenAnalyse.MerkmalID)

			' The Merkmal caption is taken in the document's language when the Merkmal has an
			' entry for it, and otherwise from the analysis's own Bezeichnung.
			If chargenAnalyse.abaAnalysenMerkmal.Bezeichnungen.ContainsKey(printEngine.Beleg.Sprache) Then
				command.AppendInParameter("MerkmalBezeichnung", GetType(String), chargenAnalyse.abaAnalysenMerkmal.Bezeichnungen(printEngine.Beleg.Sprache))
			Else
				command.AppendInParameter("MerkmalBezeichnung", GetType(String), chargenAnalyse.Bezeichnung)
			End If

			command.AppendInParameter("MerkmalGruppe", GetType(System.Int32), chargenAnalyse.MerkmalGruppe)

			' The group caption is looked up for the client and the document language from the
			' numeric MerkmalGruppe bound just above.
			command.AppendInParameter("MerkmalGruppeBezeichnung", GetType(String), Chargen.BasicFunctions.AnalysenMerkmalGruppeBezeichnung(printEngine.Mandant, chargenAnalyse.MerkmalGruppe, printEngine.Beleg.Sprache))

			' Istwert, Sollwert and the tolerance limits are stored as text already formatted by
			' the analysis, not as numbers.
			command.AppendInParameter("Istwert", GetType(System.String), chargenAnalyse.IstwertFormatiert())
			command.AppendInParameter("Sollwert", GetType(System.String), chargenAnalyse.SollwertFormatiert())
			command.AppendInParameter("ToleranzAbsolutMin", GetType(System.String), chargenAnalyse.ToleranzAbsolutMinFormatiert())
			command.AppendInParameter("ToleranzAbsolutMax", GetType(System.String), chargenAnalyse.ToleranzAbsolutMaxFormatiert())
			' IstAusserToleranz is bound as Boolean, and Probendatum takes the analysis's Datum.
			command.AppendInParameter("IstAusserToleranz", GetType(Boolean), chargenAnalyse.IstAusserToleranz)
			command.AppendInParameter("Probendatum", GetType(System.DateTime), chargenAnalyse.Datum)
			command.AppendInParameter("Bemerkungen", GetType(System.String), chargenAnalyse.Bemerkungen)
			command.AppendInParameter("Nks", GetType(System.Int16), chargenAnalyse.abaAnalysenMerkmal.Nks)

			' Typ stores the Merkmal's Type enum as its numeric value; Nks and Size are bound next
			' to it as Int16.
			command.AppendInParameter("Typ", GetType(System.Int16), CInt(chargenAnalyse.abaAnalysenMerkmal.Type))
			command.AppendInParameter("Size", GetType(System.Int16), chargenAnalyse.abaAnalysenMerkmal.Size)
			command.AppendInParameter("IstwertOperator", GetType(System.String), chargenAnalyse.IstwertOperator)

		End Sub

#End Region

#Region "Benutzerdefinierte Felder"

		''' <summary>
		''' Appends ", {0}" and then the field name for each user field present in the given print
		''' table. The name goes into the SQL text directly and follows the placeholder, so it
		''' becomes the column name and, once formatted with "@", the parameter name as well.
		''' </summary>
		Private Shared Sub UserFieldsSqlInsertCommandTemplate(ByVal userProperties As UserDefinedFieldCollection, ByVal tablename As String, ByVal printEngine As PrintEngineBelegAbf, ByVal qry As System.Text.StringBuilder)

			For Each userField As UserDefinedField In userProperties
				' Nur Felder, die in der Drucktabelle vorhanden sind
				If Not printEngine.PrintTableFieldExists(tablename, userField.Name) Then Continue For

				' For example, a field named Farbe adds ", {0}Farbe", which becomes ", Farbe" in
				' the column list and ", @Farbe" in the value list.
				qry.Append(", {0}")
				qry.Append(userField.Name)
			Next

		End Sub

		Private Shared Sub UserFieldsFillCommand(ByVal userProperties As UserDefinedFieldCollection, ByVal tablename As String, ByVal printEngine As PrintEngineBelegAbf, ByVal command As IGenericCommand)

			For Each userField As UserDefinedField In userProperties
				' Nur Felder, die in der Drucktabelle vorhanden sind
				If Not printEngine.PrintTableFieldExists(tablename, userField.Name) Then Continue For

				Select Case userField.Typ
					' Boolean and Short user fields are both bound as Short through
					' ConversionHelper.ToInt16.
					Case UserDefinedFieldType.Boolean, UserDefinedFieldType.Short
						' A value of Nothing or DBNull becomes DBNull for a nullable field and the
						' field's DefaultValue otherwise; the Integer, Decimal and String cases
						' below follow the same rule.
						If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
							If userField.IsNullable Then
								command.AppendInParameter(userField.Name, GetType(Short), DBNull.Value)
							Else
								command.AppendInParameter(userField.Name, GetType(Short), userField.DefaultValue)
							End If
						Else
							command.AppendInParameter(userField.Name, GetType(Short), ConversionHelper.ToInt16(userField.Value))
						End If

					' Integer fields convert through ToInt32 and are bound as Integer.
					Case UserDefinedFieldType.Integer
						If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
							If userField.IsNullable Then
								command.AppendInParameter(userField.Name, GetType(Integer), DBNull.Value)
							Else
								command.AppendInParameter(userField.Name, GetType(Integer), userField.DefaultValue)
							End If
						Else
							command.AppendInParameter(userField.Name, GetType(Integer), ConversionHelper.ToInt32(userField.Value))
						End If

					' Decimal fields convert through ToDecimal; the default value is passed on as
					' stored in the field.
					Case UserDefinedFieldType.Decimal
						If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
							If userField.IsNullable Then
								command.AppendInParameter(userField.Name, GetType(Decimal), DBNull.Value)
							Else
								command.AppendInParameter(userField.Name, GetType(Decimal), userField.DefaultValue)
							End If
						Else
							command.AppendInParameter(userField.Name, GetType(Decimal), ConversionHelper.ToDecimal(userField.Value))
						End If

					' Dates use DateTimeHelper.IsValidDate instead of a null test, so any value it
					' rejects, not only Nothing or DBNull, falls back to DBNull or DefaultValue.
					Case UserDefinedFieldType.Date
						If Not DateTimeHelper.IsValidDate(userField.Value) Then
							If userField.IsNullable Then
								command.AppendInParameter(userField.Name, GetType(DateTime), DBNull.Value)
							Else
								command.AppendInParameter(userField.Name, GetType(DateTime), userField.DefaultValue)
							End If
						Else
							command.AppendInParameter(userField.Name, GetType(DateTime), ConversionHelper.ToDateTime(userField.Value))
						End If

					' String fields follow the same null rule and are otherwise converted with
					' ConversionHelper.ToString before binding.
					Case UserDefinedFieldType.String
						If userField.Value Is DBNull.Value Or userField.Value Is Nothing Then
							If userField.IsNullable Then
								command.AppendInParameter(userField.Name, GetType(String), DBNull.Value)
							Else
								command.AppendInParameter(userField.Name, GetType(String), userField.DefaultValue)
							End If
						Else
							command.AppendInParameter(userField.Name, GetType(String), ConversionHelper.ToString(userField.Value))
						End If
				End Select
			Next

		End Sub

#End Region

	End Class
End Namespace
