' Compares the summed quantities of an MdeBeleg's article positions with the stock at each storage
' place and pallet. Where stock falls short, configured tolerances decide whether the shortfall is
' accepted. PrepareToleranzBuchungen turns accepted shortfalls into correcting receipt bookings
' collected in ToleranzBuchungen, while ReduziereMengenNachToleranz subtracts them from the
' document's positions, references, batches and serial numbers; rejected shortfalls become
' warnings or errors in the shared ApplicationStateInfo. Both entry points first run
' PrepareBelegdaten, which builds demand sums, stock, initial pallet quantities and the filtered
' tolerance list once per instance, in that order, because the later reads walk the demand sums.
' Demand is split into positions without pallets and positions on exactly one pallet, keyed by the
' private LagerPositionKey and VersandeinheitPosKey classes, and GetToleranzItem picks the most
' specific matching tolerance per article.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE.Entity
Imports belnetor.OfficeLine.Wawi.MDE.DataAccess
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data.Entities
Imports belnetor.Shared.Tools

''' <summary>
''' One instance serves one document and keeps its prepared data across calls; Dispose empties those
''' caches and drops the references to the client, document and pallet manager.
''' </summary>
Public Class LagerToleranzEngine
    Implements IDisposable

    Private _man As Mandant
    ''' <summary>
    ''' Same object the caller passed in, so warnings and errors appended here are visible to the
    ''' caller; Dispose clears it as well.
    ''' </summary>
    Private ReadOnly _errors As ApplicationStateInfo
    Private _beleg As MdeBeleg
    ''' <summary>
    ''' May be Nothing, because the constructor does not check it; pallet bookings and
    ''' pallet-specific reductions then skip the pallet handling.
    ''' </summary>
    Private _palettenManager As IPalettenManager

    ''' <summary>
    ''' Created on first access through the ToleranzBuchungen property and filled only by
    ''' CreateToleranzBuchung.
    ''' </summary>
    Private _toleranzBuchungen As IList(Of belnetorLagerplatzBuchung)
    ''' <summary>
    ''' Demand per place, article and variant, summed from document references that carry no pallet.
    ''' </summary>
    Private _lagerposSummenBelegOhnePaletten As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)
    ''' <summary>
    ''' Demand for references on exactly one pallet, grouped first by pallet key and then by place,
    ''' article and variant.
    ''' </summary>
    Private _lagerposSummenBelegMitPaletten As IDictionary(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel))
    ''' <summary>
    ''' Current stock for each key of the non-pallet demand sums, read by ReadLagerbestandBeleg.
    ''' </summary>
    Private _lagerbestandBelegOhnePaletten As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)
    ''' <summary>
    ''' Pallet stock per pallet key and per place, article and variant, mirroring the structure of
    ''' the pallet demand sums.
    ''' </summary>
    Private _lagerbestandBelegMitPaletten As IDictionary(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel))
    ''' <summary>
    ''' Quantity of the first receipt found for each pallet; it is the base of the pallet shortfall
    ''' percentage and may be Nothing.
    ''' </summary>
    Private _initialMengePalettenPos As IDictionary(Of VersandeinheitPosKey, Decimal?)
    ''' <summary>
    ''' Tolerance definitions for this document type, already narrowed by document code, account and
    ''' account group wildcards.
    ''' </summary>
    Private _mdeBelegartToleranzItems As IList(Of MdeBelegartToleranzItem)

    ''' <summary>
    ''' Read once in the constructor from the document type; tolerance items whose mode defers to
    ''' the parent mode are compared against it.
    ''' </summary>
    Private ReadOnly _belegartToleranzModus As MdeEnum.MdeToleranzModus
    ''' <summary>
    ''' Decides whether a shortfall beyond tolerance is reported as a warning, as an error, or not
    ''' at all.
    ''' </summary>
    Private ReadOnly _belegartToleranzPruefung As MdeEnum.NoActionWarningError
    ''' <summary>
    ''' Cache of article helpers keyed by "artikelnummer::auspraegungId", so each article and
    ''' variant is loaded only once.
    ''' </summary>
    Private _artikelHelperCol As IDictionary(Of String, ArtikelHelperOL)

    Private _disposedValue As Boolean '-- To detect redundant calls


    ''' <summary>
    ''' Arguments are stored as given; the document-type settings are read right away, so the mode
    ''' and check level are fixed for the life of the instance.
    ''' </summary>
    Public Sub New(man As Mandant, beleg As MdeBeleg, palettenManager As IPalettenManager,
                   errors As ApplicationStateInfo)

        ' The client, the document and the error collector are mandatory, while the pallet manager
        ' is optional.
        If man Is Nothing Then Throw New ArgumentNullException("man")
        If beleg Is Nothing Then Throw New ArgumentNullException("beleg")
        If errors Is Nothing Then Throw New ArgumentNullException("errors")

        _man = man
        _beleg = beleg
        _palettenManager = palettenManager
        _errors = errors

        _artikelHelperCol = New Dictionary(Of String, ArtikelHelperOL)

        ' The document type is looked up twice by the same code, once for each setting.
        _belegartToleranzModus = MdeBelegarten.MdeBelegArt(_man, beleg.MdeBelegKennzeichen).ToleranzModus
        _belegartToleranzPruefung = MdeBelegarten.MdeBelegArt(_man, beleg.MdeBelegKennzeichen).ToleranzPruefung
    End Sub

    Public ReadOnly Property Beleg() As MdeBeleg
        Get
            Return _beleg
        End Get
    End Property

    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            Return _errors
        End Get
    End Property

    Public ReadOnly Property PalettenManager() As IPalettenManager
        Get
            Return _palettenManager
        End Get
    End Property

    Public ReadOnly Property ToleranzBuchungen() As IList(Of belnetorLagerplatzBuchung)
        Get
            ' Created lazily, so callers always get a list, which is empty when nothing was
            ' booked.
            If _toleranzBuchungen Is Nothing Then
                _toleranzBuchungen = New List(Of belnetorLagerplatzBuchung)
            End If
            Return _toleranzBuchungen
        End Get
    End Property

    Public ReadOnly Property BelegartToleranzModus() As MdeEnum.MdeToleranzModus
        Get
            Return Me._belegartToleranzModus
        End Get
    End Property

    Public ReadOnly Property BelegartToleranzPruefung() As MdeEnum.NoActionWarningError
        Get
            Return Me._belegartToleranzPruefung
        End Get
    End Property

    ''' <summary>
    ''' Runs the tolerance check in receipt-booking mode, first for non-pallet demand and then for
    ''' each pallet group; accepted shortfalls end up in ToleranzBuchungen.
    ''' </summary>
    Public Sub PrepareToleranzBuchungen()
        Try

            ' Daten lesen
            PrepareBelegdaten()

            Dim lagerbestandBelegDict, lagerposSummenBelegDict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)

            'Ohne Paletten im Beleg:
            lagerbestandBelegDict = _lagerbestandBelegOhnePaletten
            ' Non-pallet demand is checked with no pallet key, so the percentage is taken against
            ' the summed demand itself.
            lagerposSummenBelegDict = _lagerposSummenBelegOhnePaletten

            ToleranzPruefungBedarfBestand(lagerposSummenBelegDict, lagerbestandBelegDict, Nothing, MdeEnum.MdeToleranzModus.ZugangsbuchungBeiMengenDifferenz)

            'Mit Paletten im Beleg:
            For Each lagerposSummenBelegMitPalettePair In _lagerposSummenBelegMitPaletten
                Dim vePosKey As VersandeinheitPosKey = lagerposSummenBelegMitPalettePair.Key
                ' A pallet without any stock entry gets an empty stock dictionary, so every demand
                ' on it takes the "kein Bestand" path and counts as a full shortfall.
                If _lagerbestandBelegMitPaletten.ContainsKey(vePosKey) Then
                    lagerbestandBelegDict = _lagerbestandBelegMitPaletten(vePosKey)
                Else
                    lagerbestandBelegDict = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
                End If
                lagerposSummenBelegDict = lagerposSummenBelegMitPalettePair.Value

                ToleranzPruefungBedarfBestand(lagerposSummenBelegDict, lagerbestandBelegDict, vePosKey, MdeEnum.MdeToleranzModus.ZugangsbuchungBeiMengenDifferenz)
            Next

        Catch ex As Exception
            'Haben sonst keine Exception-Handler...
            Throw
        Finally
            ' Runs whether or not an exception was rethrown, printing the current error and
            ' warning counts to the debug output.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                                      _beleg.Errors.ParentErrorPrefix,
                                      TypeName(Me) & "::PrepareToleranzBuchungen",
                                      "",
                                      Errors.NumberOfErrors,
                                      Errors.NumberOfWarnings))
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PrepareToleranzBuchungen, but accepted shortfalls are subtracted from the
    ''' document instead of being booked; the prepared sums are not rebuilt afterwards.
    ''' </summary>
    Public Sub ReduziereMengenNachToleranz()
        Try

            ' Daten lesen
            PrepareBelegdaten()

            Dim lagerbestandBelegDict, lagerposSummenBelegDict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)

            'Ohne Paletten im Beleg:
            lagerbestandBelegDict = _lagerbestandBelegOhnePaletten
            lagerposSummenBelegDict = _lagerposSummenBelegOhnePaletten

            ToleranzPruefungBedarfBestand(lagerposSummenBelegDict, lagerbestandBelegDict, Nothing, MdeEnum.MdeToleranzModus.ReduzierungBuchungsmenge)

            'Mit Paletten im Beleg:
            For Each lagerposSummenBelegMitPalettePair In _lagerposSummenBelegMitPaletten
                Dim vePosKey As VersandeinheitPosKey = lagerposSummenBelegMitPalettePair.Key
                ' As in PrepareToleranzBuchungen, a missing pallet stock entry becomes an empty
                ' dictionary, so the whole demand counts as missing.
                If _lagerbestandBelegMitPaletten.ContainsKey(vePosKey) Then
                    lagerbestandBelegDict = _lagerbestandBelegMitPaletten(vePosKey)
                Else
                    lagerbestandBelegDict = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
                End If
                lagerposSummenBelegDict = lagerposSummenBelegMitPalettePair.Value

                ToleranzPruefungBedarfBestand(lagerposSummenBelegDict, lagerbestandBelegDict, vePosKey, MdeEnum.MdeToleranzModus.ReduzierungBuchungsmenge)
            Next

        Catch ex As Exception
            'Haben sonst keine Exception-Handler...
            Throw
        Finally
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                                      _beleg.Errors.ParentErrorPrefix,
                                      TypeName(Me) & "::ReduziereMengenNachToleranz",
                                      "",
                                      Errors.NumberOfErrors,
                                      Errors.NumberOfWarnings))
        End Try
    End Sub

    ''' <summary>
    ''' Checks each demand entry against its stock and applies or reports the tolerance; vePosKey is
    ''' Nothing for non-pallet demand, which switches the percentage base from the demand to the
    ''' pallet's initial quantity.
    ''' </summary>
    Private Sub ToleranzPruefungBedarfBestand(lagerposSummenBelegDict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel),
                                              lagerbestandBelegDict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel),
                                              vePosKey As VersandeinheitPosKey,
                                              toleranzModus As MdeEnum.MdeToleranzModus)
        Try

            For Each lagerPosKeyValuePair As KeyValuePair(Of LagerPositionKey, LagerPositionWithArtikel) In lagerposSummenBelegDict

                Dim lagerPosKey As LagerPositionKey = lagerPosKeyValuePair.Key
                ' Only tolerance items for the requested mode are considered, so the same demand
                ' can have a tolerance in one mode and none in the other.
                Dim toleranz As MdeBelegartToleranzItem = GetToleranzItem(lagerPosKey.Artikelnummer, lagerPosKey.AuspraegungId, toleranzModus)
                If toleranz Is Nothing Then
                    'No tolerance defined for this type of booking movement
                    Continue For
                End If
                Dim hasUnderdelivery As Boolean = False
                Dim statusString As String

                Dim lagerposSummenBeleg As LagerPositionWithArtikel = lagerPosKeyValuePair.Value
                Dim lagerpos As LagerPositionWithArtikel  'Die zu prüfende (Rest-)Lagermenge
                Dim initialMengePaletten As Decimal? = Nothing
                ' Pallet groups with no recorded first receipt leave this Nothing, which keeps the
                ' pallet percentage at 0 below.
                If vePosKey IsNot Nothing AndAlso _initialMengePalettenPos.ContainsKey(vePosKey) Then
                    initialMengePaletten = _initialMengePalettenPos(vePosKey)
                End If


                If lagerbestandBelegDict.ContainsKey(lagerPosKey) Then
                    'Lagerbestand für diesen Bedarf ist verfügbar im Beleg ==> Prüfe Unterlieferung:

                    Dim lagerbestandPos As LagerPositionWithArtikel = lagerbestandBelegDict(lagerPosKey)
                    ' Subtracts the demand from the stock, keeps the negative part and negates it,
                    ' so a positive MengeBasis is read as the missing quantity and zero or less
                    ' means the stock is sufficient.
                    lagerpos = lagerbestandPos.Substruct(lagerposSummenBeleg, True, True).NegativeSubSet.Negate

                    If lagerpos.MengeBasis > 0 Then
                        'Bestand reicht nicht ==> Fehlmenge
                        hasUnderdelivery = True
                        statusString = "zu wenig Bestand"
                    Else
                        statusString = "OK"
                    End If
                Else
                    'Bestand in Beleg für diesen Bedarf nicht verfügbar ==> Prüfe Unterlieferung:

                    hasUnderdelivery = True
                    statusString = "kein Bestand"
                    ' The remaining quantity is the demand object itself, so the shortfall is 100
                    ' % of demand, and the field assignments below act on the summed entry.
                    lagerpos = lagerposSummenBeleg
                End If

                If hasUnderdelivery Then
                    'Für die Artikel-Gruppe gibt es eine Tolerance-Definition ==> Prüfen, ob eine Unterlieferung demnach erlaubt ist
                    If toleranz.UnterlieferungProzent IsNot Nothing AndAlso lagerpos IsNot Nothing Then

                        ' The subtraction result may lack article and place, so they are copied
                        ' from the demand; both the booking and the position matching in
                        ' ReduziereMengenNachToleranzInBeleg use these fields.
                        If String.IsNullOrWhiteSpace(lagerpos.Artikelnummer) Then
                            lagerpos.Artikelnummer = lagerposSummenBeleg.Artikelnummer
                            lagerpos.AuspraegungId = lagerposSummenBeleg.AuspraegungId
                        End If
                        If lagerpos.PlatzHandle = 0 Then lagerpos.PlatzHandle = lagerposSummenBeleg.PlatzHandle

                        Dim faktorFehlmengeArtikel As Decimal = 0
                        ' Shortfall as a percentage of demand. For example, demand 100 and stock
                        ' 95 give a shortfall of 5 and a factor of 5 * 100 / 100 = 5.
                        If lagerposSummenBeleg.MengeBasis <> 0 Then faktorFehlmengeArtikel = (lagerpos.MengeBasis * 100) / lagerposSummenBeleg.MengeBasis

                        Dim faktorFehlmengePalette As Decimal = 0
                        ' For pallets the percentage uses the first receipt quantity instead. For
                        ' example, a shortfall of 5 on a pallet first received with 200 gives 2.5;
                        ' without that quantity the factor stays 0.
                        If initialMengePaletten IsNot Nothing AndAlso initialMengePaletten.Value <> 0 Then faktorFehlmengePalette = (lagerpos.MengeBasis * 100) / initialMengePaletten.Value

                        Dim meldung As String = If(vePosKey Is Nothing,
                                       String.Format("Unzureichender Lagerbestand für Artikel '{0}'. Fehlmenge: {1}", lagerpos.Artikelnummer, lagerpos.MengeBasis),
                                       String.Format("Unzureichender Lagerbestand für Artikel '{0}' (VE {2}). Fehlmenge: {1}", lagerpos.Artikelnummer, lagerpos.MengeBasis, vePosKey.Versandeinheit))
                        Debug.Print(meldung)

                        ' Accepted when the factor for the relevant base does not exceed the
                        ' percentage. With 10 %, the factor 5 passes and the "kein Bestand" factor
                        ' of 100 does not; a pallet factor left at 0 passes for any non-negative
                        ' percentage.
                        If (vePosKey Is Nothing AndAlso faktorFehlmengeArtikel <= toleranz.UnterlieferungProzent.Value) OrElse (vePosKey IsNot Nothing AndAlso faktorFehlmengePalette <= toleranz.UnterlieferungProzent.Value) Then
                            'Toleranz wird zugelassen ==> ggf. Zugangskorrektur buchen bzw. Menge in Beleg reduzieren
                            If toleranzModus = MdeEnum.MdeToleranzModus.ZugangsbuchungBeiMengenDifferenz Then
                                CreateToleranzBuchung(lagerpos, vePosKey)
                            ElseIf toleranzModus = MdeEnum.MdeToleranzModus.ReduzierungBuchungsmenge Then
                                ReduziereMengenNachToleranzInBeleg(lagerpos, vePosKey)
                            End If
                        Else
                            ' A rejected shortfall is logged as warning or error 25020 depending
                            ' on the document type setting; any other setting drops it silently.
                            If BelegartToleranzPruefung = MdeEnum.NoActionWarningError.ActionWarning Then
                                'Warning
                                Errors.AppendWarning(25020, meldung)
                            ElseIf BelegartToleranzPruefung = MdeEnum.NoActionWarningError.ActionError Then
                                'Fehler
                                Errors.AppendError(25020, meldung)
                            End If
                        End If
                    End If

                End If

                ' Printed for every demand entry that has a tolerance item; entries skipped by
                ' Continue For produce no line.
                Debug.Print(String.Format("{0} Methode '{1}': Artikel '{2}' (VE {3}) {4}",
                                          "",
                                          TypeName(Me) & "::ToleranzPruefungBedarfBestand",
                                          lagerPosKey.Artikelnummer,
                                          vePosKey?.ToString(),
                                          statusString))

            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds each cache only when it is still Nothing, so a second entry-point call reuses the
    ''' first results. The demand sums must come first because the stock and initial pallet reads
    ''' iterate them.
    ''' </summary>
    Private Sub PrepareBelegdaten()
        Try

            If _lagerposSummenBelegMitPaletten Is Nothing OrElse _lagerposSummenBelegOhnePaletten Is Nothing Then
                CalculateBelegMengenSummen()
            End If

            If _lagerbestandBelegMitPaletten Is Nothing OrElse _lagerbestandBelegOhnePaletten Is Nothing Then
                ReadLagerbestandBeleg()
            End If

            If _initialMengePalettenPos Is Nothing Then
                ReadInitialMengePaletten()
            End If

            If _mdeBelegartToleranzItems Is Nothing Then
                ReadToleranzen()
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Sums the document's demand into the two dictionaries. Only article positions and references
    ''' with a non-zero base quantity take part.
    ''' </summary>
    Private Sub CalculateBelegMengenSummen()

        _lagerposSummenBelegOhnePaletten = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
        _lagerposSummenBelegMitPaletten = New Dictionary(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel))

        Dim posReferenzenList As IList(Of MdePositionReferenz)
        ' Flattens each qualifying position into its references with non-zero quantity; the keys
        ' are taken from the reference's parent position.
        posReferenzenList = Beleg.MdePositionenAll.
            Where(Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel AndAlso p.MengeBasis <> 0).
            SelectMany(Function(pos) pos.MdePosReferenzen.Where(Function(r) r.MengeBasis <> 0), Function(pos, ref) ref).ToList

        'Ohne Paletten:
        For Each posRef As MdePositionReferenz In posReferenzenList.Where(Function(r) r.MdePosRefPaletten Is Nothing OrElse Not r.MdePosRefPaletten.Any)

            Dim lagerposKey As New LagerPositionKey(posRef.Parent.LagerplatzID, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID)
            Dim lagerpos As LagerPositionWithArtikel = posRef.ToLagerPositionWithArtikelnummer
            If _lagerposSummenBelegOhnePaletten.ContainsKey(lagerposKey) Then
                ' Repeated keys are combined with Merge and the result is stored back in place of
                ' the earlier entry.
                Dim sum As LagerPositionWithArtikel = _lagerposSummenBelegOhnePaletten(lagerposKey).Merge(lagerpos)
                _lagerposSummenBelegOhnePaletten(lagerposKey) = sum
            Else
                _lagerposSummenBelegOhnePaletten.Add(lagerposKey, lagerpos)
            End If
        Next

        'Mit Palette: ==> nach Palettenlagerplätze aufsplitten
        For Each posRef As MdePositionReferenz In posReferenzenList.Where(Function(r) r.MdePosRefPaletten IsNot Nothing AndAlso r.MdePosRefPaletten.Count = 1)

            ' The pallet key uses the first and only pallet entry, with its Versandeinheit
            ' converted to Long.
            Dim vePosKey As New VersandeinheitPosKey(CLng(posRef.MdePosRefPaletten.Item(0).Versandeinheit),
                                                   posRef.MdePosRefPaletten.Item(0).Belegjahr,
                                                   posRef.MdePosRefPaletten.Item(0).StID)
            Dim lagerposKey As New LagerPositionKey(posRef.Parent.LagerplatzID, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID)
            Dim lagerpos As LagerPositionWithArtikel = posRef.ToLagerPositionWithArtikelnummer
            If _lagerposSummenBelegMitPaletten.ContainsKey(vePosKey) Then
                If _lagerposSummenBelegMitPaletten(vePosKey).ContainsKey(lagerposKey) Then
                    Dim sum As LagerPositionWithArtikel = _lagerposSummenBelegMitPaletten(vePosKey)(lagerposKey).Merge(lagerpos)
                    _lagerposSummenBelegMitPaletten(vePosKey)(lagerposKey) = sum
                Else
                    _lagerposSummenBelegMitPaletten(vePosKey).Add(lagerposKey, lagerpos)
                End If
            Else
                Dim dict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel) = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
                dict.Add(lagerposKey, lagerpos)
                _lagerposSummenBelegMitPaletten.Add(vePosKey, dict)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads the current stock for every summed demand key, from the storage place for non-pallet
    ''' demand and from the pallet for pallet demand. Requires CalculateBelegMengenSummen to have
    ''' run.
    ''' </summary>
    Private Sub ReadLagerbestandBeleg()
        Try
            _lagerbestandBelegOhnePaletten = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
            _lagerbestandBelegMitPaletten = New Dictionary(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel))

            'Ohne Paletten:
            '==============
            For Each lagerPosPair As KeyValuePair(Of LagerPositionKey, LagerPositionWithArtikel) In _lagerposSummenBelegOhnePaletten

                Dim lagerposKey As LagerPositionKey = lagerPosPair.Key
                Dim lagerposSum As LagerPositionWithArtikel = lagerPosPair.Value

                ' The summed demand position is handed to the lookup, which determines which
                ' article, variant and place are read.
                Dim lagerpos As LagerPositionWithArtikel = LagerHelper.GetLagerBestand(_man, lagerposSum)

                If _lagerbestandBelegOhnePaletten.ContainsKey(lagerposKey) Then
                    Dim sum As LagerPositionWithArtikel = _lagerbestandBelegOhnePaletten(lagerposKey).Merge(lagerpos)
                    _lagerbestandBelegOhnePaletten(lagerposKey) = sum
                Else
                    _lagerbestandBelegOhnePaletten.Add(lagerposKey, lagerpos)
                End If
            Next

            'Mit Paletten im Beleg:
            '=======================
            For Each lagerPosPaletteBedarfPair As KeyValuePair(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)) In _lagerposSummenBelegMitPaletten

                Dim vePosKey As VersandeinheitPosKey = lagerPosPaletteBedarfPair.Key
                For Each lagerPosPair As KeyValuePair(Of LagerPositionKey, LagerPositionWithArtikel) In lagerPosPaletteBedarfPair.Value
                    Dim lagerposKey As LagerPositionKey = lagerPosPair.Key
                    Dim lagerposBedarf As LagerPositionWithArtikel = lagerPosPair.Value

                    ' Pallet stock is read per demand entry with that pallet's Versandeinheit,
                    ' Belegjahr and StId.
                    Dim lagerpos As LagerPositionWithArtikel = LagerHelper.GetPalettenBestand(_man, lagerposBedarf, vePosKey.Versandeinheit, vePosKey.Belegjahr, vePosKey.StId)

                    If _lagerbestandBelegMitPaletten.ContainsKey(vePosKey) Then
                        If _lagerbestandBelegMitPaletten(vePosKey).ContainsKey(lagerposKey) Then
                            Dim sum As LagerPositionWithArtikel = _lagerbestandBelegMitPaletten(vePosKey)(lagerposKey).Merge(lagerpos)
                            _lagerbestandBelegMitPaletten(vePosKey)(lagerposKey) = sum
                        Else
                            _lagerbestandBelegMitPaletten(vePosKey).Add(lagerposKey, lagerpos)
                        End If
                    Else
                        Dim dict As IDictionary(Of LagerPositionKey, LagerPositionWithArtikel) = New Dictionary(Of LagerPositionKey, LagerPositionWithArtikel)
                        dict.Add(lagerposKey, lagerpos)
                        _lagerbestandBelegMitPaletten.Add(vePosKey, dict)
                    End If
                Next
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the first receipt quantity for each pallet group in the demand sums. A Nothing
    ''' result is stored as is and later leaves the pallet percentage at 0.
    ''' </summary>
    Private Sub ReadInitialMengePaletten()
        Try
            _initialMengePalettenPos = New Dictionary(Of VersandeinheitPosKey, Decimal?)
            For Each lagerPosPaletteBedarfPair As KeyValuePair(Of VersandeinheitPosKey, IDictionary(Of LagerPositionKey, LagerPositionWithArtikel)) In _lagerposSummenBelegMitPaletten

                Dim vePosKey As VersandeinheitPosKey = lagerPosPaletteBedarfPair.Key
                Dim initialMengeBuchung As Decimal? = PalettenIntegrationFactory.RenrozoPalettenTrackingDataGetFirstZugangMenge(_man, vePosKey.Versandeinheit, vePosKey.Belegjahr, vePosKey.StId)

                If _initialMengePalettenPos.ContainsKey(vePosKey) Then
                    Dim sum As Decimal? = _initialMengePalettenPos(vePosKey)
                    ' When summing, Nothing values count as 0 through GetValueOrDefault.
                    _initialMengePalettenPos(vePosKey) = sum.GetValueOrDefault + initialMengeBuchung.GetValueOrDefault
                Else
                    _initialMengePalettenPos.Add(vePosKey, initialMengeBuchung)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the tolerance items for the document code and removes those whose wildcards do not
    ''' match the code or the recipient's account and account group. Order matters: the code filter
    ''' runs before the account lookups.
    ''' </summary>
    Private Sub ReadToleranzen()
        _mdeBelegartToleranzItems = New List(Of MdeBelegartToleranzItem)
        _mdeBelegartToleranzItems.AddRange(MdeBelegartToleranzData.Read(_man, Beleg.MdeBelegKennzeichen, True))

        ' Materialized with ToList before removing, so the list is not changed while the Where
        ' query is still enumerating it.
        Dim nonMatchingKennzeichenItems As IList(Of MdeBelegartToleranzItem) = _mdeBelegartToleranzItems.Where(
            Function(i) Not New Wildcard(i.Kennzeichen).IsMatch(Beleg.MdeBelegKennzeichen)).ToList
        If nonMatchingKennzeichenItems.Any Then
            For Each item As MdeBelegartToleranzItem In nonMatchingKennzeichenItems
                _mdeBelegartToleranzItems.Remove(item)
            Next
        End If

        Dim kontoGruppe, kontoKto As String
        Dim istEK As Boolean = False
        Dim istVK As Boolean = False

        ' The sales check wins; the purchase check runs only when the document type is not a sales
        ' type, and otherwise general account lookups are used.
        If MdeBelegarten.MdeBelegartIstVK(_man, Beleg.MdeBelegKennzeichen) Then
            istVK = True
        ElseIf MdeBelegarten.MdeBelegartIstEK(_man, Beleg.MdeBelegKennzeichen) Then
            istEK = True
        End If

        If istVK Then
            ' The account found for the recipient is then used to look up its group, so an empty
            ' account result also yields the group lookup for that value.
            kontoKto = LagerToleranzEngineData.LookupKunde(_man, Beleg.Empfaenger)
            kontoGruppe = LagerToleranzEngineData.LookupKundengruppe(_man, kontoKto)
        ElseIf istEK Then
            kontoKto = LagerToleranzEngineData.LookupLieferant(_man, Beleg.Empfaenger)
            kontoGruppe = LagerToleranzEngineData.LookupLieferantengruppe(_man, kontoKto)
        Else
            kontoKto = LagerToleranzEngineData.LookupKontokorrent(_man, Beleg.Empfaenger)
            kontoGruppe = LagerToleranzEngineData.LookupKontokorrentGruppe(_man, kontoKto)
        End If

        ' An item survives only if both its account group wildcard and its account wildcard match.
        Dim nonMatchingKtoItems As IList(Of MdeBelegartToleranzItem) = _mdeBelegartToleranzItems.Where(
            Function(i) Not New Wildcard(i.KtoGruppe).IsMatch(kontoGruppe) OrElse Not New Wildcard(i.Kto).IsMatch(kontoKto)).ToList
        If nonMatchingKtoItems.Any Then
            For Each item As MdeBelegartToleranzItem In nonMatchingKtoItems
                _mdeBelegartToleranzItems.Remove(item)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the most specific tolerance item for an article, variant and mode, or Nothing. It
    ''' loads the tolerance list itself when called before PrepareBelegdaten.
    ''' </summary>
    Public Function GetToleranzItem(artikelnummer As String, auspraegungId As Integer, toleranzModus As MdeEnum.MdeToleranzModus) As MdeBelegartToleranzItem
        Try

            'Lesen der Toleranzen-Definition für die Belegart des Belegs
            If _mdeBelegartToleranzItems Is Nothing Then
                ReadToleranzen()
            End If

            'Lesen der Artikel-Definition zur Artikelnummer
            Dim artGroup As String
            ' The article helper supplies the article group and the units that the item wildcards
            ' are matched against.
            Dim artHelper As ArtikelHelperOL = GetArtikelHelper(artikelnummer, auspraegungId)
            If artHelper Is Nothing Then Return Nothing
            artGroup = artHelper.Artikelgruppe
            Dim hasLagermengeneinheit As Boolean = artHelper.HatLagermengeneinheit
            Dim hastVerkaufsmengeneinheit As Boolean = artHelper.HatVerkaufsmengeneinheit
            Dim hastVerpackungsmengeneinheit As Boolean = artHelper.HatVerpackungsmengeneinheit

            'Nach Toleranzen filtern, die für die Artikelnummer und die Auspr.ID eines Artikels gelten:
            Dim items As IList(Of MdeBelegartToleranzItem) = _mdeBelegartToleranzItems.Where(
                Function(i) i.AbweichenderModus = toleranzModus OrElse (i.AbweichenderModus = MdeEnum.MdeToleranzModus.UebergeordnetenModusVerwenden AndAlso Me.BelegartToleranzModus = toleranzModus)).ToList


            ' AuspraegungId -1 on an item matches any variant; any other value must equal the
            ' variant exactly.
            items = items.Where(
                Function(i) New Wildcard(i.Artikelgruppe).IsMatch(artGroup) AndAlso
                New Wildcard(i.Artikelnummer).IsMatch(artikelnummer) AndAlso
                (i.AuspraegungId = -1 OrElse i.AuspraegungId = auspraegungId)).ToList
            ' An item's unit pattern may match the base unit or any of the stock, sales or
            ' packaging units the article actually has.
            items = items.Where(
                Function(i) New Wildcard(i.Mengeneinheit).IsMatch(artHelper.Basismengeneinheit) OrElse
                            (hasLagermengeneinheit AndAlso New Wildcard(i.Mengeneinheit).IsMatch(artHelper.Lagermengeneinheit)) OrElse
                            (hastVerkaufsmengeneinheit AndAlso New Wildcard(i.Mengeneinheit).IsMatch(artHelper.Verkaufsmengeneinheit)) OrElse
                            (hastVerpackungsmengeneinheit AndAlso New Wildcard(i.Mengeneinheit).IsMatch(artHelper.VerpackungseinheitVK))).ToList

            'In erster Linie wird die Spezifität einer Toleranz-Defintion anh. der Mengeneinheit gemessen:
            If items.Any Then
                ' Sorted descending by unit, group, number and variant id, and the first item
                ' wins; with equal text fields, an item for a specific variant id sorts ahead of
                ' one with -1.
                items = items.OrderByDescending(Function(t) t.Mengeneinheit).ThenByDescending(Function(t) t.Artikelgruppe).ThenByDescending(Function(t) t.Artikelnummer).ThenByDescending(Function(t) t.AuspraegungId).ToList
                Return items.FirstOrDefault
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetZugangKorrekturBuchung(lagerPos As LagerPositionWithArtikel) As belnetorLagerplatzBuchung
        ' Builds a correcting booking for the missing quantity at the position's place, with
        ' booking code "ZM".
        Return BasicFunctions.CreateLagerPlatzBuchung(_man, lagerPos.Artikelnummer, lagerPos.AuspraegungId, lagerPos, "ZM", "", 0, lagerPos.PlatzHandle)
    End Function

    ''' <summary>
    ''' Adds a correcting receipt for an accepted shortfall and, for pallet demand with a pallet
    ''' manager present, attaches it to that pallet position.
    ''' </summary>
    Private Sub CreateToleranzBuchung(lagerPos As LagerPositionWithArtikel, vePosKey As VersandeinheitPosKey)
        Try
            Dim lagerplatzBuchung As belnetorLagerplatzBuchung = GetZugangKorrekturBuchung(lagerPos)

            Dim meldungsText As String = lagerplatzBuchung.MeldungsText
            ' Keeps any message already on the booking and appends the tolerance note on a new
            ' line.
            If Not String.IsNullOrEmpty(meldungsText) Then meldungsText &= Environment.NewLine
            meldungsText &= My.Resources.Resources.Korrekturbuchung_Mde_Toleranzeinstellungen
            lagerplatzBuchung.MeldungsText = meldungsText

            ToleranzBuchungen.Add(lagerplatzBuchung)

            If vePosKey IsNot Nothing AndAlso PalettenManager IsNot Nothing Then
                ' The pallet is looked up with the Versandeinheit as text; the booking is
                ' registered at the place of the pallet's parent.
                Dim palpos As IPalettePosition = PalettenManager.GetPalettePos(vePosKey.Versandeinheit.ToString, vePosKey.Belegjahr, vePosKey.StId)
                PalettenManager.AddPalette(palpos, lagerPos, Nothing, Nothing, lagerplatzBuchung, palpos.ParentPalette.LagerplatzID)
                PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, lagerplatzBuchung)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes an accepted shortfall from the document. It walks the matching article positions and
    ''' their references and subtracts the overlap until nothing of the shortfall remains.
    ''' </summary>
    Private Sub ReduziereMengenNachToleranzInBeleg(lagerPos As LagerPositionWithArtikel, vePosKey As VersandeinheitPosKey)

        Try

            ' Candidates are top-level article positions (MdeBelPosStID 0), not of the trade
            ' bill-of-materials type, with the same article, variant and place as the shortfall
            ' and a non-zero quantity.
            Dim bedarfsPoss As IList(Of MdeBelegPosition) = Beleg.MdePositionenAll.Where(
                Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel AndAlso
                p.MdeBelPosStID = 0 AndAlso p.StuecklistenTyp <> MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel AndAlso
                p.Artikelnummer = lagerPos.Artikelnummer AndAlso p.AuspraegungID = lagerPos.AuspraegungId AndAlso
                p.LagerplatzID = lagerPos.PlatzHandle AndAlso p.MengeBasis <> 0).ToList

            ' Without a pallet key or pallet manager, only positions with at least one pallet-free
            ' reference qualify; otherwise a reference on exactly this pallet is required.
            If vePosKey Is Nothing OrElse PalettenManager Is Nothing Then
                bedarfsPoss = bedarfsPoss.Where(Function(p) p.MdePosReferenzen.Any(Function(r) r.MdePosRefPaletten Is Nothing OrElse Not r.MdePosRefPaletten.Any)).ToList
            Else
                bedarfsPoss = bedarfsPoss.Where(Function(p) p.MdePosReferenzen.Any(Function(r) r.MengeBasis <> 0 AndAlso r.MdePosRefPaletten IsNot Nothing AndAlso r.MdePosRefPaletten.Any(Function(pal) pal.Versandeinheit = vePosKey.Versandeinheit.ToString AndAlso pal.Belegjahr = vePosKey.Belegjahr AndAlso pal.StID = vePosKey.StId))).ToList
            End If

            For Each bedarfsPos As MdeBelegPosition In bedarfsPoss
                ' The exit tests rely on lagerPos being reduced by each subtraction, so the loops
                ' stop once the shortfall is used up.
                If lagerPos.MengeBasis <= 0 Then Exit For
                If bedarfsPos.MdePosReferenzen.Any Then
                    For Each bedarfsPosRef In bedarfsPos.MdePosReferenzen
                        If bedarfsPosRef.MengeBasis <> 0 Then
                            ' Without pallet context every non-zero reference is reduced; with it,
                            ' only references on the same pallet are.
                            If vePosKey Is Nothing OrElse PalettenManager Is Nothing OrElse (bedarfsPosRef.MdePosRefPaletten IsNot Nothing AndAlso bedarfsPosRef.MdePosRefPaletten.Any(Function(pal) pal.Versandeinheit = vePosKey.Versandeinheit.ToString AndAlso pal.Belegjahr = vePosKey.Belegjahr AndAlso pal.StID = vePosKey.StId)) Then
                                SubstractLagerposIntersection(bedarfsPosRef, lagerPos)
                            End If
                            If lagerPos.MengeBasis <= 0 Then Exit For
                        End If
                    Next
                Else
                    ' Positions without references are reduced directly, and the shortfall is
                    ' lowered in the same call.
                    SubstractLagerposIntersection(bedarfsPos, lagerPos, True)
                    'Fertig
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Subtracts the overlap between one reference and the remaining shortfall from the reference,
    ''' its parent position, its batches and serial numbers, and finally from the shortfall itself.
    ''' </summary>
    Private Sub SubstractLagerposIntersection(mdePosRef As MdePositionReferenz, lagerPos As LagerPositionWithArtikel)

        Dim intersection As LagerPosition = mdePosRef.ToLagerPos.GetIntersection(lagerPos)
        Dim lagerPosWithArtikelIntersection As LagerPositionWithArtikel = LagerPositionWithArtikel.FromLagerPosition(lagerPos.Artikelnummer, lagerPos.AuspraegungId, intersection)
        ' Passes False so the parent position is reduced without lowering the shortfall a second
        ' time; the last line of this method lowers it once.
        SubstractLagerposIntersection(mdePosRef.Parent, lagerPosWithArtikelIntersection, False)

        mdePosRef.MengeBasis -= intersection.MengeBasis
        ' The display quantity is recomputed from the new base quantity in the parent's quantity
        ' type, so the two stay consistent.
        mdePosRef.Menge = mdePosRef.Parent.ArtikelHelper.GetMenge(mdePosRef.MengeBasis, mdePosRef.Parent.MengeArt)

        If mdePosRef.Chargen IsNot Nothing AndAlso intersection.ChargenCollection IsNot Nothing Then
            For Each chIntersection As ChargenEintrag In intersection.ChargenCollection
                ' Batches are matched ignoring case; a batch whose quantity drops to zero or below
                ' is removed from the reference.
                Dim chRefKom As MdePositionRefCh = mdePosRef.MdePosRefChargen.FirstOrDefault(Function(c) c.Charge.ToLower = chIntersection.Charge.ToLower)
                If chRefKom IsNot Nothing Then
                    chRefKom.Menge -= chIntersection.Menge
                    If chRefKom.Menge <= 0 Then
                        mdePosRef.MdePosRefChargen.Remove(chRefKom)
                    End If
                End If
            Next
        End If

        If mdePosRef.Seriennummern IsNot Nothing AndAlso intersection.SeriennummernEintraege IsNot Nothing Then
            For Each chIntersection As SeriennummernEintrag In intersection.SeriennummernEintraege
                ' Each serial number in the overlap is removed from the reference, again ignoring
                ' case.
                Dim chRefKom As MdePositionRefSn = mdePosRef.MdePosRefSeriennummern.FirstOrDefault(Function(s) s.Seriennummer.ToLower = chIntersection.Seriennummer.ToLower)
                If chRefKom IsNot Nothing Then
                    mdePosRef.MdePosRefSeriennummern.Remove(chRefKom)
                End If
            Next
        End If

        lagerPos.Substruct(intersection)
    End Sub

    ''' <summary>
    ''' Reduces a position by its overlap with lagerPos. mitLagerpos controls whether the shortfall
    ''' itself is lowered, which is False when a reference has already done so.
    ''' </summary>
    Private Sub SubstractLagerposIntersection(mdePos As MdeBelegPosition, lagerPos As LagerPositionWithArtikel, mitLagerpos As Boolean)
        Dim intersection As LagerPosition = mdePos.ToLagerPos.GetIntersection(lagerPos)

        mdePos.MengeBasis -= intersection.MengeBasis
        mdePos.Menge = mdePos.ArtikelHelper.GetMenge(mdePos.MengeBasis, mdePos.MengeArt)

        If mitLagerpos Then
            lagerPos.Substruct(intersection)
        End If
    End Sub


