' Computes the weights of a label job and exposes its units and conversion factors, and manages
' the job's lifecycle: construction, binding to a Mandant, number assignment, load, save and
' reset. The setters fill the job from the database. SetArtikel loads article and variant data,
' resets the quantities and then hands over to RefreshFromConfig and SetMenge. SetKunde and
' SetLieferant turn an account into an address and then refresh the configuration. Initialize must
' run before any method that touches _man, because the queries, the number assignment and the data
' provider calls all use it.
Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.Licensing.OfficeLine
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS
Imports Renlarex

Partial Public Class EtikettenJob

#Region "Gewichte und Mengen"

    ''' <summary>
    ''' Picks a per-unit net weight by Mengeart. Case 0 uses the Basis weight times _mengeBasis.
    ''' Cases 1, 2 and 3 use the Vk, Vp or Lme weight times _menge, and fall back to the Basis
    ''' weight times _mengeBasis when that weight is not positive. Example: Mengeart 1, Vk weight
    ''' 2.5 and _menge 4 give 10. With a Vk weight of 0, a Basis weight of 0.5 and a _mengeBasis of
    ''' 20, the result is also 10.
    ''' </summary>
    Public ReadOnly Property Nettogewicht As Decimal
        Get
            Try
                Dim gewicht As Decimal = Decimal.Zero
                Select Case Mengeart
                    Case 0
                        If _gewichtBasisNetto > Decimal.Zero Then gewicht = _gewichtBasisNetto * _mengeBasis
                    Case 1
                        If _gewichtVkNetto > Decimal.Zero Then
                            gewicht = _gewichtVkNetto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisNetto * _mengeBasis
                        End If
                    Case 2
                        If _gewichtVpNetto > Decimal.Zero Then
                            gewicht = _gewichtVpNetto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisNetto * _mengeBasis
                        End If
                    Case 3
                        If _gewichtLmeNetto > Decimal.Zero Then
                            gewicht = _gewichtLmeNetto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisNetto * _mengeBasis
                        End If
                    Case -1
                End Select
                ' Covers Mengeart -1, any value outside 0 to 3, and every case where no stored
                ' weight was positive. The result then comes from _mengeBasis times
                ' EinzelGewichtBasisNetto, so a zero or negative stored weight counts as missing.
                If Not gewicht > Decimal.Zero Then gewicht = _mengeBasis * EinzelGewichtBasisNetto()
                Return gewicht
            Catch ex As Exception
                ' Rethrows unchanged, so the caller sees the original exception and stack trace.
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Removes the carrier weight that Bruttogewicht added. Example: goods of 12 plus a carrier of
    ''' 25 give a Bruttogewicht of 37, so this returns 12.
    ''' </summary>
    Public ReadOnly Property BruttogewichtOhneLt As Decimal
        Get
            Return Bruttogewicht - Me.Ladungstraeger.Gewicht
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the branch structure of Nettogewicht on the Brutto weights, then adds the carrier's
    ''' weight on top, so the result is goods plus carrier.
    ''' </summary>
    Private ReadOnly Property Bruttogewicht As Decimal
        Get
            Try
                Dim gewicht As Decimal = Decimal.Zero
                Select Case Mengeart
                    Case 0
                        If _gewichtBasisBrutto > Decimal.Zero Then gewicht = _gewichtBasisBrutto * _mengeBasis
                    Case 1
                        If _gewichtVkBrutto > Decimal.Zero Then
                            gewicht = _gewichtVkBrutto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisBrutto * _mengeBasis
                        End If
                    Case 2
                        If _gewichtVpBrutto > Decimal.Zero Then
                            gewicht = _gewichtVpBrutto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisBrutto * _mengeBasis
                        End If
                    Case 3
                        If _gewichtLmeBrutto > Decimal.Zero Then
                            gewicht = _gewichtLmeBrutto * _menge
                        ElseIf _gewichtBasisNetto > Decimal.Zero Then
                            gewicht = _gewichtBasisBrutto * _mengeBasis
                        End If
                    Case -1
                End Select
                ' Uses the same fallback as the net weight, with EinzelGewichtBasisBrutto.
                If Not gewicht > Decimal.Zero Then gewicht = _mengeBasis * EinzelGewichtBasisBrutto()
                ' The carrier weight is added only while _ladungstraeger is assigned. Example:
                ' goods of 12 and a carrier weighing 25 give 37.
                If _ladungstraeger IsNot Nothing Then gewicht = gewicht + Me.Ladungstraeger.Gewicht
                Return gewicht
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Public view of Bruttogewicht, which already includes the carrier when one is set.
    ''' </summary>
    Public ReadOnly Property BruttogewichtMitLt As Decimal
        Get
            Return Bruttogewicht
        End Get
    End Property

    ''' <summary>
    ''' Gross including the carrier minus net, so both packaging and carrier count as tare. Example:
    ''' a gross of 37 with a 25 carrier and a net of 10 gives 27.
    ''' </summary>
    Public ReadOnly Property Taragewicht As Decimal
        Get
            Return BruttogewichtMitLt - Nettogewicht
        End Get
    End Property

    Public ReadOnly Property GewichtBasisNetto As Decimal
        Get
            Return _gewichtBasisNetto
        End Get
    End Property

    Public ReadOnly Property GewichtBasisBrutto As Decimal
        Get
            Return _gewichtBasisBrutto
        End Get
    End Property

    Public ReadOnly Property GewichtLmeNetto As Decimal
        Get
            Return _gewichtLmeNetto
        End Get
    End Property

    Public ReadOnly Property GewichtLmeBrutto As Decimal
        Get
            Return _gewichtLmeBrutto
        End Get
    End Property

    Public ReadOnly Property GewichtVkNetto As Decimal
        Get
            Return _gewichtVkNetto
        End Get
    End Property

    Public ReadOnly Property GewichtVkBrutto As Decimal
        Get
            Return _gewichtVkBrutto
        End Get
    End Property

    Public ReadOnly Property GewichtVpNetto As Decimal
        Get
            Return _gewichtVpNetto
        End Get
    End Property

    Public ReadOnly Property GewichtVpBrutto As Decimal
        Get
            Return _gewichtVpBrutto
        End Get
    End Property

    Public ReadOnly Property MengeBasisEinheit As String
        Get
            Return _mengeBasisEinheit
        End Get
    End Property

    Public ReadOnly Property MengeBasisNks As Short
        Get
            Return _mengeBasisNks
        End Get
    End Property

    Public ReadOnly Property MengeVkUmrechnung As Decimal
        Get
            ' A zero factor, as Clear leaves it, is replaced by one and written back to the field,
            ' so callers that multiply or divide by the factor never see zero.
            If _mengeVkUmrechnung = Decimal.Zero Then _mengeVkUmrechnung = Decimal.One
            Return _mengeVkUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeVkEinheit As String
        Get
            Return _mengeVkEinheit
        End Get
    End Property

    Public ReadOnly Property MengeVkNks As Short
        Get
            Return _mengeVkNks
        End Get
    End Property

    Public ReadOnly Property MengeLagerUmrechnung As Decimal
        Get
            ' Uses the same zero-to-one rule as MengeVkUmrechnung, written back to the field on
            ' first read.
            If _mengeLagerUmrechnung = Decimal.Zero Then _mengeLagerUmrechnung = Decimal.One
            Return _mengeLagerUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeLagerEinheit As String
        Get
            Return _mengeLagerEinheit
        End Get
    End Property

    Public ReadOnly Property MengeLagerNks As Short
        Get
            Return _mengeLagerNks
        End Get
    End Property

    Public ReadOnly Property MengeVpUmrechnung As Decimal
        Get
            ' Uses the same zero-to-one rule as MengeVkUmrechnung, written back to the field on
            ' first read.
            If _mengeVpUmrechnung = Decimal.Zero Then _mengeVpUmrechnung = Decimal.One
            Return _mengeVpUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeVpEinheit As String
        Get
            Return _mengeVpEinheit
        End Get
    End Property

    Public ReadOnly Property MengeVpNks As Short
        Get
            Return _mengeVpNks
        End Get
    End Property

