' Assembles the pallet and pallet-position SQL fragments for SqlPaletten. paletteFillCommand
' appends named parameters for a pallet, and its print overload adds print and barcode parameters
' after them. paletteSqlUpdateCommandText produces the matching SET list. Both walk the same fixed
' columns, then the pallet's user fields, then the fullInfo block, so they must be called with the
' same pallet and the same fullInfo flag. Position inserts use one template whose entries start
' with {0}: formatting it with an empty string gives the column list, and with "@" the parameter
' list. The print and tracer lists follow the same convention.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Constants
Imports System.Linq
Imports Sql = Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen

Partial Public Class SqlPaletten

#Region "private methods"

    ''' <summary>
    ''' Appends one named parameter per pallet column to command. When a parent is attached, it also
    ''' writes VaterVersandeinheit and VaterBelegJahr back onto palette, so calling it changes the
    ''' object. Values are sent unchanged except for the release status, Boolean flags, parent
    ''' reference, user fields and dates, which are converted as commented below.
    ''' </summary>
    Private Shared Sub paletteFillCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal command As IGenericCommand, ByVal fullInfo As Boolean)
        ' Mandant, Versandeinheit and Belegjahr are added on every call, but
        ' paletteSqlUpdateCommandText does not put them in its SET list.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palette.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palette.Belegjahr)

#Region "Basics"
        ' PalID heads the SET list of paletteSqlUpdateCommandText, whose entries all refer to the
        ' parameter names appended here.
        command.AppendInParameter("PalID", GetType(Integer), palette.PalId)
        ' Released maps to -1 (true). Blocked, whether by reason or manually, maps to 0. Any other status
        ' is stored as NULL.
        If palette.FreigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.FREIGABE_FREIGEGEBEN Then
            command.AppendInParameter("IstFreigegeben", GetType(Int16), CShort(-1))
        ElseIf palette.FreigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.FREIGABE_GESPERRT_GRUND Or palette.FreigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.FREIGABE_GESPERRT_MANUELL Then
            command.AppendInParameter("IstFreigegeben", GetType(Int16), CShort(0))
        Else
            command.AppendInParameter("IstFreigegeben", GetType(Int16), DBNull.Value)
        End If
        ' SperrGrund is sent unchanged whatever the release status, so a released pallet can still
        ' carry a blocking reason value.
        command.AppendInParameter("Sperrgrund", GetType(Int16), palette.SperrGrund)
        command.AppendInParameter("Nettogewicht", GetType(Decimal), palette.Nettogewicht)
        command.AppendInParameter("Bruttogewicht", GetType(Decimal), palette.Bruttogewicht)
        command.AppendInParameter("Taragewicht", GetType(Decimal), palette.Taragewicht)
        command.AppendInParameter("Hoehe", GetType(Decimal), palette.Hoehe)
        command.AppendInParameter("Breite", GetType(Decimal), palette.Breite)
        command.AppendInParameter("Laenge", GetType(Decimal), palette.Laenge)
        command.AppendInParameter("Raumgewicht", GetType(Decimal), palette.Raumgewicht)
        command.AppendInParameter("Volumen", GetType(Decimal), palette.Volumen)
        command.AppendInParameter("Lademeter", GetType(Decimal), palette.Lademmeter)
        command.AppendInParameter("AnzahlLagen", GetType(Int32), palette.AnzahlLagen)
        command.AppendInParameter("AnzahlIEKartonProLage", GetType(Int32), palette.AnzahlIEKartonProLage)
        ' CShort of a Boolean gives -1 for True and 0 for False, so every Ist...Manuell flag is
        ' stored as -1 or 0.
        command.AppendInParameter("IstNettogewichtManuell", GetType(Int16), CShort(palette.IstNettogewichtManuell))
        command.AppendInParameter("IstBruttogewichtManuell", GetType(Int16), CShort(palette.IstBruttogewichtManuell))
        command.AppendInParameter("IstTaragewichtManuell", GetType(Int16), CShort(palette.IstTaragewichtManuell))
        command.AppendInParameter("IstHoeheManuell", GetType(Int16), CShort(palette.IstHoeheManuell))
        command.AppendInParameter("IstBreiteManuell", GetType(Int16), CShort(palette.IstBreiteManuell))
        command.AppendInParameter("IstLaengeManuell", GetType(Int16), CShort(palette.IstLaengeManuell))
        command.AppendInParameter("IstAnzahlLagenManuell", GetType(Int16), CShort(palette.IstAnzahlLagenManuell))
        command.AppendInParameter("IstAnzahlIEKartonProLageManuell", GetType(Int16), CShort(palette.IstAnzahlIEKartonProLageManuell))
        ' This writes to the palette passed in. When a parent object is attached, its
        ' Versandeinheit and Belegjahr replace any values already set on VaterVersandeinheit and
        ' VaterBelegJahr. It has to run before the checks below so they see the parent's values.
        If Not palette.VaterPalette Is Nothing Then
            palette.VaterVersandeinheit = palette.VaterPalette.Versandeinheit
            palette.VaterBelegJahr = palette.VaterPalette.Belegjahr
        End If
        ' VaterVersandeinheit is checked as a string but sent as Int64. Null or an empty string
        ' becomes NULL, so a pallet without a parent has no parent reference.
        If String.IsNullOrEmpty(palette.VaterVersandeinheit) Then
            command.AppendInParameter("VaterVersandeinheit", GetType(Int64), DBNull.Value)
        Else
            command.AppendInParameter("VaterVersandeinheit", GetType(Int64), palette.VaterVersandeinheit)
        End If
        ' VaterBelegjahr is sent as it stands, even when VaterVersandeinheit went out as NULL.
        command.AppendInParameter("VaterBelegjahr", GetType(Int16), palette.VaterBelegJahr)
        ' LagerplatzID closes the part that is always sent. The always-present part of the SET
        ' list in paletteSqlUpdateCommandText ends with the same column.
        command.AppendInParameter("LagerplatzID", GetType(Int32), palette.LagerplatzID)
