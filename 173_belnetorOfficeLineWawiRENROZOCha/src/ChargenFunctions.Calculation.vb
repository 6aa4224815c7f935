' Calculates batch (charge) data for articles: it makes a batch number under the article's
' numbering rule, derives delivery-stage dates from dwell times, expands an article's bill of
' materials, and copies analysis characteristics onto a batch. Batch numbers are checked against
' existing batches and drawn again from a counter queue until one is free. Stage dates come from
' article columns and run either forward from the production date or backward from the expiry
' date. Two analysis-copy variants share the same filter and interval-counter logic: one builds
' and saves each record itself, and the other hands the query and the insert to
' ChargenAnalysenDataProvider.
Imports System.Collections.Generic
Imports System.Reflection

Imports System.Text

Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.Chargen

Imports belnetor.RENROZO.Chargen
Imports belnetor.RENROZO.Chargen.Analysen

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.abaTools

Partial Public Class ChargenFunctions

#Region "Calculation"


#Region "numerische chargen"

	''' <summary>
	''' Returns a batch number for the Standard and Artikel rules. The Extern, IctGenerica and
	''' Cardtec rules return an empty string without drawing a number. An unknown rule sets cancel,
	''' logs an error, and also returns an empty string. The done flag tells the caller whether the
	''' number is complete; cancel and errors carry failures back to the caller.
	''' </summary>
	Private Shared Function CreateChargeNumerischeRegel(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, _
	ByVal auspraegungId As Integer,
	ByVal chargeDefault As String, _
	ByVal chargennummerRegel As abaEnumChargen.ChargennummerRegelnArtikel, _
	ByVal chargenPraefix As String, _
	ByVal chargenSuffix As String, _
	ByRef done As Boolean, ByRef cancel As Boolean, _
	ByRef errors As ApplicationStateInfo) As String

		' Starts empty, so every early Return in the Select hands back String.Empty.
		Dim result As String = String.Empty
		Dim numericOk As Boolean
		Dim cleanNumericCharge As String
		Dim cnrQueueName As String
		Dim chargeNr As String

		Try
			Select Case chargennummerRegel
				Case abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelExtern

					' charge bereits angegeben --> alles koscher

				Case abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelStandard,
					 abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelArtikel

					If chargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelArtikel Then
						' The Artikel rule works only when mandant property 250203833 reads as 2.
						' With any other value the method returns empty here and skips both the
						' generation step and the duplicate check.
						If Not (ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203833, 0)) = 2) Then
							Return result
						End If
					End If

					' numeric charge generation

					' check whether the generated charge will be numeric

					numericOk = True
					done = False
					' The proposed default is accepted only if it still counts as numeric after
					' its prefix and suffix are removed. A null or empty default goes straight to
					' the queue.
					cleanNumericCharge = chargeDefault
					If Info.IsNullOrEmpty(cleanNumericCharge) Then numericOk = False

					If numericOk Then

						' remove 'praefix' und 'suffix' from proposed charge id

						If Not Info.IsNullOrEmpty(chargenPraefix) Then

							' Both the prefix and the suffix are matched against the full default,
							' and the stripping is applied to the running value. Example: prefix
							' "CH-", suffix "-X" and default "CH-123-X" become "123-X" here and
							' then "123" at the suffix step, which passes IsNumeric.
							If Not Left(chargeDefault, Len(chargenPraefix)) = chargenPraefix Then
								numericOk = False
							Else
								cleanNumericCharge = Right(cleanNumericCharge, Len(cleanNumericCharge) - Len(chargenPraefix))
							End If

						End If
						If numericOk Then
							If Not Info.IsNullOrEmpty(chargenSuffix) Then
								' With the same example, Right("CH-123-X", 2) = "-X" matches, and
								' Left("123-X", 5 - 2) leaves "123". A default such as "AB-123-X"
								' has already failed the prefix test and never reaches this check.
								If Not Right(chargeDefault, Len(chargenSuffix)) = chargenSuffix Then
									numericOk = False
								Else
									cleanNumericCharge = Left(cleanNumericCharge, Len(cleanNumericCharge) - Len(chargenSuffix))
								End If
							End If
						End If

						' Only a non-empty remainder that passes IsNumeric sets done. Text such as
						' "12A" clears numericOk, so a number is drawn from the queue instead.
						If numericOk And Not Info.IsNullOrEmpty(cleanNumericCharge) And IsNumeric(cleanNumericCharge) Then
							done = True
						Else
							numericOk = False
						End If

					End If

					' When the default qualified, no number is drawn here and done stays True.
					If Not (done And numericOk) Then
						' numeric charge has not been inserted by user or not  according to selected style or simply does not exist
						' return next free number from queue:
						result = ""
						If chargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelArtikel Then

							' The Artikel rule draws from one shared queue named "Charge_*" and
							' wraps the number in mandant properties 250203834 and 250203835.
							' Under the Standard rule each article has its own queue, for example
							' "Charge_4711" for article 4711.
							cnrQueueName = "Charge_*"
							result = CStr(BasicFunctions.GetChargenTan(man, cnrQueueName, 1))
							result = man.PropertyManager.GetValue(250203834, "").ToString() & result & man.PropertyManager.GetValue(250203835, "").ToString()

						Else

							cnrQueueName = "Charge_" & artikel
							result = CStr(BasicFunctions.GetChargenTan(man, cnrQueueName, 1))

						End If

						' The article's own prefix and suffix are added last, so under the Artikel
						' rule they enclose the mandant-level wrapping.
						If Not Info.IsNullOrEmpty(chargenPraefix) Then result = chargenPraefix & result
						If Not Info.IsNullOrEmpty(chargenSuffix) Then result = result & chargenSuffix

						' neue Chargennummer ist nun generiert. 
						done = True	' numeric standard generation of chargennummer has been finished
						numericOk = True

					End If

				Case abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelIctGenerica,
					 abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelCardtec
					' won't be treated here ...
					Return result

				' An unrecognised rule adds error 5100 with the source "Class::Method" and sets
				' cancel. The cancel flag skips the duplicate check and makes the method return an
				' empty string.
				Case Else
					Dim sMsg As String
					sMsg = basNLSConst.LoadResString(1012)
					errors.AppendErrorWithSource(5100, StringHelper.ReplaceString(basNLSConst.LoadResString(1009), sMsg), _
						MethodBase.GetCurrentMethod().ReflectedType.Name & "::" & MethodBase.GetCurrentMethod().Name)
					cancel = True
			End Select

			' Only the two numeric rules are checked for existing batches. The Extern, IctGenerica
			' and Cardtec rules never reach ChargeExist.
			If Not cancel Then
				If chargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelStandard _
				Or chargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerRegelArtikel Then

					' The duplicate check covers both an accepted user number and a
					' queue-generated one. On a hit, the whole rule runs again without the
					' default after done and numericOk are reset, so the queue draws a new
					' number. The recursion ends only once
					' ChargeExist reports the number as free, and a cancel set inside it
					' propagates back through the ByRef flag.
					If BasicFunctions.ChargeExist(man, artikel, auspraegungId, result) Then

						' generated or customerized 'numeric' charge is already in use, generate an other one
						' by starting over: clear flag 'done' and call recursive to generate new special charge
						done = False
						numericOk = False
						result = CreateChargeNumerischeRegel(man, artikel, auspraegungId, String.Empty, chargennummerRegel, chargenPraefix, chargenSuffix, done, cancel, errors)
					End If
				End If
			End If

			' A cancel raised anywhere, including inside a recursive call, wins over any number
			' already built.
			If Not cancel Then
				Return result
			Else
				Return String.Empty
			End If

		Catch
			Throw
		End Try
	End Function