#End Region

#Region "Konstruktor, Init, Read, Save, Clear"

    ''' <summary>
    ''' Starts in silent mode and uses empty strings rather than Nothing for the text fields. The
    ''' document year comes from ManJahr, and _man stays unset until Initialize.
    ''' </summary>
    Public Sub New()
        _silentMode = True
        _artikelnummer = String.Empty
        _sollmengeEinheit = String.Empty
        _mengenAufteilungManuell = False
        _mengeBasisEinheit = String.Empty
        _mengeLagerEinheit = String.Empty
        _mengeVkEinheit = String.Empty
        _mengeVpEinheit = String.Empty
        _mengeneinheit = String.Empty
        _varianteProduktion = String.Empty
        _palettenManager = Nothing
        _belegJahr = belnetor.OfficeLine.Integration.BasicFunctions.ManJahr
    End Sub

    ''' <summary>
    ''' Binds the job to a Mandant and derives the production variant, the period and the document
    ''' year. Clear zeroes _belegJahr and _periode and drops the variant but keeps _man, and calling
    ''' this again repopulates those three.
    ''' </summary>
    Public Sub Initialize(ByVal man As Mandant, ByVal silentMode As Boolean)
        _man = man
        _silentMode = silentMode
        _varianteProduktion = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetVarianteProduktion(man)
        ' The period is the one that the Mandant's period manager assigns to AppDate.
        _periode = _man.PeriodenManager.Perioden.Date2Periode(belnetor.OfficeLine.Integration.BasicFunctions.AppDate).Value
        _belegJahr = belnetor.OfficeLine.Integration.BasicFunctions.ManJahr
    End Sub

    Public Sub SetTan()
        ' A job that already has a number keeps it, so repeated calls request no further number.
        If _jobId > 0 Then Return
        _jobId = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(_man, "abaPalettenEtikettenJobs", 1)
    End Sub

    Public Function Read(ByVal id As Integer) As Boolean
        Try
            EtikettenJobDataProvider.Load(_man, id, Me)
            ' Success is judged by whether _jobId matches the requested id after the load, not by
            ' the provider returning normally.
            If _jobId = id Then Return True Else Return False
        Catch ex As Exception
            ' Exceptions are logged into Errors and become False instead of propagating.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function

    Public Function Save() As Boolean
        Try
            ' Returns True whenever the provider does not throw. Failures are logged into Errors
            ' and reported as False, as in Read.
            EtikettenJobDataProvider.Save(_man, Me)
            Return True
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function

#End Region

#Region "Setter"

    Public Function SetArtikel(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As Boolean
        ' Loads the article without an account, which passes an empty kto on to RefreshFromConfig.
        Return SetArtikel(artikelnummer, auspraegungId, String.Empty)
    End Function

    ''' <summary>
    ''' Loads article and variant data, resets the quantity and conversion fields, then lets
    ''' RefreshFromConfig and SetMenge rebuild them. Any failure, including an unknown article, is
    ''' logged into Errors and returned as False. The recordset is disposed in Finally.
    ''' </summary>
    Public Function SetArtikel(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal kto As String) As Boolean
        Dim rs As IGenericRecordset = Nothing
        Try
            'Wenn Variantenpflege nicht benutzt, dann AuspräungsId=0
            If Not LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.VarianteProduktion) Then auspraegungId = 0

            ' The inner join needs a variant row, so an article without a row for this
            ' AuspraegungID is reported as not found. Without the variant licence option, that is
            ' the row with ID 0.
            Dim sqlStr = "SELECT ELBELORArtikel.*," &
                         " ELBELORArtikelVarianten.*" &
                         " FROM " &
                         " (ELBELORArtikel WITH(Readuncommitted) " &
                         " INNER JOIN ELBELORArtikelVarianten WITH(Readuncommitted) ON " &
                         " (ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer " &
                         " AND ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant)) " &
                         " WHERE ELBELORArtikel.Artikelnummer = " & SqlStrings.ToSqlString(artikelnummer) &
                         "   AND ELBELORArtikel.Mandant =" & CStr(_man.Id) &
                         "   AND ELBELORArtikelVarianten.AuspraegungID = " & CStr(auspraegungId)

            rs = _man.MainDevice.GenericConnection.OpenRecordset(sqlStr, True)
            ' This method's own handler catches the exception thrown here, so the caller sees only
            ' False and a logged message.
            If rs.EOF Then
                rs.Close()
                Throw New OfficeLineException(StringHelper.ReplaceParameters(LoadResString(1004), "Artikel", artikelnummer))
            Else
                _artikelnummer = artikelnummer
                _auspraegungId = auspraegungId
                Bezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
                Bezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))
                _chargenpflicht = ConversionHelper.ToInt16(rs("Chargenpflicht"))
                _nachweispflicht = ConversionHelper.ToInt16(rs("Nachweispflicht"))
                _mengenAufteilungManuell = ConversionHelper.ToBoolean(rs("USER_PalAssiAufteilungMengeManuell"))

                ' Quantities start from zero and conversion factors from one before the
                ' configuration is applied, so these values don't carry over from a previously set
                ' article.
                _sollmenge = Decimal.Zero
                _sollmengeBasis = Decimal.Zero
                _sollmengeEinheit = Nothing
                _sollmengeArt = 0
                _mengeBasis = Decimal.Zero
                _menge = Decimal.Zero
                _mengeneinheit = Nothing
                _mengeArt = 0
                _mengeVkUmrechnung = Decimal.One
                _mengeVpUmrechnung = Decimal.One
                _mengeLagerUmrechnung = Decimal.One
                _mengeHandelseinheiten = Decimal.Zero
                _mengeartHandelseinheit = 0
                _mengeHandelseinheitUmrechnung = Decimal.Zero
                _mengeVerbrauchereinheitenJeHandelseinheit = Decimal.Zero
                _mengeVerbrauchereinheiten = Decimal.Zero
                ' -1 is the same starting value that Clear gives this field.
                _mengeartVerbrauchereinheit = -1
                _mengeVerbrauchereinheitUmrechnung = 0.0

                ' The target storage place comes from the article row's PlatzID, and Ziellager is
                ' derived from that place.
                ZielLagerplatzId = ConversionHelper.ToInt32(rs("PlatzID"))
                Ziellager = Tools.Lagerplatz2Lagerkennung(_man, ZielLagerplatzId)

                ' The configuration must be refreshed before SetMenge, because SetMenge is passed
                ' _config.VPVKUmrechnung.
                RefreshFromConfig(kto)

                SetMenge(_config.VPVKUmrechnung, MengeartHandelseinheit)

                ' Copies, by name and from the joined row, each Artikel user-defined field that
                ' this job also has. Fields the job lacks are skipped.
                Dim udfs = _man.UserDefinedFieldManager.GetUserDefinedFields("Artikel")
                Dim myUdfs = Me.UserProperties
                For Each udf In udfs
                    If myUdfs.Contains(udf.Name) Then
                        myUdfs(udf.Name).Value = rs(udf.Name)
                    End If
                Next

                Return True
            End If

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        Finally
            ' Runs on the success, not-found and error paths alike. On the not-found path the
            ' recordset has already been closed.
            Tools.DisposeRecordset(rs)
        End Try
    End Function


    ''' <summary>
    ''' An empty Kennzeichen removes the current carrier only when that carrier has a non-empty
    ''' Kennzeichen, so a carrier with an empty Kennzeichen stays. Any other value replaces the
    ''' carrier with the provider's lookup result.
    ''' </summary>
    Public Function SetLadungstraeger(ByVal kennzeichen As String) As Boolean
        Try
            If String.IsNullOrEmpty(kennzeichen) Then
                If _ladungstraeger IsNot Nothing AndAlso Not String.IsNullOrEmpty(_ladungstraeger.Kennzeichen) Then
                    _ladungstraeger = Nothing
                End If

            Else
                _ladungstraeger = LadungstraegerDataProvider.GetLadungstraeger(_man, kennzeichen)
            End If
            Return True

        Catch ex As Exception
            ' After logging, execution reaches End Function without a Return, so the function
            ' yields False, the Boolean default.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Function

    ''' <summary>
    ''' Assigns the given carrier as is. Passing Nothing drops the carrier weight from
    ''' Bruttogewicht.
    ''' </summary>
    Public Function SetLadungstraeger(ByVal lt As Ladungstraeger) As Boolean
        Try
            _ladungstraeger = lt
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one layer separator by Kennzeichen, or empties the collection when the Kennzeichen is
    ''' empty. Returns False and leaves the collection unchanged when the Kennzeichen is already
    ''' present or the lookup finds nothing. Unlike SetLadungstraeger, exceptions are rethrown
    ''' rather than logged.
    ''' </summary>
    Public Function SetLagentrenner(ByVal kennzeichen As String) As Boolean
        Try
            If String.IsNullOrEmpty(kennzeichen) Then
                ' An empty Kennzeichen clears an existing collection but does not create one.
                If _lagentrenner IsNot Nothing Then
                    _lagentrenner.Clear()
                End If
            Else
                ' The collection is created on first use through the Lagentrenner property, as in
                ' the other overloads.
                If Lagentrenner IsNot Nothing Then
                    If _lagentrenner.ContainsLagentrenner(kennzeichen) Then Return False
                    Dim lt As Ladungstraeger = LagentrennerDataProvider.GetLagentrenner(_man, kennzeichen)
                    If lt Is Nothing Then Return False
                    ' Each separator added through this overload gets HoheitLeer as its
                    ' Berechnungsart and a factor of one before it is merged.
                    lt.Berechnungsart = belnetor.OfficeLine.Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.HoheitLeer
                    lt.AnzahlFaktor = 1
                    _lagentrenner.Merge(lt)
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function SetLagentrenner(ByVal lt As Ladungstraeger) As Boolean
        Try
            ' Merges the separator without the duplicate check and without the Berechnungsart and
            ' AnzahlFaktor defaults that the Kennzeichen overload applies.
            Lagentrenner.Merge(lt)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function SetLagentrenner(ByVal ltCol As LadungstraegerCollection) As Boolean
        Try
            ' Merges a whole collection, likewise without the defaults that the Kennzeichen
            ' overload sets.
            Lagentrenner.Merge(ltCol)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Resets the job to an empty state but keeps _man and the silent mode. Conversion factors
    ''' become zero, which the Umrechnung getters turn into one on read. Dates become the OLE
    ''' Automation base date from FromOADate(0).
    ''' </summary>
    Public Sub Clear()
        Try
            _jobId = 0
            _faId = 0
            _ppsVkVerursacherBelPosId = 0
            _ppsVkVerursacherVorId = 0
            _belegJahr = 0
            _periode = 0
            _artikelnummer = ""
            _auspraegungId = 0
            Bezeichnung1 = ""
            Bezeichnung2 = ""
            ReferenzArtikelnummer = ""

            EANHandelseinheitIndustrie = ""
            EANHandelseinheit = ""
            EANVerbrauchereinheit = ""
            AnzahlIEKartonProLage = 0
            AnzahlLagen = 0
            _sollmenge = Decimal.Zero
            _sollmengeBasis = Decimal.Zero
            _sollmengeEinheit = ""
            _sollmengeArt = 0
            _menge = Decimal.Zero
            _mengeBasis = Decimal.Zero
            _mengeneinheit = ""
            _mengeArt = 0
            _mengeHandelseinheiten = Decimal.Zero
            _mengeVerbrauchereinheiten = Decimal.Zero
            MEHandelseinheit = ""
            MEVerbrauchereinheit = ""

            _mengeBasisEinheit = ""
            _mengeBasisNks = 0
            _mengeLagerUmrechnung = Decimal.Zero
            _mengeLagerEinheit = ""
            _mengeLagerNks = 0
            _mengeVkUmrechnung = Decimal.Zero
            _mengeVkEinheit = ""
            _mengeVkNks = 0
            _mengeVpUmrechnung = Decimal.Zero
            _mengeVpEinheit = ""
            _mengeVpNks = 0
            _mengeHandelseinheitUmrechnung = Decimal.Zero
            _mengeartHandelseinheit = 0
            _mengeVerbrauchereinheitenJeHandelseinheit = Decimal.Zero
            _mengeVerbrauchereinheitUmrechnung = 0.0
            _mengeartVerbrauchereinheit = -1
            _gewichtBasisNetto = Decimal.Zero
            _gewichtBasisBrutto = Decimal.Zero
            _gewichtLmeNetto = Decimal.Zero
            _gewichtLmeBrutto = Decimal.Zero
            _gewichtVkNetto = Decimal.Zero
            _gewichtVkBrutto = Decimal.Zero
            _gewichtVpNetto = Decimal.Zero
            _gewichtVpBrutto = Decimal.Zero
            Ziellager = ""
            ZielLagerplatzId = 0
            Arbeitsplatz = ""
            ArbeitsplatzAktiv = ""
            Mitarbeiter = ""
            SchichtId = 0
            NveNummernkreis = ""
            MehrprodZulaessig = False
            Restpaletten = ""
            _ladungstraeger = Nothing
            _lagentrenner = Nothing
            _vaterPalette = Nothing
            ' Resets the address fields through the same helpers that SetAdresse uses.
            ClearLieferantenAdresse()
            ClearKundenAdresse()
            VorIdEk = 0
            BelIdEk = 0
            BelegnummerEk = ""
            VorIdVk = 0
            BelIdVk = 0
            BelegnummerVk = ""
            IstFreigegeben = False
            Freigabedatum = Date.FromOADate(0)
            FreigegebenVon = ""
            IstBeendet = False
            IstTemporaer = False
            StatusBearbeiter = ""
            StatusDatum = Date.FromOADate(0)
            ' Failures while resetting user-defined fields are swallowed, so the resets below
            ' still run.
            Try
                For Each udf In Me.UserProperties
                    udf.Value = Nothing
                Next
            Catch
            End Try
            _varianteProduktion = Nothing
            'NUR TEMP INTERN
            MitChargenTmp = False
            MitSerienNummerTmp = False
            MitLagerfuehrungTmp = False
            ' Sets the temporary mode back to manual.
            AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_MANUELL
            'products
            _beleg = Nothing
            _pos = Nothing
            _lagerPos = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