#End Region

        'USER PROPERTIES
        For Each userproperty As UserDefinedField In palette.UserProperties
            ' Each user field becomes a parameter named after the field itself. Only these five
            ' types add one. paletteSqlUpdateCommandText writes a SET entry for every user field,
            ' so both places must cover the same types.
            Select Case userproperty.Typ
                Case UserDefinedFieldType.RV_BOOL, UserDefinedFieldType.RV_BIT
                    ' Either DBNull or Nothing counts as empty and is stored as NULL. A value of
                    ' False still converts to 0 rather than NULL.
                    If userproperty.Value Is DBNull.Value Or userproperty.Value Is Nothing Then
                        ' With an empty value the parameter is still appended, only as NULL. So
                        ' every listed field type yields exactly one parameter for its SET entry.
                        command.AppendInParameter(userproperty.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(userproperty.Name, GetType(Int16), Renlarex.Core.Tools.ConversionHelper.ToInt16(userproperty.Value))
                    End If
                Case UserDefinedFieldType.RV_LONG
                    If userproperty.Value Is DBNull.Value Or userproperty.Value Is Nothing Then
                        command.AppendInParameter(userproperty.Name, GetType(Int16), DBNull.Value)
                    Else
                        ' RV_LONG values are converted with ConversionHelper.ToInt32 and sent as
                        ' Int32. RV_REAL values below go through ToDecimal in the same way.
                        command.AppendInParameter(userproperty.Name, GetType(Int32), Renlarex.Core.Tools.ConversionHelper.ToInt32(userproperty.Value))
                    End If
                Case UserDefinedFieldType.RV_REAL
                    If userproperty.Value Is DBNull.Value Or userproperty.Value Is Nothing Then
                        command.AppendInParameter(userproperty.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(userproperty.Name, GetType(Decimal), Renlarex.Core.Tools.ConversionHelper.ToDecimal(userproperty.Value))
                    End If
                Case UserDefinedFieldType.RV_DATE
                    ' Dates are checked with IsValidDate rather than for null. Anything it
                    ' rejects, including DBNull and Nothing, is stored as NULL.
                    If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(userproperty.Value) Then
                        command.AppendInParameter(userproperty.Name, GetType(DateTime), DBNull.Value)
                    Else
                        ' ToDateTime is only reached for values IsValidDate accepted, so it is
                        ' never handed a value the check rejected.
                        command.AppendInParameter(userproperty.Name, GetType(DateTime), Renlarex.Core.Tools.ConversionHelper.ToDateTime(userproperty.Value))
                    End If
                Case UserDefinedFieldType.RV_TEXT
                    If userproperty.Value Is DBNull.Value Or userproperty.Value Is Nothing Then
                        command.AppendInParameter(userproperty.Name, GetType(String), DBNull.Value)
                    Else
                        ' Text is converted with ConversionHelper.ToString and sent without any
                        ' length cut in this routine.
                        command.AppendInParameter(userproperty.Name, GetType(String), Renlarex.Core.Tools.ConversionHelper.ToString(userproperty.Value))
                    End If
            End Select
        Next

        ' Everything from here on is only added when fullInfo is True. paletteSqlUpdateCommandText
        ' only lists these columns under the same flag.
        If fullInfo Then

#Region "Basics2"
            ' Strings and numbers in this block are sent as they are. Only the dates and the
            ' Boolean flags are converted.
            command.AppendInParameter("RFID", GetType(String), palette.RFID)
            ' The dates in this block follow the same rule: a date that IsValidDate rejects goes
            ' out as NULL instead of being written as is.
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.Herstellungsdatum) Then
                command.AppendInParameter("Herstellungsdatum", GetType(DateTime), palette.Herstellungsdatum)
            Else
                command.AppendInParameter("Herstellungsdatum", GetType(DateTime), DBNull.Value)
            End If
            command.AppendInParameter("HergestelltVon", GetType(String), palette.HergestelltVon)
            command.AppendInParameter("HergestelltVonBenutzer", GetType(String), palette.HergestelltVonBenutzer)
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.Freigabedatum) Then
                command.AppendInParameter("Freigabedatum", GetType(DateTime), palette.Freigabedatum)
            Else
                command.AppendInParameter("Freigabedatum", GetType(DateTime), DBNull.Value)
            End If
            command.AppendInParameter("FreigegebenVon", GetType(String), palette.FreigegebenVon)
            ' Several parameter names differ from their property names, for example ProdAuftragNr,
            ' MaschinenNr and KundeAdressNr. A rename has to follow the SQL names in
            ' paletteSqlUpdateCommandText, not the properties.
            command.AppendInParameter("ProdAuftragNr", GetType(Int32), palette.ProdAuftragNummer)
            command.AppendInParameter("PpsVkVerursacherBelPosID", GetType(Int32), palette.PpsVkVerursacherBelPosId)
            command.AppendInParameter("MaschinenNr", GetType(String), palette.MaschinenNummer)
            command.AppendInParameter("SchichtID", GetType(Int32), palette.SchichtId)
            command.AppendInParameter("Schichtart", GetType(Int16), palette.Schichtart)
            command.AppendInParameter("Schichtnummer", GetType(Int16), palette.Schichtnummer)
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.GedrucktDatum) Then
                command.AppendInParameter("GedrucktDatum", GetType(DateTime), palette.GedrucktDatum)
            Else
                command.AppendInParameter("GedrucktDatum", GetType(DateTime), DBNull.Value)
            End If
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.GescanntDatum) Then
                command.AppendInParameter("GescanntDatum", GetType(DateTime), palette.GescanntDatum)
            Else
                command.AppendInParameter("GescanntDatum", GetType(DateTime), DBNull.Value)
            End If
            command.AppendInParameter("Transporteinheit", GetType(String), palette.Transporteinheit)
            ' IstAnbruchPalette, IstGeloescht, IstInBestand and Aktiv are converted from Boolean
            ' like the flags above, so they are stored as -1 or 0.
            command.AppendInParameter("IstAnbruchPalette", GetType(Int16), CShort(palette.IstAnbruchPalette))
            ' IstGeloescht is stored like any other flag. This routine only writes the flag and
            ' does not remove the row.
            command.AppendInParameter("IstGeloescht", GetType(Int16), CShort(palette.IstGeloescht))
            command.AppendInParameter("IstInBestand", GetType(Int16), CShort(palette.IstInBestand))
            command.AppendInParameter("LetzteInventurBelegID", GetType(Int32), palette.LetzteInventurBelegId)
            command.AppendInParameter("Langtext", GetType(String), palette.Langtext)
            command.AppendInParameter("StatusBearbeiter", GetType(String), palette.StatusBearbeiter)
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.StatusDatum) Then
                command.AppendInParameter("StatusDatum", GetType(DateTime), palette.StatusDatum)
            Else
                command.AppendInParameter("StatusDatum", GetType(DateTime), DBNull.Value)
            End If
            ' Aktiv is the last column of the Basics2 block, both here and in the SET list.
            command.AppendInParameter("Aktiv", GetType(Int16), CShort(palette.Aktiv))