#End Region


#Region "Ausliefertermine berechnen"

	''' <summary>
	''' Fills the four ByRef stage dates from the article's dwell-time columns. When the article row
	''' is missing, the mode is Off, or all four dwell values are empty, the method exits and leaves
	''' the caller's dates unchanged.
	''' </summary>
	Private Shared Sub ChargeCalcAusliefertermine(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal produktionsdatum As Date, ByVal verfallsdatum As Date, _
	ByRef hersteller As Date, ByRef zentrallager As Date, ByRef verkaufsstelle As Date, ByRef endverbraucher As Date)

		Const USER_VerweildauerModus As String = "USER_VerweildauerModus"
		Const USER_VerweildauerHersteller As String = "USER_VerweildauerHersteller"
		Const USER_VerweildauerZentrallager As String = "USER_VerweildauerZentrallager"
		Const USER_VerweildauerVerkaufsstelle As String = "USER_VerweildauerVerkaufsstelle"
		Const USER_VerweildauerEndverbraucher As String = "USER_VerweildauerEndverbraucher"

		' These locals keep their defaults when no article row is found. Mode Off then ends the
		' method at the first check.
		Dim verweildauerModus As abaEnum.VerweildauerModes = abaEnum.VerweildauerModes.VerweildauerModeOff
		Dim verweildauerHersteller As Integer, verweildauerZentrallager As Integer, verweildauerVerkaufsstelle As Integer, verweildauerEndverbraucher As Integer
		Dim sql As StringBuilder
		Dim calcDays As Integer
		Dim calcDatumEinheit As String

		Try
			'-- check mandatory parameters
			If Info.IsNullOrEmpty(artikel) Then _
				Throw New System.ArgumentNullException("Artikelnummer")

			'-- read required article information
			sql = New StringBuilder()
			sql.AppendFormat("SELECT {0}", USER_VerweildauerModus)
			sql.AppendFormat(", {0}", USER_VerweildauerHersteller)
			sql.AppendFormat(", {0}", USER_VerweildauerZentrallager)
			sql.AppendFormat(", {0}", USER_VerweildauerVerkaufsstelle)
			sql.AppendFormat(", {0}", USER_VerweildauerEndverbraucher)
			' The article row is read by mandant and article number with ReadUncommitted. The
			' query reads all five columns in one pass.
			sql.AppendFormat(" FROM ELBELORArtikel WITH (ReadUncommitted) WHERE Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikel))

			Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())

				If reader.Read Then

					' The mode column is read as a 16-bit integer and cast to the enum. The four
					' dwell columns are read as 32-bit day counts.
					verweildauerModus = CType(reader.GetInt16(USER_VerweildauerModus), abaEnum.VerweildauerModes)
					verweildauerHersteller = reader.GetInt32(USER_VerweildauerHersteller)
					verweildauerZentrallager = reader.GetInt32(USER_VerweildauerZentrallager)
					verweildauerVerkaufsstelle = reader.GetInt32(USER_VerweildauerVerkaufsstelle)
					verweildauerEndverbraucher = reader.GetInt32(USER_VerweildauerEndverbraucher)

				End If
			End Using

			calcDays = 0
			' "d" makes every DateAdd below add whole days.
			calcDatumEinheit = "d"

			If verweildauerModus = abaEnum.VerweildauerModes.VerweildauerModeOff Then
				Exit Sub
			ElseIf Info.IsNullOrEmpty(verweildauerHersteller) _
			And Info.IsNullOrEmpty(verweildauerZentrallager) _
			And Info.IsNullOrEmpty(verweildauerVerkaufsstelle) _
			And Info.IsNullOrEmpty(verweildauerEndverbraucher) Then
				Exit Sub
			End If

			' Forward mode adds running totals to the production date. With dwell days 10, 5, 7
			' and 20, the four dates fall 10, 15, 22 and 42 days after production.
			If verweildauerModus = abaEnum.VerweildauerModes.VerweildauerMode Then
				' produktions- bzw. wareneingangsdatum 
				' Produktionsdatum + Verweildauer bis zum Auslieferungsdatum (ab Produktion)
				'Produktionsdatum + {Verweildauer Hersteller} + {Verweildauer Zentrallager} > speichern im "Feld Zentrallagerdatum"
				'Produktionsdatum + {Verweildauer Hersteller} + {Verweildauer Zentrallager} + {Verweildauer Verkaufsstelle} > speichern im "Feld Verkaufsstellendatum"
				'Produktionsdatum + {Verweildauer Hersteller} + {Verweildauer Zentrallager} + {Verweildauer Verkaufsstelle} + {Verweildauer Endverbraucher} > speichern im "Feld Endverbraucherdatum"

				'bei Modus "Verweildauer abhängig von Produktionsdatum" wird ab Wareneingang berechnet

				calcDays = verweildauerHersteller
				' Hersteller gets only its own dwell time. Each later stage adds the next dwell
				' time to the previous sum.
				hersteller = DateAdd(calcDatumEinheit, CDbl(calcDays), CType(produktionsdatum, Date))

				calcDays = verweildauerHersteller + verweildauerZentrallager
				zentrallager = DateAdd(calcDatumEinheit, CDbl(calcDays), CType(produktionsdatum, Date))

				calcDays = verweildauerHersteller + verweildauerZentrallager + verweildauerVerkaufsstelle
				verkaufsstelle = DateAdd(calcDatumEinheit, CDbl(calcDays), CType(produktionsdatum, Date))

				calcDays = verweildauerHersteller + verweildauerZentrallager + verweildauerVerkaufsstelle + verweildauerEndverbraucher
				endverbraucher = DateAdd(calcDatumEinheit, CDbl(calcDays), CType(produktionsdatum, Date))

			ElseIf verweildauerModus = abaEnum.VerweildauerModes.RestlaufzeitMode Then
				' Fixes Verfallsdatum (ausgehend von Benutzerselektion)
				'bei Modus "Restlaufzeit" wird abwärts berechnet ab Verfallsdatum

				' Hersteller = Verfallsdatum - (Verweildauer Hersteller + Verweildauer Zentrallager + Verweildauer Verkaufsstelle + Verweildauer Endverbraucher)
				' Zentrallag = Verfallsdatum - (Verweildauer Zentrallager + Verweildauer Verkaufsstelle + Verweildauer Endverbraucher)
				' Verkaufsst = Verfallsdatum - (Verweildauer Verkaufsstelle + Verweildauer Endverbraucher)
				' Endverbrauch = Verfallsdatum - Verweildauer Endverbraucher

				' Hersteller <- Verfallsdatum
				calcDays = verweildauerHersteller + verweildauerZentrallager + verweildauerVerkaufsstelle + verweildauerEndverbraucher
				' Backward mode subtracts the suffix sums from the expiry date. With the same 10,
				' 5, 7 and 20, Hersteller falls 42 days before expiry, then 32, 27 and 20 days
				' before expiry for the next three stages.
				hersteller = DateAdd(calcDatumEinheit, CDbl(calcDays * -1), CType(verfallsdatum, Date))

				' Zentrallager <- Verfallsdatum
				calcDays = verweildauerZentrallager + verweildauerVerkaufsstelle + verweildauerEndverbraucher
				zentrallager = DateAdd(calcDatumEinheit, CDbl(calcDays * -1), CType(verfallsdatum, Date))

				' Verkaufsstelle <- Verfallsdatum
				calcDays = verweildauerVerkaufsstelle + verweildauerEndverbraucher
				verkaufsstelle = DateAdd(calcDatumEinheit, CDbl(calcDays * -1), CType(verfallsdatum, Date))

				' Endverbraucher <- Verfallsdatum
				calcDays = verweildauerEndverbraucher
				' Endverbraucher needs only its own dwell time, because it is the stage closest to
				' expiry.
				endverbraucher = DateAdd(calcDatumEinheit, CDbl(calcDays * -1), CType(verfallsdatum, Date))

			End If

		Catch
			Throw
		End Try
	End Sub

#End Region

#End Region


#Region "Artikel Stückliste"

	''' <summary>
	''' Each thread holds its own set of the articles on the current expansion path. The field
	''' starts as Nothing on each thread, so it is created lazily on first use.
	''' </summary>
	<System.ThreadStatic()> Private Shared stuecklistePfad As HashSet(Of String)

	''' <summary>
	''' Walks the bill of materials depth-first and appends each component to stueckliste before
	''' expanding that component with AuspraegungID 0. Only the current path is tracked, so a
	''' component that appears under several parents is added each time it appears. Errors are
	''' reported through Bfct.CatchException, and the walk ends early with the list it has built so
	''' far.
	''' </summary>
	Private Shared Sub ArtikelGetStueckliste(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal stueckliste As Collection)

		Dim imPfad As Boolean = False
		Try
			If Info.IsNullOrEmpty(artikel) Then Exit Sub
			If stueckliste Is Nothing Then Exit Sub
			' Article numbers are compared ordinally and without regard to case, so "k12" and
			' "K12" count as the same node.
			If stuecklistePfad Is Nothing Then stuecklistePfad = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			' Add returns False when the article is already on the path, which ends a cycle such
			' as K12 -> K21000 -> K12.
			If Not stuecklistePfad.Add(artikel) Then Exit Sub
			' Marks that this call added the article, so only this call removes it in Finally.
			imPfad = True

			Dim stuecklistenArtikel As String
			Dim sql As StringBuilder
			sql = New StringBuilder
			sql.Append("SELECT Element FROM ELBELORArtikelStueckliste WITH (ReadUncommitted)")
			sql.AppendFormat(" WHERE (Mandant = {0})", man.Id)
			sql.AppendFormat(" AND (Stueckliste = {0})", SqlStrings.ToSqlString(artikel))
			sql.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
			' Sortierung keeps the components in their defined order within each level.
			sql.Append(" ORDER BY ""Sortierung""")

			Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
				Do While reader.Read()
					stuecklistenArtikel = reader.GetString("Element")
					stueckliste.Add(stuecklistenArtikel)

					' an article already on the current path is not expanded again
					' sample: K12 mit K21000; K21000 mit K12 -> Rekursion

					ArtikelGetStueckliste(man, stuecklistenArtikel, 0, stueckliste)
				Loop
			End Using

		Catch ex As Exception
			Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
		Finally
			' Removing the article on the way back lets another branch expand it again. Only true
			' cycles along a single path are cut.
			If imPfad Then stuecklistePfad.Remove(artikel)
		End Try

	End Sub