#Region "Adresse"

    ''' <summary>
    ''' Blanks every supplier field, including Lieferant itself, which is why SetLieferant assigns
    ''' the account only after SetAdresse.
    ''' </summary>
    Public Sub ClearLieferantenAdresse()
        LieferantAdressNummer = 0
        Lieferant = ""
        LieferantAnrede = ""
        LieferantName1 = ""
        LieferantName2 = ""
        LieferantZusatz = ""
        LieferantIln = ""
        LieferantMatchcode = ""
        LieferantStrasse = ""
        LieferantLand = ""
        LieferantPlz = ""
        LieferantOrt = ""
    End Sub

    ''' <summary>
    ''' Blanks every customer field, including Kunde itself, which is why SetKunde assigns the
    ''' account only after SetAdresse.
    ''' </summary>
    Public Sub ClearKundenAdresse()
        KundeAdressNummer = 0
        Kunde = ""
        KundeAnrede = ""
        KundeName1 = ""
        KundeName2 = ""
        KundeZusatz = ""
        KundeIln = ""
        KundeMatchcode = ""
        KundeStrasse = ""
        KundeLand = ""
        KundePlz = ""
        KundeOrt = ""
    End Sub

    ''' <summary>
    ''' Clears the chosen side first, so an empty or failed lookup leaves that side blank rather
    ''' than holding old data. An address that the helper reports as empty yields False. A number
    ''' with no row in ELBELORAdressen yields True with blank fields. Zusatz, Strasse, Land, Plz and
    ''' Ort are filled from the Liefer columns.
    ''' </summary>
    Public Function SetAdresse(ByVal adr As Integer, ByVal istKunde As Boolean) As Boolean
        Dim rs As IGenericRecordset = Nothing
        Try
            If istKunde Then
                ClearKundenAdresse()
            Else
                ClearLieferantenAdresse()
            End If
            If Core.Tools.Info.IsNullOrEmpty(adr) Then Return False
            Dim sqlStr As String = "SELECT * FROM ELBELORAdressen WITH(Readuncommitted)"
            sqlStr &= " WHERE Mandant=" & _man.Id
            sqlStr &= " AND Adresse=" & adr
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sqlStr, False)
            If Not rs.EOF Then
                If istKunde Then
                    KundeAdressNummer = adr
                    KundeMatchcode = ConversionHelper.ToString(rs("Matchcode"))
                    KundeAnrede = ConversionHelper.ToString(rs("Anrede"))
                    KundeName1 = ConversionHelper.ToString(rs("Name1"))
                    KundeName2 = ConversionHelper.ToString(rs("Name2"))
                    KundeZusatz = ConversionHelper.ToString(rs("LieferZusatz"))
                    KundeStrasse = ConversionHelper.ToString(rs("LieferStrasse"))
                    KundeLand = ConversionHelper.ToString(rs("LieferLand"))
                    KundePlz = ConversionHelper.ToString(rs("LieferPLZ"))
                    KundeOrt = ConversionHelper.ToString(rs("LieferOrt"))
                Else
                    LieferantAdressNummer = adr
                    LieferantMatchcode = ConversionHelper.ToString(rs("Matchcode"))
                    LieferantAnrede = ConversionHelper.ToString(rs("Anrede"))
                    LieferantName1 = ConversionHelper.ToString(rs("Name1"))
                    LieferantName2 = ConversionHelper.ToString(rs("Name2"))
                    LieferantZusatz = ConversionHelper.ToString(rs("LieferZusatz"))
                    LieferantStrasse = ConversionHelper.ToString(rs("LieferStrasse"))
                    LieferantLand = ConversionHelper.ToString(rs("LieferLand"))
                    LieferantPlz = ConversionHelper.ToString(rs("LieferPLZ"))
                    LieferantOrt = ConversionHelper.ToString(rs("LieferOrt"))
                End If
                ' USER_ILN is read only when the recordset has that column. Otherwise the ILN
                ' stays blank from the earlier clear.
                If rs.Contains("USER_ILN") Then
                    If istKunde Then
                        KundeIln = ConversionHelper.ToString(rs("USER_ILN"))
                    Else
                        LieferantIln = ConversionHelper.ToString(rs("USER_ILN"))
                    End If

                End If
            End If
            Return True
        Catch ex As Exception
            ' Unlike SetArtikel, errors propagate to the caller, and the recordset is still
            ' disposed in Finally.
            Throw
        Finally
            Tools.DisposeRecordset(rs)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the customer account's address number and loads that address. When SetAdresse
    ''' returns False, no customer is set. The customer-specific article data is then refreshed for
    ''' the current article and variant, and the configuration is reloaded for this account.
    ''' </summary>
    Public Function SetKunde(ByVal kto As String) As Boolean
        Dim filter As String = " Mandant= " & _man.Id
        ' 'D' selects customer accounts and 'K' selects supplier accounts in ELBELORKontokorrent.
        filter &= " AND KtoArt='D' "
        filter &= " AND Kto=" & SqlStrings.ToSqlString(kto)
        Dim adr As Integer = ConversionHelper.ToInt32(_man.MainDevice.Lookup.GetValue("Adresse", "ELBELORKontokorrent", filter))
        If Not SetAdresse(adr, True) Then Return False
        Kunde = kto
        RefreshKundenArtikel(True, Artikelnummer, AuspraegungId, Kunde)

        RefreshFromConfig(kto)
        Return True
    End Function

    ''' <summary>
    ''' Follows the same steps as SetKunde for supplier accounts, but refreshes no customer article
    ''' data.
    ''' </summary>
    Public Function SetLieferant(ByVal kto As String) As Boolean
        Dim filter As String = " Mandant= " & _man.Id
        filter &= " AND KtoArt='K' "
        filter &= " AND Kto=" & SqlStrings.ToSqlString(kto)
        Dim adr As Integer = ConversionHelper.ToInt32(_man.MainDevice.Lookup.GetValue("Adresse", "ELBELORKontokorrent", filter))
        If Not SetAdresse(adr, False) Then Return False
        Lieferant = kto
        RefreshFromConfig(kto)
        Return True
    End Function

#End Region


End Class