#End Region

#Region "BelegDetails"
            ' The customer and supplier blocks below have the same twelve fields each, in the same
            ' order as their SET entries.
            command.AppendInParameter("Bestellnummer", GetType(String), palette.Bestellnummer)
            command.AppendInParameter("PalettenEtikettenJob", GetType(Int32), palette.PalettenEtikettenJob)

            command.AppendInParameter("VorIdEk", GetType(Int32), palette.VorIdEk)
            command.AppendInParameter("VorIdVk", GetType(Int32), palette.VorIdVk)

            command.AppendInParameter("Kunde", GetType(String), palette.Kunde)
            command.AppendInParameter("KundeMatchcode", GetType(String), palette.KundeMatchcode)
            command.AppendInParameter("KundeName1", GetType(String), palette.KundeName1)
            command.AppendInParameter("KundeName2", GetType(String), palette.KundeName2)
            command.AppendInParameter("KundeAdressNr", GetType(Int32), palette.KundeAdressNummer)
            command.AppendInParameter("KundeAnrede", GetType(String), palette.KundeAnrede)
            command.AppendInParameter("KundeZusatz", GetType(String), palette.KundeZusatz)
            command.AppendInParameter("KundeStrasse", GetType(String), palette.KundeStrasse)
            command.AppendInParameter("KundeLand", GetType(String), palette.KundeLand)
            command.AppendInParameter("KundePLZ", GetType(String), palette.KundePlz)
            command.AppendInParameter("KundeOrt", GetType(String), palette.KundeOrt)
            command.AppendInParameter("KundeILN", GetType(String), palette.KundeILN)

            command.AppendInParameter("Lieferant", GetType(String), palette.Lieferant)
            command.AppendInParameter("LieferantMatchcode", GetType(String), palette.LieferantMatchcode)
            command.AppendInParameter("LieferantName1", GetType(String), palette.LieferantName1)
            command.AppendInParameter("LieferantName2", GetType(String), palette.LieferantName2)
            command.AppendInParameter("LieferantAdressNr", GetType(Int32), palette.LieferantAdressNummer)
            command.AppendInParameter("LieferantAnrede", GetType(String), palette.LieferantAnrede)
            command.AppendInParameter("LieferantZusatz", GetType(String), palette.LieferantZusatz)
            command.AppendInParameter("LieferantStrasse", GetType(String), palette.LieferantStrasse)
            command.AppendInParameter("LieferantLand", GetType(String), palette.LieferantLand)
            command.AppendInParameter("LieferantPLZ", GetType(String), palette.LieferantPlz)
            command.AppendInParameter("LieferantOrt", GetType(String), palette.LieferantOrt)
            command.AppendInParameter("LieferantILN", GetType(String), palette.LieferantILN)

            ' The EK and the VK document id and number are both stored, so one pallet row can
            ' reference a purchase and a sales document at the same time.
            command.AppendInParameter("BelIDEK", GetType(Int32), palette.BelIdEk)
            command.AppendInParameter("BelegnummerEK", GetType(String), palette.BelegnummerEk)
            command.AppendInParameter("BelIDVK", GetType(Int32), palette.BelIdVk)
            command.AppendInParameter("BelegnummerVK", GetType(String), palette.BelegnummerVk)

            command.AppendInParameter("ZielLagerplatzID", GetType(Int32), palette.ZielLagerplatzId)