#End Region


#Region "Analysenmerkmale"


	''' <summary>
	''' copy analysenmerkmale from article master data or from konto values to charge values
	''' </summary>
	''' <param name="mode">articleMasterData | kontoValues</param>
	''' <param name="referenz">[optional] retrieve article masterdata and kontovalues with reference. default: EMPTY</param>
	Private Shared Sub AnalysenMerkmaleCopyValues_62(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
													 ByVal artikel As String,
													 ByVal auspraegungId As Integer,
													 ByVal charge As String,
													 ByVal kto As String,
													 ByVal wiederholungsId As Integer,
													 ByVal wiederholungsTyp As abaWiederholungsTyp,
													 ByVal probenPalette As String,
													 ByVal probenQuelle As String,
													 ByVal mode As abaEnum.AnalysenCopyModes,
													 Optional ByVal referenz As String = "EMPTY")

		' Creates one batch analysis record for each qualifying characteristic read from article
		' or account master data, saves each record at once, and rethrows any failure.
		Dim withReference As Boolean
		Dim merkmalsId As Integer
		Dim merkmalsTyp As obvetorEnum.olUserType
		Dim ok As Boolean
		Dim isNullable As Boolean
		Dim existiert As Boolean
		Dim Analysenmerkmale As IGenericCommand = Nothing
		Dim intervall As Short

		If mode <> abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel _
		   AndAlso mode <> abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto _
		Then
			' Modus nicht unterstützt
			Throw New NotSupportedException(String.Format("Der Modus '{0}' wird nicht unterstützt!", mode))
		End If

		Try
			' Parametervorbereitung / Validierung
			If Info.IsNullOrEmpty(artikel) Then Throw New System.ArgumentNullException("Artikelnummer")
			If Info.IsNullOrEmpty(charge) Then Throw New System.ArgumentNullException("Charge")
			' Normalises referenz. An empty value becomes "EMPTY", and any value is upper-cased,
			' so "lot7" becomes "LOT7" and enables withReference.
			If Info.IsNullOrEmpty(referenz) Then referenz = "EMPTY"	' wenn angegeben aber leer
			referenz = referenz.ToUpperInvariant

			' Prüfen, ob die Analysenmerkmale mit Wert eingebucht werden
			If referenz <> "EMPTY" Then withReference = True
			' Given a repetition type and no positive id, one id is drawn from the queue
			' "abaWiederholungsID". Every record written in this call shares that id.
			If Not (wiederholungsTyp Is Nothing) Then
				If Not (wiederholungsId > 0) Then
					wiederholungsId = BasicFunctions.GetChargenTan(man, "abaWiederholungsID", 1)
				End If
			End If

			' Analysenmerkmale abrufen
			If mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel Then
				' The null-conditional operator passes Nothing when no repetition type is given.
				Analysenmerkmale = AnalysenMerkmalFunctionsSql.ArtikelAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, wiederholungsTyp?.WiederholungsTyp, withReference, referenz)
			ElseIf mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto Then
				Analysenmerkmale = AnalysenMerkmalFunctionsSql.KontoAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, kto, True, withReference, referenz)
			Else
				Exit Sub
			End If

			Using reader As IGenericReader = Analysenmerkmale.ExecuteReader

				' Reader durchlaufen
				' Analysenmerkmale mit gesetzter Checkbox "artikelbereitstellung" 
				Do While reader.Read()
					'-- initialize
					merkmalsId = 0
					isNullable = False
					existiert = False
					merkmalsTyp = obvetorEnum.olUserType.elTypText

					merkmalsId = reader.GetInt32("MerkmalID")
					merkmalsTyp = CType(reader.GetInt16("MerkmalTyp"), obvetorEnum.olUserType)

					ok = False

					' The existing-record check runs only without a repetition type. With a
					' repetition type, every qualifying characteristic is inserted again.
					If wiederholungsTyp Is Nothing Then
						existiert = ChargenAnalysenDataProvider.IstAnalysenMerkmalInChargeVorhanden(man, artikel, auspraegungId, charge, merkmalsId, referenz)
					End If

					isNullable = reader.GetDBBoolean("Nullable")
					' A row qualifies when it is not already on the batch, is active, and either
					' is nullable in article mode or comes from account mode. The plain And and Or
					' operators evaluate every operand.
					If Not existiert And reader.GetDBBoolean("Aktiv") And ((isNullable And mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel) _
												  Or mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto) Then

						' aktives und frei stehendes Merkmale 
						' marker whether insert for this merkmal shall be done
						intervall = 0
						' With AnalyseIntervall 3, stored counters of 0 and 1 become 1 and 2 and
						' skip the insert. A stored counter of 2 becomes 3, which is not below 3,
						' so the counter resets to 0 and the record is written. A record is
						' therefore written on every third call.
						If reader.GetInt16("AnalyseIntervall") > 1 Then
							' check: AnalyseIntervallCounter
							intervall = CShort(reader.GetInt16("AnalyseIntervallCounter") + 1)
							If intervall < reader.GetInt16("AnalyseIntervall") Then
								' weiter mit Intervall Zähler erhöhen
								ok = False
							Else
								intervall = 0
								ok = True
							End If

							If mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel Then
								' The counter is written back whether or not a record is made this
								' time. The table name decides between the article characteristic
								' list and the account characteristic list.
								ZZ_updateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, "abaArtikelAnalysenMerkmale", merkmalsId, intervall)
							ElseIf mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto Then
								ZZ_updateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, "abaArtikelAnalysenMerkmaleKto", merkmalsId, intervall)
							End If

						Else
							ok = True
						End If

						If ok Then
							' insert this merkmal for importing to the charge
							Try
								' Each record is initialised for its characteristic and gets its
								' own id from the queue "dalnoViaAnalysen".
								Dim ana As New dalnoViaAnalyse
								ana.Initialize(man, merkmalsId)
								ana.SetAnalysenId(BasicFunctions.GetChargenTan(man, "dalnoViaAnalysen", 1))
								With ana
									.Artikelnummer = artikel
									.AuspraegungID = auspraegungId
									.Charge = charge
									.AnalysenReferenz = referenz
									If mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel Then
										If isNullable Then
											' Werte des Artikels kopieren
										Else
											' analysenmerkmal leer einbuchen
											Select Case merkmalsTyp
												Case obvetorEnum.olUserType.elTypDatum
													.IstwertDate = CDate(Nothing)
												Case obvetorEnum.olUserType.elTypText
													.IstwertText = ""
												Case Else
													.IstwertNum = CDec(0)
											End Select
										End If
									End If

									' Target and tolerance values are copied in the type column
									' that matches the characteristic. A DB null becomes Nothing
									' instead of a default value.
									Select Case merkmalsTyp
										Case obvetorEnum.olUserType.elTypDatum
											' update sollwert of chargenanalyse with artikel-/kontovalue
											If reader.IsDBNull("SollwertDate") Then
												.SollwertDate = Nothing
											Else
												.SollwertDate = reader.GetDateTime("SollwertDate")
											End If
											If reader.IsDBNull("ToleranzAbsolutMinDate") Then
												.ToleranzAbsolutMinDate = Nothing
											Else
												.ToleranzAbsolutMinDate = reader.GetDateTime("ToleranzAbsolutMinDate")
											End If
											If reader.IsDBNull("ToleranzAbsolutMaxDate") Then
												.ToleranzAbsolutMaxDate = Nothing
											Else
												.ToleranzAbsolutMaxDate = reader.GetDateTime("ToleranzAbsolutMaxDate")
											End If

										Case obvetorEnum.olUserType.elTypText
											If reader.IsDBNull("SollwertText") Then
												.SollwertText = Nothing
											Else
												.SollwertText = reader.GetString("SollwertText")
											End If
											If reader.IsDBNull("ToleranzAbsolutMinText") Then
												.ToleranzAbsolutMinText = Nothing
											Else
												.ToleranzAbsolutMinText = reader.GetString("ToleranzAbsolutMinText")
											End If
											If reader.IsDBNull("ToleranzAbsolutMaxText") Then
												.ToleranzAbsolutMaxText = Nothing
											Else
												.ToleranzAbsolutMaxText = reader.GetString("ToleranzAbsolutMaxText")
											End If

										Case Else
											' olTyp[Zahl]
											If reader.IsDBNull("SollwertNum") Then
												.SollwertNum = Nothing
											Else
												.SollwertNum = reader.GetDecimal("SollwertNum")
											End If
											If reader.IsDBNull("ToleranzAbsolutMinNum") Then
												.ToleranzAbsolutMinNum = Nothing
											Else
												.ToleranzAbsolutMinNum = reader.GetDecimal("ToleranzAbsolutMinNum")
											End If
											If reader.IsDBNull("ToleranzAbsolutMaxNum") Then
												.ToleranzAbsolutMaxNum = Nothing
											Else
												.ToleranzAbsolutMaxNum = reader.GetDecimal("ToleranzAbsolutMaxNum")
											End If

									End Select

									.Bezeichnung = reader.GetString("Bezeichnung")
									.MerkmalGruppe = reader.GetInt32("MerkmalGruppe")
									.ProbenPalette = probenPalette
									.ProbenQuelle = probenQuelle
									.WiederholungsID = wiederholungsId
									If Not (wiederholungsTyp Is Nothing) Then
										.WiederholungsTyp = wiederholungsTyp.WiederholungsTyp
									End If
									' The current user is recorded as both the editor and the
									' status editor. The record date comes from the application
									' date, and the status date is the current clock time.
									.Bearbeiter = man.Benutzer.Name
									.StatusBearbeiter = man.Benutzer.Name
									.Datum = Integration.BasicFunctions.AppDate
									.StatusDatum = Now
								End With
								' Each record is saved as soon as it is built, so records saved
								' before a later failure stay saved.
								ChargenAnalysenDataProvider.SaveChargenAnalyse(man, ana)
							Catch
								Throw
							End Try
						End If
					End If
				Loop
			End Using
		Catch
			Throw
		End Try
	End Sub


	''' <summary>
	''' Writes counter into the article row's USER_CharEtikIntervallCounter column, selected by
	''' mandant and article number. Failures are reported through Bfct.CatchException and are not
	''' rethrown.
	''' </summary>
	Private Shared Sub ZZ_updateIntervallCounterArtikel(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal counter As Short)
		'  UPDATE ELBELORArtikel SET  AnalyseIntervallCounter = counter 
		'    WHERE Mandant = xx AND Artikelnummer = yy

		Dim u As New StringBuilder
		Try
			u.Append("UPDATE ELBELORArtikel")
			u.AppendFormat(" SET {0} = {1}", "USER_CharEtikIntervallCounter", counter.ToString)
			u.AppendFormat(" WHERE (Mandant = {0}) AND (Artikelnummer = {1})", man.Id.ToString, SqlStrings.ToSqlString(artikel))
			man.MainDevice.GenericConnection.ExecuteNonQuery(u.ToString)
		Catch ex As Exception
			Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
		End Try

	End Sub

	''' <summary>
	''' Sets AnalyseIntervallCounter for one characteristic of one article and AuspraegungID in the
	''' given table. The table name is inserted as passed in. Errors are reported and swallowed, so
	''' the calling read loop goes on.
	''' </summary>
	Private Shared Sub ZZ_updateIntervallCounterArtikelAnalysemerkmal(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
																	  ByVal artikel As String,
																	  ByVal auspraegungId As Integer,
																	  ByVal table As String,
																	  ByVal merkmalID As Integer,
																	  ByVal counter As Short)

		Dim sql As New StringBuilder
		Try
			sql.AppendFormat("UPDATE {0}", table)
			sql.AppendFormat(" SET AnalyseIntervallCounter = {0}", counter.ToString)
			sql.AppendFormat(" WHERE (Mandant = {0}) AND (Artikelnummer = {1}) AND AuspraegungID = {2} AND MerkmalID = {3}", man.Id.ToString, SqlStrings.ToSqlString(artikel), auspraegungId, merkmalID.ToString)
			man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
		Catch ex As Exception
			Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
		End Try

	End Sub

	''' <summary>
	''' Applies the same selection and interval rules as AnalysenMerkmaleCopyValues_62, but the
	''' query and the insert run in ChargenAnalysenDataProvider. Argument checks sit outside the Try
	''' and throw to the caller. Failures inside the Try are reported through Bfct.CatchException
	''' and end the loop without rethrowing.
	''' </summary>
	Private Shared Sub AnalysenMerkmaleCopyValues_70(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
													 ByVal artikel As String,
													 ByVal auspraegungId As Integer,
													 ByVal charge As String,
													 ByVal kto As String,
													 ByVal wiederholungsId As Integer,
													 ByVal wiederholungsTyp As abaWiederholungsTyp,
													 ByVal probenPalette As String,
													 ByVal probenQuelle As String,
													 ByVal mode As abaEnum.AnalysenCopyModes,
													 Optional ByVal referenz As String = "EMPTY")

		If Info.IsNullOrEmpty(artikel) Then Throw New System.ArgumentNullException("artikel")
		If Info.IsNullOrEmpty(charge) Then Throw New System.ArgumentNullException("charge")

		Dim withReference As Boolean = False

		Try
			Select Case mode
				Case abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel,
					 abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto
				Case Else
					Throw New System.ArgumentException(String.Format("Kopier-Modus '{0}' für Analysenmerkmale nicht unterstützt.", mode.ToString()))
			End Select

			' Normalises referenz the same way as the other variant: empty becomes "EMPTY", the
			' value is upper-cased, and any other value enables withReference.
			If Info.IsNullOrEmpty(referenz) Then referenz = "EMPTY"
			referenz = referenz.ToUpperInvariant()
			If referenz <> "EMPTY" Then withReference = True
			If Not (wiederholungsTyp Is Nothing) Then
				If Not (wiederholungsId > 0) Then
					wiederholungsId = BasicFunctions.GetChargenTan(man, "abaWiederholungsID", 1)
				End If
			End If

			' The reader comes from the provider with referenz, mode, withReference, repetition
			' type and account. AuspraegungID is not among its arguments.
			Using reader As IGenericReader = ChargenAnalysenDataProvider.ZZ_GetAnalysenMerkmaleForCopyReader(man, artikel, referenz, mode, withReference, wiederholungsTyp, kto)
				Do While reader.Read()
					Dim existiert As Boolean = False
					Dim merkmalsId As Integer = reader.GetInt32("MerkmalID")
					Dim merkmalsTyp As obvetorEnum.olUserType = CType(reader.GetInt16("MerkmalTyp"), obvetorEnum.olUserType)
					Dim isNullable As Boolean = False

					If wiederholungsTyp Is Nothing Then
						existiert = ChargenAnalysenDataProvider.IstAnalysenMerkmalInChargeVorhanden(man, artikel, auspraegungId, charge, merkmalsId, referenz)
					End If

					isNullable = reader.GetDBBoolean("Nullable")
					' Uses the same filter as the other variant, but AndAlso stops evaluating as
					' soon as the batch already holds the characteristic.
					If Not existiert AndAlso reader.GetDBBoolean("Aktiv") AndAlso ((isNullable AndAlso mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel) _
												  Or mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto) Then

						Dim ok As Boolean = False
						Dim intervall As Short = 0
						' An interval of 1 or less means insert every time. Otherwise the counter
						' advances, for example 0 to 1 to 2, and resets to 0 on the call where it
						' reaches the interval, and that call inserts.
						If Not (reader.GetInt16("AnalyseIntervall") > 1) Then
							ok = True
						Else
							intervall = CShort(reader.GetInt16("AnalyseIntervallCounter") + 1)
							If Not (intervall < reader.GetInt16("AnalyseIntervall")) Then
								intervall = 0
								ok = True
							Else
								ok = False
							End If

							If mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel Then
								' The final flag is False in article mode and True in account
								' mode, and it decides which counter the provider updates.
								ChargenAnalysenDataProvider.UpdateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, merkmalsId, intervall, False)
							ElseIf mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto Then
								ChargenAnalysenDataProvider.UpdateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, merkmalsId, intervall, True)
							End If
						End If

						If ok Then
							' The open reader is passed in on its current row, so the provider
							' takes its values from this row before the next Read.
							ChargenAnalysenDataProvider.InsertAnalysenMerkmalCopy(man, artikel, auspraegungId, charge, mode, referenz, wiederholungsTyp, wiederholungsId, reader, merkmalsId, isNullable, merkmalsTyp, probenPalette, probenQuelle)
						End If
					End If
				Loop
			End Using

		Catch ex As Exception
			' A failure in any characteristic stops the rest of the copy. The records inserted
			' before it remain.
			Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
		End Try

	End Sub

#End Region

End Class
