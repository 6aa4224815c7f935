' Prepares and posts a finished-goods label run for a production order document. It loads the
' order, converts the quantity to a base quantity and builds a 96-bit SGTIN hex string. It then
' tops up serial numbers for the finished article and creates one material-usage feedback posting
' (Rueckmeldung) per component entry taken from the order. Setting Menge or MitUnterbaugruppen
' rebuilds those component entries, so callers set them before Execute. Execute builds everything
' in memory first. It then opens one transaction: pallet before-hook, saving every posting, pallet
' after-hook, and storing the links between finished and component serial numbers.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports LagerHelper = Renlarex.OfficeLine.Wawi.Tools.LagerHelper
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Conversion
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen

Public Class EtikettErstellhelper

#Region "Private Members"
    Private _man As Mandant
    Private _faBelID As Integer
    ''' <summary>
    ''' Postings built by createRueckmeldungen; Execute resets the list and saves each posting
    ''' inside the transaction.
    ''' </summary>
    Private _rueckmeldungenPps As List(Of Rueckmeldung) = New List(Of Rueckmeldung)
    ''' <summary>
    ''' Links from each finished-article serial number to each component serial number, collected
    ''' while the postings are built and saved last in Execute.
    ''' </summary>
    Private _seriennummernWareneinsatz As List(Of SeriennummernWareneinsatz) = New List(Of SeriennummernWareneinsatz)
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Set at the start of Execute; it stays empty when the article has no EAN in the lookup.
    ''' </summary>
    Private _sgtinDestination As String
    Private _faBeleg As Beleg
    Private _artikelHelper As ArtikelHelperOL
#End Region

#Region "Public Members"
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            ' Created lazily so that Errors never returns Nothing. Helper objects receive this
            ' same instance, so their messages collect here.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

    Public ReadOnly Property SgtinDestination As String
        Get
            Return _sgtinDestination
        End Get
    End Property

    Public ReadOnly Property FaBeleg As Beleg
        Get
            If _faBeleg Is Nothing Then
                ' Normally already filled by the constructor; this lazy load only matters for the
                ' parameterless constructor.
                _faBeleg = getFaBeleg()
            End If
            Return _faBeleg
        End Get
    End Property

    Public Property ArtikelHelper As ArtikelHelperOL
        Get
            If _artikelHelper Is Nothing Then
                ' Reads _faBeleg directly rather than FaBeleg, so the order must already be loaded
                ' when this getter first runs.
                _artikelHelper = New ArtikelHelperOL(_man, _faBeleg.Artikelnummer, _faBeleg.AuspraegungsHandle, Me.Errors)
            End If
            Return _artikelHelper
        End Get
        Set(ByVal value As ArtikelHelperOL)
            _artikelHelper = value
        End Set
    End Property

    Private _palManager As Paletten.PalettenManager
    Public ReadOnly Property PalManager As Paletten.PalettenManager
        Get
            If _palManager Is Nothing Then
                ' The pallet manager is built once, with the Manufacturing tracking type and the
                ' "MA" behaviour configuration. Execute and addPalette share this one instance, so
                ' pallets registered during preparation are the ones its hooks process.
                Dim settings = BehaviourConfigurationDataProvider.Create(_man, TrackingEventType.Manufacturing, "MA", Me.Errors, "")
                _palManager = New Paletten.PalettenManager(_man, settings, False)

            End If
            Return _palManager
        End Get
    End Property

    Private _menge As Decimal
    Private _mengeBasis As Decimal
    Public Property Menge As Decimal
        Get
            Return _menge
        End Get
        Set(value As Decimal)
            _menge = value
            ' Converts the entered quantity into the stock base unit of the order's article. This
            ' needs _faBeleg to be loaded; the parameterless constructor does not load it, so the
            ' setter would fail on Nothing.
            Dim artHelper = New ArtikelHelperOL(_man, _faBeleg.Artikelnummer, _faBeleg.AuspraegungsHandle, Me.Errors)
            _mengeBasis = artHelper.GetMengeBasis(_menge, ArtikelMengenart.Lager)
            ' Rebuilds the component entries for the new quantity. Serial numbers already in
            ' SeriennummernDestination are kept.
            initRueckmeldungen()
        End Set
    End Property

    Public ReadOnly Property MengeBasis As Decimal
        Get
            Return _mengeBasis
        End Get
    End Property

    Private _mitUnterbaugruppen As Boolean
    Public Property MitUnterbaugruppen As Boolean
        Get
            Return _mitUnterbaugruppen
        End Get
        Set(value As Boolean)
            _mitUnterbaugruppen = value
            ' The component list depends on whether sub-assemblies are included, so it is rebuilt
            ' on every change.
            initRueckmeldungen()
        End Set
    End Property

    Private _rueckmeldungen As Wawi.RENROZO.Seriennummern.abaRueckmeldungenSn
    Public ReadOnly Property Rueckmeldungen As Wawi.RENROZO.Seriennummern.abaRueckmeldungenSn
        Get
            If _rueckmeldungen Is Nothing Then
                ' Fallback creation without InitRueckmeldungenFromFA. With the full constructor,
                ' initRueckmeldungen has already filled this field, so this branch is not taken.
                _rueckmeldungen = New Wawi.RENROZO.Seriennummern.abaRueckmeldungenSn(_man, _faBelID,
                                                                                      _menge, _mengeBasis,
                                                                                      _mitUnterbaugruppen)
            End If
            Return _rueckmeldungen
        End Get
    End Property

    Private _serienNrDestination As SeriennummernEintragCollection
    Public Property SeriennummernDestination As SeriennummernEintragCollection
        Get
            ' Callers may preset serial numbers here; createSeriennummern only adds the ones still
            ' missing.
            If _serienNrDestination Is Nothing Then
                _serienNrDestination = New SeriennummernEintragCollection
            End If
            Return _serienNrDestination
        End Get
        Set(value As SeriennummernEintragCollection)
            _serienNrDestination = value
        End Set
    End Property

#End Region

#Region "CTOR"
    Public Sub New()
    End Sub

    Public Sub New(man As Mandant, faBelID As Integer, mitUnterbaugruppen As Boolean)
        ' The Mandant is used by every database access below, so it is checked before anything
        ' else.
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        _man = man
        _faBelID = faBelID
        _mitUnterbaugruppen = mitUnterbaugruppen
        ' The order must be loaded before Menge is set, because the Menge setter reads its article
        ' number and characteristic.
        _faBeleg = getFaBeleg()
        _serienNrDestination = New SeriennummernEintragCollection()
        ' Going through the property also fills _mengeBasis and the component entries.
        Menge = 1 'NOTE: Menge via Property setzen!
        ' Recomputes the base quantity with a fresh helper and rebuilds the component entries once
        ' more, with the same values the setter just produced.
        Dim artHelper = New ArtikelHelperOL(_man, _faBeleg.Artikelnummer, _faBeleg.AuspraegungsHandle, Me.Errors)
        _mengeBasis = artHelper.GetMengeBasis(_menge, ArtikelMengenart.Lager)
        initRueckmeldungen()
    End Sub
#End Region

#Region "Methods"
    Public Sub Execute()

        ' Errors is cleared so that the commit check below counts only problems from this run.
        Me.Errors.Clear()
        Dim trans As Boolean = False
        Me.Errors.Clear()
        ' Both result lists are reset so that repeated calls never save postings or links from an
        ' earlier run.
        _rueckmeldungenPps = New List(Of Rueckmeldung)
        _seriennummernWareneinsatz = New List(Of SeriennummernWareneinsatz)

        Try

            ' The SGTIN, the serial numbers and the postings are all prepared before the
            ' transaction starts. Failures in this stage therefore need no rollback.
            _sgtinDestination = getNewSGTIN()

            createSeriennummern()
            createRueckmeldungen()

            ' The flag is set before BeginTransaction, so every exit through Finally with the flag
            ' still true ends in a rollback.
            trans = True
            _man.MainDevice.GenericConnection.BeginTransaction()

            ' The pallet manager's before-hook must succeed before any posting is saved; its
            ' messages become the exception text.
            If Not PalManager.ExecuteBeforeOL Then
                Throw New OfficeLineException(25020, PalManager.Errors.GetDescriptionSummary)
            End If

            For Each tmpRueckmeldung In _rueckmeldungenPps
                ' Attaches the shared pallet manager to each posting before it is saved. The
                ' pallets registered in addPalette are thus booked together with that posting.
                Paletten.BasicFunctions.SetPalettenManager2Rueckmeldung(PalManager, tmpRueckmeldung)
                tmpRueckmeldung.Save(False, True, False)
                ' A save that reports errors aborts the whole run, so earlier postings in the loop
                ' are rolled back as well.
                If tmpRueckmeldung.Errors.NumberOfErrors > 0 Then
                    Throw New OfficeLineException(25020, tmpRueckmeldung.Errors.GetDescriptionSummary)
                End If

            Next

            If Not PalManager.ExecuteAfterOL Then
                Throw New OfficeLineException(25020, PalManager.Errors.GetDescriptionSummary)
            End If

            For Each tmpMerkmal In _seriennummernWareneinsatz
                SeriennummernDataProvider.SaveSeriennummerWareneinsatz(_man, tmpMerkmal)
            Next

            ' Commits only if no errors were collected. Otherwise trans stays true and Finally
            ' rolls back.
            If trans AndAlso Me.Errors.Count = 0 Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                trans = False
            End If

        Catch ex As Exception
            ' Exceptions are written into Errors and not rethrown; callers must inspect Errors
            ' after Execute.
            Integration.BasicFunctions.LogError(ex, Me.Errors)
        Finally
            If (trans) Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try

    End Sub

    Private Sub initRueckmeldungen()
        _rueckmeldungen = New Wawi.RENROZO.Seriennummern.abaRueckmeldungenSn(_man, _faBelID,
                                                      _menge, _mengeBasis,
                                                      _mitUnterbaugruppen)
        ' Fills the component entries from the production order, using the current quantity, base
        ' quantity and sub-assembly setting.
        _rueckmeldungen.InitRueckmeldungenFromFA()
    End Sub

    ''' <summary>
    ''' erstellt die Rückmeldungen (PPS) für den Wareneinsatz
    ''' "drückt" dabei die Seriennummern in die aufgeführten Bestände
    ''' </summary>
    Private Sub createRueckmeldungen()
        _rueckmeldungenPps = New List(Of Rueckmeldung)

        For Each tmpRueckmeldung In Rueckmeldungen
            Try
                Dim rm As New Rueckmeldung
                rm.Init(_man)
                rm.RueckmeldungsHandle = 0
                rm.MandantenJahr = Integration.BasicFunctions.ManJahr
                ' Every posting is created as feedback type 2, tied to the order and order
                ' position of its component entry.
                rm.RueckmeldungTyp = 2
                rm.BelegHandle = tmpRueckmeldung.FaBelId
                rm.BelegPositionsHandle = tmpRueckmeldung.FaBelPosId
                rm.Mitarbeiternummer = _man.Benutzer.Name
                rm.Artikelnummer = tmpRueckmeldung.Artikelnummer
                rm.AuspraegungsHandle = tmpRueckmeldung.AuspraegungID
                rm.DatumZeitStart = Now
                rm.DatumZeitEnde = Now
                ' Folgezeile: Fehler in XMP, wenn dort keine Lager-KZ gepflegt ist und dann ein "leerer" (LPID = 0) Lagerplatz übergeben wird.
                ' Zugang erfolgt direkt in den ersten Lagerplatz der Rückmeldung
                rm.LagerplatzHandle = tmpRueckmeldung.Lagerplaetze(0).PlatzHandle
                rm.MengeGut = tmpRueckmeldung.MengeLager
                rm.Menge = tmpRueckmeldung.MengeLager

                ''''' Meldung setzen
                Dim meldung As String = "MA " & "'" & "Fertigartikel-Etikett drucken" & "'"
                ' Keeps any existing message and adds the label text on a new line.
                If (Not String.IsNullOrEmpty(rm.Meldung)) Then
                    rm.Meldung &= Environment.NewLine
                End If
                rm.Meldung &= meldung

                Dim artHelper As ArtikelHelperOL
                artHelper = New ArtikelHelperOL(_man, rm.Artikelnummer, rm.AuspraegungsHandle, Me.Errors)

                rm.Lagerplaetze = New LagerPositionCollection()
                For Each srcLp In tmpRueckmeldung.Lagerplaetze
                    Dim destLp As New LagerPosition
                    destLp.PlatzHandle = srcLp.PlatzHandle
                    ' A place handle of 0 gets "*" as its short name. Other handles get their
                    ' storage code, which is also the key used by Add below.
                    If destLp.PlatzHandle = 0 Then
                        destLp.Kurzbezeichnung = "*"
                    Else
                        destLp.Kurzbezeichnung = LagerHelper.GetLagerkennung(_man, destLp.PlatzHandle)
                    End If
                    destLp.Menge = srcLp.Menge
                    destLp.MengeBasis = srcLp.MengeBasis

                    ' Component serial numbers are copied only when the article's tracking flag
                    ' (checked as bit value 1) is set.
                    If BitOperations.IsTrue(artHelper.Nachweispflicht, 1) Then
                        destLp.SeriennummernEintraege = srcLp.SeriennummernEintraege
                    End If

                    If srcLp.ChargenCollection.Count > 0 Then
                        destLp.ChargenCollection = srcLp.ChargenCollection
                    End If
                    rm.Lagerplaetze.Add(destLp, destLp.Kurzbezeichnung)

                    If BitOperations.IsTrue(artHelper.Nachweispflicht, 1) Then
                        If srcLp.SeriennummernEintraege.Count > 0 Then
                            ' Creates one link for every pair of finished serial number and
                            ' component serial number. For example, 3 finished numbers and 2
                            ' component numbers on this place give 6 records.
                            For Each seriennummerDestination In SeriennummernDestination
                                For Each seriennummerSource In srcLp.SeriennummernEintraege
                                    Dim WESerienNR = New SeriennummernWareneinsatz(_man, _faBeleg.Artikelnummer,
                                                                                   _faBeleg.AuspraegungsHandle,
                                                                                   seriennummerDestination.Seriennummer)
                                    WESerienNR.WEArtikelnummer = rm.Artikelnummer
                                    WESerienNR.WEAuspraegungId = rm.AuspraegungsHandle
                                    WESerienNR.WESeriennummer = seriennummerSource.Seriennummer
                                    WESerienNR.FABelID = rm.BelegHandle

                                    _seriennummernWareneinsatz.Add(WESerienNR)

                                Next
                            Next
                        End If
                    End If

                    ' Runs once per copied place, and each call walks all places already added to
                    ' rm.
                    addPalette(rm)

                Next

                _rueckmeldungenPps.Add(rm)

            Catch ex As Exception
                Throw
            End Try

        Next
    End Sub

    Private Sub createSeriennummern()
        ' Serial numbers are created only for articles whose tracking flag (bit value 1) is set.
        If Not BitOperations.IsTrue(ArtikelHelper.Nachweispflicht, 1) Then Return

        Dim anzahl = 0

        ' Rounds the base quantity up, so a fractional quantity still gets a full serial number:
        ' 2.3 gives 3, and 4 stays 4.
        If Math.Truncate(_mengeBasis) < _mengeBasis Then
            anzahl = CInt(Math.Truncate(_mengeBasis) + 1)
        Else
            anzahl = CInt(_mengeBasis)
        End If

        ' Subtracts numbers already present. If there are as many or more, the count is zero or
        ' negative and the loop below does not run.
        anzahl = anzahl - SeriennummernDestination.Count

        For i = 1 To anzahl
            SeriennummernDestination.Add(getNewSerienNr)
        Next
    End Sub

    Private Sub addPalette(rm As Rueckmeldung)
        ' Pushes a fresh Manufacturing/"MA" configuration for the duration of this method and pops
        ' it at the end. This keeps pallet additions under that configuration.
        Dim pbc As BehaviorConfiguration = BehaviourConfigurationDataProvider.Create(_man,
                                                                                     TrackingEventType.Manufacturing,
                                                                                     "MA", Me.Errors, "")
        PalManager.PushBehaviourConfig(pbc)

        For Each lPos In rm.Lagerplaetze
            ' An empty collection replaces Nothing so that the loop below can iterate without a
            ' null check.
            If lPos.SeriennummernEintraege Is Nothing Then
                lPos.SeriennummernEintraege = New SeriennummernEintragCollection()
            End If

            For Each sNr In lPos.SeriennummernEintraege
                Dim foundPalette = getPalette(sNr, lPos.PlatzHandle, rm)


                If foundPalette Is Nothing Then
                Else
                    For Each palPos In foundPalette.Positionen
                        Dim tmpPalPos As PalettePosition = palPos
                        ' Only pallet positions of the posting's own article are considered.
                        If tmpPalPos.Artikelnummer <> rm.Artikelnummer Then
                            Continue For
                        End If
                        For Each palSnr In tmpPalPos.Seriennummern

                            If palSnr.Seriennummer <> sNr.Seriennummer Then
                                Continue For
                            End If

                            ' Each matched serial number is booked as its own single-unit place.
                            ' That place and the original place both get the pallet position's
                            ' batches, capped by their base quantity.
                            Dim tmpLpos = getLagerPos(lPos.PlatzHandle, sNr)
                            addChargenToLagerPos(tmpLpos, tmpPalPos.Chargen.ToChargenEintragCollection)
                            addChargenToLagerPos(lPos, tmpPalPos.Chargen.ToChargenEintragCollection)

                            ' Appends the pallet's text in parentheses to the posting message,
                            ' once for each matched serial number.
                            rm.Meldung = String.Format("{0} ({1})",
                                                       rm.Meldung,
                                                       foundPalette.ToString)

                            PalManager.AddPalette(tmpPalPos, tmpLpos, tmpPalPos.Collis, Nothing, rm)


                            ' Leaves only the serial-number loop; the remaining positions of the
                            ' same pallet are still checked.
                            Exit For 'the right palette
                        Next

                    Next
                End If


            Next
        Next
        PalManager.PopBehaviourConfig()
    End Sub

    Private Sub addChargenToLagerPos(lagerPos As LagerPosition, chargen As ChargenEintragCollection)
        ' The batch collection is always replaced. An empty input therefore leaves the place with
        ' an empty collection rather than its old batches.
        lagerPos.ChargenCollection = New ChargenEintragCollection
        If chargen.Count = 0 Then Return
        Dim upperLimit As Decimal = lagerPos.MengeBasis ' Menge max. pro Charge ist die Menge der Lagerposition
        ' Distributes batch quantities up to the place's base quantity. Example with base quantity
        ' 5 and batches A=3, B=4, C=2: A gets 3 and the limit drops to 2. B gets 2 and the limit
        ' drops to -2, so the loop ends and C is skipped.
        For Each charge In chargen
            ' Batches with zero or negative quantity are skipped and do not reduce the limit.
            If charge.Menge <= 0 Then Continue For
            Dim neueCharge = New ChargenEintrag
            neueCharge.Charge = charge.Charge
            If charge.Menge >= upperLimit Then
                neueCharge.Menge = upperLimit
            Else
                neueCharge.Menge = charge.Menge
            End If
            lagerPos.ChargenCollection.Add(neueCharge)
            upperLimit -= charge.Menge
            If upperLimit <= 0 Then Exit For
        Next
    End Sub

    Private Function getFaBeleg() As Beleg
        Dim beleg As New Beleg(_man)
        beleg.Initialize()

        ' A failed load throws with the document's error summary. The constructor therefore fails
        ' for an unknown order id.
        If Not beleg.Load(_faBelID) Then Throw New OfficeLineException(25020, beleg.Errors.GetDescriptionSummary)
        Return beleg
    End Function

    Private Function getPalette(serienNr As SeriennummernEintrag, platzID As Integer, rm As Rueckmeldung) As Palette
        Dim sqlStr As New StringBuilder

        ' Finds a pallet on the given storage place that carries this serial number for the
        ' posting's article and characteristic, and satisfies the stock, active and not-deleted
        ' flag conditions.
        sqlStr.Append("SELECT abaPaletten.Versandeinheit")
        sqlStr.Append(", abaPaletten.Belegjahr")
        ' The ReadUncommitted hints let the query see rows written by other transactions that are
        ' not yet committed.
        sqlStr.Append(" FROM abaPaletten WITH (ReadUnCommitted)")
        sqlStr.Append("  INNER JOIN abaPalettenPos WITH (ReadUnCommitted)")
        sqlStr.Append("   ON abaPaletten.Mandant = abaPalettenPos.Mandant")
        sqlStr.Append("   AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit")
        sqlStr.Append("   AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr")
        sqlStr.Append("  INNER JOIN abaPalettenPosSerienNr WITH (ReadUnCommitted)")
        sqlStr.Append("   ON abaPalettenPos.Mandant = abaPalettenPosSerienNr.Mandant")
        sqlStr.Append("   AND abaPalettenPos.Versandeinheit = abaPalettenPosSerienNr.Versandeinheit")
        sqlStr.Append("   AND abaPalettenPos.Belegjahr = abaPalettenPosSerienNr.Belegjahr")
        sqlStr.Append("   AND abaPalettenPos.StID = abaPalettenPosSerienNr.StID")
        sqlStr.Append(" WHERE abaPaletten.LagerplatzID = @LagerplatzID")
        sqlStr.Append("   AND abaPaletten.IstInBestand = -1")
        sqlStr.Append("   AND abaPaletten.Aktiv = -1")
        sqlStr.Append("   AND abaPaletten.IstGeloescht = 0")
        sqlStr.Append("   AND abaPaletten.Mandant = @Mandant")
        sqlStr.Append("   AND abaPalettenPosSerienNr.Seriennummer = @Seriennummer")
        sqlStr.Append("   AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sqlStr.Append("   AND abaPalettenPos.AuspraegungID = @AuspraegungID")

        Dim c As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlStr.ToString, True)
        c.AppendInParameter("Mandant", GetType(Int16), _man.Id)
        c.AppendInParameter("LagerplatzID", GetType(Integer), platzID)
        c.AppendInParameter("Seriennummer", GetType(String), serienNr.Seriennummer)
        c.AppendInParameter("Artikelnummer", GetType(String), rm.Artikelnummer)
        c.AppendInParameter("AuspraegungID", GetType(Integer), rm.AuspraegungsHandle)

        Using reader As IGenericReader = c.ExecuteReader()
            ' Only the first matching row is used. Its shipping unit and document year load the
            ' full pallet through the pallet manager.
            If reader.Read Then
                Return PalManager.GetPalette(reader.GetInt64("Versandeinheit").ToString, reader.GetInt16("Belegjahr"))
            End If
        End Using

        ' Nothing means that no pallet matched; addPalette then skips this serial number.
        Return Nothing
    End Function

    Private Function getNewSGTIN() As String

        Dim stringHead As String = "00110000"
        Dim stringFilter As String = "011"
        Dim stringPartitionValue As String = "101"
        Dim stringItemReference As String
        Dim stringSerial As String
        Dim stringTAN As String
        Dim sgtin As String = String.Empty

        Try
            ' The stored procedure returns the next serial value for this Mandant and article in
            ' its output parameter.
            Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.StoredProcedure, "dbo.spAbaSGTIN", True)
            cmd.AppendInParameter("Mandant", GetType(Integer), _man.Id)
            cmd.AppendInParameter("Artikel", GetType(String), _faBeleg.Artikelnummer.ToString())
            cmd.AppendOutParameter("Serial", GetType(Integer))

            cmd.ExecuteNonQuery()

            'conversion Serial to binary (38 bits)
            stringSerial = val2bin(ConversionHelper.ToInt32(CInt(cmd.GetParameterValue("Serial")).ToString("d12")), 38)


            ' The EAN is looked up for the order's article with characteristic 0, whatever
            ' characteristic the order carries.
            Dim storageKeyTmp As String = String.Format("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}",
                                                        _man.Id,
                                                        SqlStrings.ToSqlString(_faBeleg.Artikelnummer),
                                                        0)

            Dim EAN As String = ConversionHelper.ToString(_man.MainDevice.Lookup.GetValue("EANNummer",
                                                                                          "ELBELORArtikelVarianten",
                                                                                          storageKeyTmp))
            ' Without an EAN, no SGTIN is built and Execute continues with an empty
            ' SgtinDestination.
            If String.IsNullOrEmpty(EAN) Then Return String.Empty

            ' The first 7 EAN characters form the 24-bit item reference. The EAN needs at least 12
            ' characters, otherwise Substring throws.
            stringItemReference = val2bin(ConversionHelper.ToInt32(EAN.Substring(0, 7)), 24)

            ' EAN characters 7 to 11, with a leading "0", form the 20-bit part.
            stringTAN = "0" & EAN.Substring(7, 5)

            stringTAN = val2bin(ConversionHelper.ToInt32(stringTAN), 20)


            'conversion
            Dim binToConvert As String = String.Format("{0}{1}{2}{3}{4}{5}",
                                                       stringHead,
                                                       stringFilter,
                                                       stringPartitionValue,
                                                       stringItemReference,
                                                       stringTAN,
                                                       stringSerial)

            sgtin = Bin.Conversion.BinToHex(binToConvert)


        Catch ex As Exception
            Throw
        End Try

        Return sgtin
    End Function

    Private Function getNewSerienNr() As SeriennummernEintrag
        Dim serienNr As New SeriennummernEintrag
        ' The new number is drawn through GetBelnetorTan with key "SerienNr" and count 1 and is
        ' stored as text.
        serienNr.Seriennummer = Integration.BasicFunctions.GetBelnetorTan(_man, "SerienNr", 1).ToString

        Return serienNr
    End Function

    Private Function getLagerPos(platzID As Integer, serienNr As SeriennummernEintrag) As LagerPosition
        Dim lagerPos As New LagerPosition
        lagerPos.PlatzHandle = platzID
        lagerPos.Kurzbezeichnung = LagerHelper.GetLagerkennung(_man, platzID)
        ' Builds a single-unit place holding exactly one serial number. It is used to hand one
        ' serial number at a time to the pallet manager.
        lagerPos.MengeBasis = 1
        lagerPos.Menge = 1
        lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection()
        lagerPos.SeriennummernEintraege.Add(serienNr)

        Return lagerPos
    End Function

    Private Function val2bin(ByVal zahl As Integer, ByVal anzahlStellen As Integer) As String
        Dim stelle As Byte
        Dim binString As String = String.Empty

        '- adds zeros left when value is represented originally by less than 'anzahlStellen' bits

        For i As Long = 1 To anzahlStellen

            ' Takes the lowest bit and prepends it, so the string is built from the least
            ' significant bit upward. val2bin(5, 4) yields "1", "01", "101" and then "0101".
            stelle = CByte(zahl And 1)
            binString = CStr(stelle) & binString
            ' Halves the value after removing the low bit. Higher bits than anzahlStellen are
            ' dropped, and for non-negative Integer input the positions above bit 31 are zeros.
            zahl = CInt((zahl - stelle) / 2)
        Next

        Return binString
    End Function

#End Region
End Class