#End Region

            'VORGANGSSTATUS
            command.AppendInParameter("IstScanVerarbeitet", GetType(Int16), CShort(palette.IstScanVerarbeitet))
            command.AppendInParameter("IstVerarbeitet2Fertigmeldung", GetType(Int16), CShort(palette.IstVerarbeitet2Fertigmeldung))

            ' These values, including the three formatted text columns, are written as given and
            ' not derived here.
            command.AppendInParameter("LfdNummerInFA", GetType(Int32), palette.LfdNummerInFA)
            command.AppendInParameter("BewegungsId", GetType(Int32), palette.BewegungsId)
            command.AppendInParameter("VaterPosIndex", GetType(Int16), palette.VaterPosIndex)
            ' The print overload builds its own barcode texts from palette.Versandeinheit instead
            ' of reading VersandeinheitFormatiert.
            command.AppendInParameter("VersandeinheitFormatiert", GetType(String), palette.VersandeinheitFormatiert)
            command.AppendInParameter("VaterVersandeinheitFormatiert", GetType(String), palette.VaterVersandeinheitFormatiert)
            command.AppendInParameter("PalIDFormatiert", GetType(String), palette.PalIdFormatiert)

        End If

    End Sub

    ''' <summary>
    ''' The parameters of PaletteSaveCommand (print row): all pallet parameters first, then the print columns of
    ''' palettePrintSqlInsertCommandTemplate (job, sub id, document, print settings, barcode texts, header lines).
    ''' </summary>
    Private Shared Sub paletteFillCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal druckJobId As Integer, ByVal druckJobIdSubID As Integer,
                                          ByVal belid As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal printConfig As belnetor.OfficeLine.Integration.Print.PrintConfig,
                                          ByVal command As IGenericCommand, ByVal fullInfo As Boolean)
        ' CType throws InvalidCastException if man is not a MandantBase. The cast is used only for
        ' the connection id further down.
        Dim mandantBase As MandantBase = CType(man, MandantBase)
        ' The plain overload runs first. So the print row receives every pallet parameter,
        ' including the user fields and, with fullInfo, the extended block, before the print
        ' columns are added.
        paletteFillCommand(man, palette, command, fullInfo)

        ' DruckJobId, ID, BelID and Erfassungsart tie the print row to its job and to a document.
        ' belid is stored as given, with no check against palette.BelIdEk or palette.BelIdVk.
        command.AppendInParameter("DruckJobId", GetType(Integer), druckJobId)
        ' The parameter named ID carries druckJobIdSubID, not the pallet id or the document id.
        command.AppendInParameter("ID", GetType(Integer), druckJobIdSubID)
        command.AppendInParameter("BelID", GetType(Integer), belid)
        command.AppendInParameter("Erfassungsart", GetType(Int16), CShort(erfassungsart))

        ' The report, printer, label count and preview flag are copied from printConfig. The
        ' preview flag goes through CShort like the other flags.
        command.AppendInParameter("Bericht", GetType(String), printConfig.Report)
        command.AppendInParameter("Drucker", GetType(String), printConfig.Printer)
        command.AppendInParameter("AnzahlEtiketten", GetType(Int16), printConfig.Quantity)
        command.AppendInParameter("DruckMitVorschau", GetType(Int16), CShort(printConfig.Preview))

        ' ConnID records the connection id that the multi-user service reports at the time of the
        ' call.
        command.AppendInParameter("ConnID", GetType(Integer), mandantBase.MultiUserServiceMain.ConnectionId())
        ' IstMischpalette is sent only with the print row. Neither the plain overload nor the SET
        ' list includes it.
        command.AppendInParameter("IstMischpalette", GetType(Int16), CShort(palette.IstMischpalette))

        ' Barcode texts as for the position labels: the AIElement prefix plus the value, and "(prefix)value" for the
        ' text under the bars. Weights and measures go with two decimals as six digits (12.5 gives "001250").
        command.AppendInParameter("VersandeinheitBarcode", GetType(String), My.Resources.AIElementVersandeinheit & palette.Versandeinheit)
        ' The Versandeinheit goes into the barcode as plain number text with no padding. The
        ' weights and measures below go through barcodeMass instead.
        command.AppendInParameter("VersandeinheitBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementVersandeinheit, palette.Versandeinheit))
        command.AppendInParameter("NettogewichtBarcode", GetType(String), My.Resources.AIElementNettogewicht & barcodeMass(palette.Nettogewicht))
        command.AppendInParameter("NettogewichtBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementNettogewicht, barcodeMass(palette.Nettogewicht)))
        command.AppendInParameter("BruttogewichtBarcode", GetType(String), My.Resources.AIElementBruttogewicht & barcodeMass(palette.Bruttogewicht))
        command.AppendInParameter("BruttogewichtBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementBruttogewicht, barcodeMass(palette.Bruttogewicht)))
        command.AppendInParameter("HoeheBarcode", GetType(String), My.Resources.AIElementHoehe & barcodeMass(palette.Hoehe))
        command.AppendInParameter("HoeheBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementHoehe, barcodeMass(palette.Hoehe)))
        command.AppendInParameter("LaengeBarcode", GetType(String), My.Resources.AIElementLaenge & barcodeMass(palette.Laenge))
        command.AppendInParameter("LaengeBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementLaenge, barcodeMass(palette.Laenge)))
        command.AppendInParameter("BreiteBarcode", GetType(String), My.Resources.AIElementBreite & barcodeMass(palette.Breite))
        command.AppendInParameter("BreiteBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementBreite, barcodeMass(palette.Breite)))
        ' A date that IsValidDate rejects gives empty texts.
        If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(palette.Herstellungsdatum) Then
            ' "dd.MM.yyyy" gives day, month and four-digit year separated by dots. The barcode
            ' forms use "yyMMdd", six digits with a two-digit year.
            command.AppendInParameter("HerstellungsdatumFormatiert", GetType(String), palette.Herstellungsdatum.ToString("dd.MM.yyyy"))
            command.AppendInParameter("HerstellungsdatumBarcode", GetType(String), My.Resources.AIElementHerstellungsdatum & palette.Herstellungsdatum.ToString("yyMMdd"))
            command.AppendInParameter("HerstellungsdatumBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementHerstellungsdatum, palette.Herstellungsdatum.ToString("yyMMdd")))
        Else
            command.AppendInParameter("HerstellungsdatumFormatiert", GetType(String), String.Empty)
            command.AppendInParameter("HerstellungsdatumBarcode", GetType(String), String.Empty)
            command.AppendInParameter("HerstellungsdatumBarcodeFormatiert", GetType(String), String.Empty)
        End If

        ' The two header lines of sender (company name, setting 1) and receiver (customer name, then the address).
        command.AppendInParameter("AbsenderKopfzeile1", GetType(String), Renlarex.Core.Tools.ConversionHelper.ToString(man.PropertyManager.GetValue(1)))
        ' The second sender line is always sent empty.
        command.AppendInParameter("AbsenderKopfzeile2", GetType(String), String.Empty)
        ' The customer's two name lines are joined with a line break. If KundeName2 is empty, the
        ' text ends with that break.
        command.AppendInParameter("EmpfaengerKopfzeile1", GetType(String), palette.KundeName1 & Environment.NewLine & palette.KundeName2)
        ' Street, country, postal code and place are passed to the company's address formatter.
        ' The first argument 2 and the four empty strings are fixed values.
        command.AppendInParameter("EmpfaengerKopfzeile2", GetType(String), man.AdressManager.AdressFormatter.Format(CShort(2), "", "", "", "", palette.KundeStrasse, palette.KundeLand, palette.KundePlz, palette.KundeOrt))
    End Sub

    ''' <summary>
    ''' Turns a weight or measure into the six-digit barcode form: multiply by 100, round to a whole
    ''' number, and pad with leading zeros.
    ''' </summary>
    Private Shared Function barcodeMass(ByVal wert As Decimal) As String
        ' Math.Round on a Decimal rounds halves to even: 0.125 gives 12.5 and then 12, shown as
        ' "000012", while 0.135 gives 14. A value of 10000 or more gives seven digits (12345.67
        ' gives "1234567"), and a negative value keeps its minus sign, so -12.5 gives "-001250".
        Return Math.Round(wert * 100D).ToString("000000")
    End Function

    Private Shared Function paletteSqlUpdateCommandText(ByVal man As Mandant, palette As Palette, ByVal fullInfo As Boolean) As String
        ' Returns only the comma-separated assignments, starting with a space. The text contains
        ' no SET keyword, table or condition.
        Dim textBuilder As New System.Text.StringBuilder

#Region "Basics"
        ' The first entry has no leading comma. Every later entry starts with ", ", so PalID must
        ' stay first or the comma must move.
        textBuilder.Append(" PalID = @PalID")
        textBuilder.Append(", IstFreigegeben = @IstFreigegeben")
        textBuilder.Append(", Sperrgrund = @Sperrgrund")
        textBuilder.Append(", Nettogewicht = @Nettogewicht")
        textBuilder.Append(", Bruttogewicht = @Bruttogewicht")
        textBuilder.Append(", Taragewicht = @Taragewicht")
        textBuilder.Append(", Hoehe = @Hoehe")
        textBuilder.Append(", Laenge = @Laenge")
        textBuilder.Append(", Breite = @Breite")
        textBuilder.Append(", Volumen = @Volumen")
        textBuilder.Append(", Raumgewicht = @Raumgewicht")
        textBuilder.Append(", Lademeter = @Lademeter")
        textBuilder.Append(", AnzahlLagen = @AnzahlLagen")
        textBuilder.Append(", AnzahlIEKartonProLage = @AnzahlIEKartonProLage")
        textBuilder.Append(", IstNettogewichtManuell = @IstNettogewichtManuell")
        textBuilder.Append(", IstBruttogewichtManuell = @IstBruttogewichtManuell")
        textBuilder.Append(", IstTaragewichtManuell = @IstTaragewichtManuell")
        textBuilder.Append(", IstHoeheManuell = @IstHoeheManuell")
        textBuilder.Append(", IstBreiteManuell = @IstBreiteManuell")
        textBuilder.Append(", IstLaengeManuell = @IstLaengeManuell")
        textBuilder.Append(", IstAnzahlLagenManuell = @IstAnzahlLagenManuell")
        textBuilder.Append(", IstAnzahlIEKartonProLageManuell = @IstAnzahlIEKartonProLageManuell")
        ' Both parent columns are always assigned. An update of a pallet without a parent
        ' therefore writes NULL into VaterVersandeinheit and whatever VaterBelegJahr holds.
        textBuilder.Append(", VaterVersandeinheit = @VaterVersandeinheit")
        textBuilder.Append(", VaterBelegjahr = @VaterBelegjahr")
        textBuilder.Append(", LagerplatzID = @LagerplatzID")
#End Region

        ' User field names are written into the SQL text as they are, as both column name and
        ' parameter name. So each name must be a usable column name and match the parameter
        ' paletteFillCommand creates for it.
        For Each userproperty As UserDefinedField In palette.UserProperties
            textBuilder.AppendFormat(", {0} = @{0}", userproperty.Name)
        Next

        ' Must be gated by the same fullInfo value passed to paletteFillCommand. Otherwise the
        ' text names parameters that were never added.
        If fullInfo Then
#Region "Basics2"
            ' Every name in this block must also be appended by paletteFillCommand in its fullInfo
            ' block. The two blocks list the same columns.
            textBuilder.Append(", RFID = @RFID")
            textBuilder.Append(", Herstellungsdatum = @Herstellungsdatum")
            textBuilder.Append(", HergestelltVon = @HergestelltVon")
            textBuilder.Append(", HergestelltVonBenutzer = @HergestelltVonBenutzer")
            textBuilder.Append(", Freigabedatum = @Freigabedatum")
            textBuilder.Append(", FreigegebenVon = @FreigegebenVon")
            textBuilder.Append(", ProdAuftragNr = @ProdAuftragNr")
            textBuilder.Append(", PpsVkVerursacherBelPosID = @PpsVkVerursacherBelPosID")
            textBuilder.Append(", MaschinenNr = @MaschinenNr")
            textBuilder.Append(", SchichtID = @SchichtID")
            textBuilder.Append(", Schichtart = @Schichtart")
            textBuilder.Append(", Schichtnummer = @Schichtnummer")
            textBuilder.Append(", GedrucktDatum = @GedrucktDatum")
            textBuilder.Append(", GescanntDatum = @GescanntDatum")
            textBuilder.Append(", Transporteinheit = @Transporteinheit")
            textBuilder.Append(", IstAnbruchPalette = @IstAnbruchPalette")
            textBuilder.Append(", IstGeloescht = @IstGeloescht")
            textBuilder.Append(", IstInBestand = @IstInBestand")
            textBuilder.Append(", LetzteInventurBelegID = @LetzteInventurBelegID")
            textBuilder.Append(", Langtext = @Langtext")
            textBuilder.Append(", StatusBearbeiter = @StatusBearbeiter")
            textBuilder.Append(", StatusDatum = @StatusDatum")
            textBuilder.Append(", Aktiv = @Aktiv")
#End Region

#Region "BelegDetails"
            textBuilder.Append(", Bestellnummer = @Bestellnummer")
            textBuilder.Append(", PalettenEtikettenJob = @PalettenEtikettenJob")

            textBuilder.Append(", VorIdEk = @VorIdEk")
            textBuilder.Append(", VorIdVk = @VorIdVk")

            textBuilder.Append(", Kunde = @Kunde")
            textBuilder.Append(", KundeMatchcode = @KundeMatchcode")
            textBuilder.Append(", KundeName1 = @KundeName1")
            textBuilder.Append(", KundeName2 = @KundeName2")
            textBuilder.Append(", KundeAdressNr = @KundeAdressNr")
            textBuilder.Append(", KundeAnrede = @KundeAnrede")
            textBuilder.Append(", KundeZusatz = @KundeZusatz")
            textBuilder.Append(", KundeStrasse = @KundeStrasse")
            textBuilder.Append(", KundeLand = @KundeLand")
            textBuilder.Append(", KundePLZ = @KundePLZ")
            textBuilder.Append(", KundeOrt = @KundeOrt")
            textBuilder.Append(", KundeILN = @KundeILN")

            textBuilder.Append(", Lieferant = @Lieferant")
            textBuilder.Append(", LieferantMatchcode = @LieferantMatchcode")
            textBuilder.Append(", LieferantName1 = @LieferantName1")
            textBuilder.Append(", LieferantName2 = @LieferantName2")
            textBuilder.Append(", LieferantAdressNr = @LieferantAdressNr")
            textBuilder.Append(", LieferantAnrede = @LieferantAnrede")
            textBuilder.Append(", LieferantZusatz = @LieferantZusatz")
            textBuilder.Append(", LieferantStrasse = @LieferantStrasse")
            textBuilder.Append(", LieferantLand = @LieferantLand")
            textBuilder.Append(", LieferantPLZ = @LieferantPLZ")
            textBuilder.Append(", LieferantOrt = @LieferantOrt")
            textBuilder.Append(", LieferantILN = @LieferantILN")

            textBuilder.Append(", BelIDEK = @BelIDEK")
            textBuilder.Append(", BelegnummerEK = @BelegnummerEK")
            textBuilder.Append(", BelIDVK = @BelIDVK")
            textBuilder.Append(", BelegnummerVK = @BelegnummerVK")

            textBuilder.Append(", ZielLagerplatzID = @ZielLagerplatzID")
#End Region

            'VORGANGSSTATUS
            textBuilder.Append(", IstScanVerarbeitet = @IstScanVerarbeitet")
            textBuilder.Append(", IstVerarbeitet2Fertigmeldung = @IstVerarbeitet2Fertigmeldung")

            textBuilder.Append(", LfdNummerInFA = @LfdNummerInFA")
            textBuilder.Append(", BewegungsId = @BewegungsId")
            textBuilder.Append(", VaterPosIndex = @VaterPosIndex")
            textBuilder.Append(", VersandeinheitFormatiert = @VersandeinheitFormatiert")
            textBuilder.Append(", VaterVersandeinheitFormatiert = @VaterVersandeinheitFormatiert")
            ' PalIDFormatiert is the last entry. A new column added here needs its parameter in
            ' the fullInfo block of paletteFillCommand as well.
            textBuilder.Append(", PalIDFormatiert = @PalIDFormatiert")

        End If

        ' With no user fields and fullInfo False, the text holds just the 25 fixed assignments
        ' from PalID through LagerplatzID.
        Return textBuilder.ToString

    End Function

    ''' <summary>
    ''' Formats the shared template with an empty string to get the column list. Example:
    ''' "{0}Mandant, {0}Versandeinheit" becomes "Mandant, Versandeinheit".
    ''' </summary>
    Private Shared Function palettePositionSqlInsertCommandFields(ByVal man As Mandant, ByVal palettePos As PalettePosition) As String
        Return String.Format(palettePositionSqlInsertCommandTemplate(man, palettePos), "")
    End Function

    Private Shared Function palettePositionSqlInsertCommandValues(ByVal man As Mandant, ByVal palettePos As PalettePosition) As String
        ' Formatting with "@" turns "{0}Mandant, {0}Versandeinheit" into "@Mandant,
        ' @Versandeinheit". This is the VALUES part that matches the column list from the function
        ' above.
        Return String.Format(palettePositionSqlInsertCommandTemplate(man, palettePos), "@")
    End Function

    ''' <summary>
    ''' Returns the print column list still unformatted, with {0} in every entry. It has to be
    ''' passed through String.Format with "" or "@" before use, just like the template.
    ''' </summary>
    Private Shared Function palettePositionPrintSqlInsertCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition) As String
        Dim textBuilder As New System.Text.StringBuilder

        ' The print columns follow the complete position template, including its user fields. So
        ' in the finished list they come after the user fields.
        textBuilder.Append(palettePositionSqlInsertCommandTemplate(man, palettePos))

        'Druck
        textBuilder.Append(", {0}DruckJobId")
        ' The print columns reuse the naming of the pallet print row, with DruckJobId, ID and
        ' ConnID first.
        textBuilder.Append(", {0}ID")
        textBuilder.Append(", {0}ConnID")

        'EAN
        textBuilder.Append(", {0}EANHandelseinheitFormatiert")
        textBuilder.Append(", {0}EANHandelseinheitBarcode")
        textBuilder.Append(", {0}EANHandelseinheitBarcodeFormatiert")
        textBuilder.Append(", {0}EANHandelseinheitIndustrieFormatiert")
        textBuilder.Append(", {0}EANHandelseinheitIndustrieBarcode")
        textBuilder.Append(", {0}EANHandelseinheitIndustrieBarcodeFormatiert")
        textBuilder.Append(", {0}EANVerbrauchereinheitFormatiert")
        textBuilder.Append(", {0}EANVerbrauchereinheitBarcode")
        textBuilder.Append(", {0}EANVerbrauchereinheitBarcodeFormatiert")
        ' Each quantity barcode comes in three forms: plain, formatted and FNC1.
        textBuilder.Append(", {0}MengeHandelseinheitenBarcode")
        textBuilder.Append(", {0}MengeHandelseinheitenBarcodeFormatiert")
        textBuilder.Append(", {0}MengeHandelseinheitenBarcodeFNC1")
        textBuilder.Append(", {0}MengeVerbrauchereinheitenBarcode")
        textBuilder.Append(", {0}MengeVerbrauchereinheitenBarcodeFormatiert")
        textBuilder.Append(", {0}MengeVerbrauchereinheitenBarcodeFNC1")
        textBuilder.Append(", {0}ArtikelnummerBarcode")
        textBuilder.Append(", {0}ArtikelnummerBarcodeFormatiert")
        textBuilder.Append(", {0}ArtikelnummerBarcodeFNC1")

        Return textBuilder.ToString
    End Function

    ''' <summary>
    ''' Template for a pallet position insert. Every entry begins with the placeholder {0}, so one
    ''' string can yield both the column list and the parameter list. Entries are joined by ", "
    ''' with no trailing comma.
    ''' </summary>
    Private Shared Function palettePositionSqlInsertCommandTemplate(ByVal man As Mandant, ByVal palettePos As PalettePosition) As String
        Dim textBuilder As New System.Text.StringBuilder

#Region "Artikel"
        ' Only the first entry lacks the leading ", ". New entries must go after it, with their
        ' own leading comma.
        textBuilder.Append("{0}Mandant")
        textBuilder.Append(", {0}Versandeinheit")
        textBuilder.Append(", {0}Belegjahr")
        textBuilder.Append(", {0}StID")
        textBuilder.Append(", {0}ReferenzStID")
        textBuilder.Append(", {0}StuecklistenTyp")
        textBuilder.Append(", {0}StuecklistenAndruck")

        textBuilder.Append(", {0}Artikelnummer")
        textBuilder.Append(", {0}AuspraegungID")
        textBuilder.Append(", {0}Bezeichnung1")
        textBuilder.Append(", {0}Bezeichnung2")

        ' Menge is followed by the amounts in trade units and in consumer units, each paired with
        ' its own unit column below.
        textBuilder.Append(", {0}Menge")
        textBuilder.Append(", {0}MengeHandelseinheiten")
        textBuilder.Append(", {0}MengeVerbrauchereinheiten")
        textBuilder.Append(", {0}Mengeneinheit")
        textBuilder.Append(", {0}MEHandelseinheit")
        textBuilder.Append(", {0}MEVerbrauchereinheit")

        textBuilder.Append(", {0}ReferenzArtikelnummer")
        textBuilder.Append(", {0}Nettogewicht")
        textBuilder.Append(", {0}Bruttogewicht")
        textBuilder.Append(", {0}Taragewicht")
        textBuilder.Append(", {0}EANHandelseinheitIndustrie")
        textBuilder.Append(", {0}EANHandelseinheit")
        textBuilder.Append(", {0}EANVerbrauchereinheit")
        textBuilder.Append(", {0}AnzahlIEKartonProLage")
        textBuilder.Append(", {0}AnzahlLagen")
        textBuilder.Append(", {0}LageHoehe")

        textBuilder.Append(", {0}Langtext")

        textBuilder.Append(", {0}StatusBearbeiter")
        textBuilder.Append(", {0}StatusDatum")
#End Region

        'UrsprungsMenge
        textBuilder.Append(", {0}UrsprungsMenge")
        textBuilder.Append(", {0}UrsprungsME")
        textBuilder.Append(", {0}UrsprungsVersandeinheit")
        textBuilder.Append(", {0}UrsprungsBelegJahr")

#Region "Erweiterte Menge"
        ' This block repeats one pattern for Basis, VK, EK, Lager and VP: a value or conversion, a
        ' unit and an NKS column. That gives 16 columns from MengeArt through MengeVPNKS, followed
        ' by five trade and consumer unit columns.
        textBuilder.Append(", {0}MengeArt")
        textBuilder.Append(", {0}MengeBasis")
        textBuilder.Append(", {0}MengeBasisEinheit")
        textBuilder.Append(", {0}MengeBasisNKS")

        textBuilder.Append(", {0}MengeVKUmrechnung")
        textBuilder.Append(", {0}MengeVKEinheit")
        textBuilder.Append(", {0}MengeVKNKS")

        textBuilder.Append(", {0}MengeEKUmrechnung")
        textBuilder.Append(", {0}MengeEKEinheit")
        textBuilder.Append(", {0}MengeEKNKS")

        textBuilder.Append(", {0}MengeLagerUmrechnung")
        textBuilder.Append(", {0}MengeLagerEinheit")
        textBuilder.Append(", {0}MengeLagerNKS")

        textBuilder.Append(", {0}MengeVPUmrechnung")
        textBuilder.Append(", {0}MengeVPEinheit")
        textBuilder.Append(", {0}MengeVPNKS")

        textBuilder.Append(", {0}MengeartHandelseinheit")
        textBuilder.Append(", {0}MengeHandelseinheitUmrechnung")
        textBuilder.Append(", {0}MengeVerbrauchereinheitenJeHandelseinheit")
        textBuilder.Append(", {0}MengeartVerbrauchereinheit")
        textBuilder.Append(", {0}MengeVerbrauchereinheitUmrechnung")
#End Region

        ' Net and gross weights are kept once for each of Basis, LME, VK and VP.
        textBuilder.Append(", {0}GewichtBasisNetto")
        textBuilder.Append(", {0}GewichtBasisBrutto")
        textBuilder.Append(", {0}GewichtLMENetto")
        textBuilder.Append(", {0}GewichtLMEBrutto")
        textBuilder.Append(", {0}GewichtVKNetto")
        textBuilder.Append(", {0}GewichtVKBrutto")
        textBuilder.Append(", {0}GewichtVPNetto")
        textBuilder.Append(", {0}GewichtVPBrutto")

        'WIP
        textBuilder.Append(", {0}ReferenzBelPosStID")
        textBuilder.Append(", {0}ZielFaBelID")
        textBuilder.Append(", {0}ZielFaBelPosID")

        ' User fields are appended last, in the order of palettePos.UserProperties. The field and
        ' value lists both use this order, so it must not change between the two calls for one
        ' insert.
        For Each userProperty As UserDefinedField In palettePos.UserProperties
            textBuilder.Append(", {0}")
            ' The name becomes part of a String.Format template. A "{" or "}" in a field name
            ' would break formatting with a FormatException.
            textBuilder.Append(userProperty.Name)
        Next

        Return textBuilder.ToString
    End Function

    ''' <summary>
    ''' Column template for position trace entries. It follows the same {0} convention and must be
    ''' formatted with "" for columns and "@" for parameters. It does not depend on the position, so
    ''' it has no user fields.
    ''' </summary>
    Private Shared Function palettePositionTracerSqlInsertCommandTemplate() As String
        ' Every entry is fixed, so each call returns the same nine entries. They must match the
        ' parameters filled for a trace entry.
        Dim textBuilder As New System.Text.StringBuilder

        textBuilder.Append("{0}Mandant")
        textBuilder.Append(", {0}ConnID")
        textBuilder.Append(", {0}Versandeinheit")
        textBuilder.Append(", {0}Belegjahr")
        textBuilder.Append(", {0}StID")
        textBuilder.Append(", {0}MengeBasis")
        textBuilder.Append(", {0}EventTyp")
        textBuilder.Append(", {0}EventLevel")
        textBuilder.Append(", {0}Datum")

        Return textBuilder.ToString

    End Function

#End Region

End Class