#Region "Handling von ArtikelHelper"

    Private Function GetArtikelHelperKey(artikelnummer As String, auspraegungId As Integer) As String
        ' For example, article "A100" with variant 0 gives the key "A100::0".
        Return $"{artikelnummer}::{auspraegungId.ToString}"

    End Function

    ''' <summary>
    ''' Returns the cached helper for this article and variant, or creates one for the client and
    ''' caches it.
    ''' </summary>
    Public Function GetArtikelHelper(artikelnummer As String, auspraegungId As Integer) As ArtikelHelperOL
        Try

            Dim col As IDictionary(Of String, ArtikelHelperOL) = _artikelHelperCol

            Dim key As String = GetArtikelHelperKey(artikelnummer, auspraegungId)
            If col.ContainsKey(key) Then
                Return col(key)
            Else
                Dim artHelper As ArtikelHelperOL = New ArtikelHelperOL(_man, artikelnummer, auspraegungId, Nothing)
                If artHelper IsNot Nothing Then col.Add(key, artHelper)
                Return artHelper
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Clears all caches, including the error collector shared with the caller, and drops the
    ''' references. The flag is set even when called with disposing False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._disposedValue Then
            If disposing Then
                _toleranzBuchungen?.Clear()
                _lagerposSummenBelegOhnePaletten?.Clear()
                _lagerposSummenBelegMitPaletten?.Clear()
                _lagerbestandBelegOhnePaletten?.Clear()
                _lagerbestandBelegMitPaletten?.Clear()
                _initialMengePalettenPos?.Clear()
                _mdeBelegartToleranzItems?.Clear()
                _artikelHelperCol?.Clear()
                _errors?.Clear()
                _palettenManager = Nothing
                _beleg = Nothing
                _man = Nothing
            End If
        End If
        Me._disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Internal classes"

    ''' <summary>
    ''' Single-value lookups in the account table. Customer and supplier lookups restrict KtoArt to
    ''' 'D' and 'K', while the general ones accept any account type.
    ''' </summary>
    Private Class LagerToleranzEngineData

        Public Shared Function LookupKunde(man As Mandant, kto As String) As String
            ' Returns the Kto column itself, so the result is the account number when a matching
            ' row exists.
            Dim filter As String = $"Mandant={man.Id} AND KtoArt = 'D' AND Kto = {kto.ToSqlString}"
            Return man.MainDevice.GenericConnection.Lookup.GetString("Kto", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

        Public Shared Function LookupKundengruppe(man As Mandant, kto As String) As String
            Dim filter As String = $"Mandant={man.Id} AND KtoArt = 'D' AND Kto = {kto.ToSqlString}"
            ' Returns the Gruppe column of the same row the account lookup would find.
            Return man.MainDevice.GenericConnection.Lookup.GetString("Gruppe", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

        Public Shared Function LookupLieferant(man As Mandant, kto As String) As String
            Dim filter As String = $"Mandant={man.Id} AND KtoArt = 'K' AND Kto = {kto.ToSqlString}"
            Return man.MainDevice.GenericConnection.Lookup.GetString("Kto", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

        Public Shared Function LookupLieferantengruppe(man As Mandant, kto As String) As String
            Dim filter As String = $"Mandant={man.Id} AND KtoArt = 'K' AND Kto = {kto.ToSqlString}"
            Return man.MainDevice.GenericConnection.Lookup.GetString("Gruppe", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

        Public Shared Function LookupKontokorrent(man As Mandant, kto As String) As String
            Dim filter As String = $"Mandant={man.Id} AND Kto = {kto.ToSqlString}"
            Return man.MainDevice.GenericConnection.Lookup.GetString("Kto", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

        Public Shared Function LookupKontokorrentGruppe(man As Mandant, kto As String) As String
            Dim filter As String = $"Mandant={man.Id} AND Kto = {kto.ToSqlString}"
            Return man.MainDevice.GenericConnection.Lookup.GetString("Gruppe", NameOf(ELBELORKontokorrent), filter.ToString)
        End Function

    End Class

    ''' <summary>
    ''' Dictionary key for one pallet, using value equality over Versandeinheit, Belegjahr and StId.
    ''' </summary>
    Private Class VersandeinheitPosKey
        Public ReadOnly Versandeinheit As Long
        Public ReadOnly Belegjahr As Short
        Public ReadOnly StId As Integer

        Public Sub New(versandeinheit As Long, belegjahr As Short, stId As Integer)
            Me.Versandeinheit = versandeinheit
            Me.Belegjahr = belegjahr
            Me.StId = stId
        End Sub

        Public Overloads Function Equals(other As VersandeinheitPosKey) As Boolean
            Return Equals(Me, other)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(Me, TryCast(obj, VersandeinheitPosKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Equal keys hash equally because the hash combines exactly the fields that Equals
            ' compares.
            Return Versandeinheit.GetHashCode() Xor Belegjahr.GetHashCode() Xor StId.GetHashCode()
        End Function

        Public Overloads Shared Function Equals(objA As VersandeinheitPosKey, objB As VersandeinheitPosKey) As Boolean
            ' A Nothing argument makes the comparison False, even when both arguments are Nothing.
            If objA Is Nothing Then Return False
            If objB Is Nothing Then Return False
            If (Object.ReferenceEquals(objA, objB)) Then Return True
            If objA.Versandeinheit <> objB.Versandeinheit Then Return False
            If objA.Belegjahr <> objB.Belegjahr Then Return False
            If objA.StId <> objB.StId Then Return False
            Return True
        End Function

        Public Overloads Function ToString() As String
            ' For example, Versandeinheit 7, Belegjahr 1 and StId 3 give "7:1:3"; this text
            ' appears in the debug output.
            Return String.Format("{0}:{1}:{2}", Versandeinheit, Belegjahr, StId)
        End Function


    End Class

    ''' <summary>
    ''' Dictionary key for demand and stock per storage place, article number and variant, with
    ''' value equality.
    ''' </summary>
    Private Class LagerPositionKey

        Public ReadOnly PlatzId As Integer
        Public ReadOnly Artikelnummer As String
        Public ReadOnly AuspraegungId As Integer

        Public Sub New(platzId As Integer, artikelnummer As String, auspraegungId As Integer)
            Me.PlatzId = platzId
            Me.Artikelnummer = artikelnummer
            Me.AuspraegungId = auspraegungId
        End Sub

        Public Overloads Function Equals(other As LagerPositionKey) As Boolean
            Return Equals(Me, other)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(Me, TryCast(obj, LagerPositionKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' A Nothing article number hashes like an empty string, so keys without an article
            ' number do not throw here.
            Return PlatzId.GetHashCode() Xor If(Artikelnummer, "").GetHashCode() Xor AuspraegungId.GetHashCode()
        End Function

        Public Overloads Shared Function Equals(objA As LagerPositionKey, objB As LagerPositionKey) As Boolean
            If objA Is Nothing Then Return False
            If objB Is Nothing Then Return False
            If (Object.ReferenceEquals(objA, objB)) Then Return True
            If objA.PlatzId <> objB.PlatzId Then Return False
            If objA.Artikelnummer <> objB.Artikelnummer Then Return False
            If objA.AuspraegungId <> objB.AuspraegungId Then Return False
            Return True
        End Function

        Public Overloads Function ToString() As String
            ' For example, place 12, article "A100" and variant 0 give "PlatzID '12': A100:0".
            Return String.Format("PlatzID '{0}': {1}:{2}", PlatzId, Artikelnummer, AuspraegungId)
        End Function

    End Class

#End Region

End Class
