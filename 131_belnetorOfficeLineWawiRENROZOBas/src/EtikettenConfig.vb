' Holds one article's label, batch, shelf-life, weight, quantity-unit and pallet settings as
' public fields, plus two reference-typed members behind properties. MitChargen and
' MitSeriennummern derive flags from the Short fields. ValidatePalettenEtikett checks the first
' pallet-label set and writes messages into a caller-supplied ApplicationStateInfo. Clone makes a
' shallow copy and then replaces the two reference members with their own clones. Equals compares
' field by field, listing each member by hand, so a field added later is ignored in comparisons
' until a line for it is added there.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' Kapselt aktuelle Konfiguration/Parameter einer Respektive-Verbindung/-Menge (VB-intern)
''' </summary>
Public Class EtikettenConfig

#Region " Felder "
  ''' <summary>
  ''' These identify the article the settings belong to. Equals compares the text fields ignoring
  ''' case, so an Artikelnummer "ab-1" equals "AB-1".
  ''' </summary>
  Public Mandant As Short
  Public Kto As String
  Public Artikelnummer As String
  Public AuspraegungId As Integer
  Public Matchcode As String
  Public Bezeichnung1 As String
  Public Bezeichnung2 As String

  ''' <summary>
  ''' Printer, report and count for the sample label; Equals compares printer and report ignoring
  ''' case and the count exactly.
  ''' </summary>
  Public ProbenetikettDrucker As String
  Public ProbenetikettBericht As String
  Public ProbenetikettAnzahl As Short

  ''' <summary>
  ''' Three parallel name/printer/count sets follow (plain, 2, Vk); ValidatePalettenEtikett checks
  ''' only this first set.
  ''' </summary>
  Public PalettenetikettName As String
  Public PalettenetikettDrucker As String
  Public PalettenetikettAnzahl As Integer

  Public PalettenetikettName2 As String
  Public PalettenetikettDrucker2 As String
  Public PalettenetikettAnzahl2 As Integer

  Public PalettenetikettNameVk As String
  Public PalettenetikettDruckerVk As String
  Public PalettenetikettAnzahlVk As Integer

  ''' <summary>
  ''' MitVaterPalettenEtikett is a flag stored next to its own name, printer, count,
  ''' LadungstraegerKz and preview settings; Equals compares each of them, whatever the flag's
  ''' value.
  ''' </summary>
  Public MitVaterPalettenEtikett As Boolean
  Public VaterPalettenEtikettName As String
  Public VaterPalettenEtikettDrucker As String
  Public VaterPalettenEtikettAnzahl As Integer
  Public VaterPalettenEtikettLadungstraegerKz As String
  Public VaterPalettenEtikettMitVorschau As Boolean

  ''' <summary>
  ''' 0=Kein Präfix
  ''' 1=fester Präfix
  ''' 2=fester Präfix
  ''' 3=LOT(Format: LOT+JJ+MM+TT)
  ''' 4=LOT(Format: LOT+JJ+Woche)
  ''' 5=Format: JJMMTT
  ''' 6=Format: JJWoche (nach Kalenderwoche)
  ''' 7=Format: JJWoche der Konfektionierung ("Verdichtung")
  ''' 8=Format: JJDDD (laufende Nummer pro Tag 0..365
  ''' </summary>
  ''' <remarks>
  ''' <para>0 = Keinen Prefix/Bezeichnung für Chargenbezeichnung</para>
  ''' <para>2 = Prefix/Bezeichnung "MB-" für Chargenbezeichnung + BestellNr.</para>
  ''' <para>1 = Prefix/Bezeichnung "LOT-" für Chargenbezeichnung (Pharma)</para>
  ''' <para>3 = Prefix/Bzeichnung LOT jjmmtt (Chargenbezeichnung immer gleich)</para>
  ''' </remarks>
  Public ChargennummerRegel As Integer
  ''' <summary>
  ''' Equals compares prefix and suffix ignoring case, while ChargennummerRegel above is compared as
  ''' an exact integer.
  ''' </summary>
  Public ChargennummerPraefix As String
  Public ChargennummerSuffix As String
  ''' <summary>
  ''' Chargennummer durch den Benutzer im Chargendialog erfasst (Scanner), 1=ja
  ''' </summary>
  Public ChargennummerManuelleEingabe As Short

  ''' <summary>
  ''' Neue Charge bei Schichtwechsel
  ''' </summary>
  Public ChargenwechselNachSchicht As Short
  ''' <summary>
  ''' Neue Charge wenn nach Mitternacht
  ''' </summary>
  Public ChargenwechselNachDatumswechsel As Short
  ''' <summary>
  ''' Neue Charge je Fertigungsauftrag
  ''' </summary>
  Public ChargenwechselJeFertigungsauftrag As Short

  ''' <summary>
  ''' The Decimal thresholds are compared with Decimal.Equals, which compares numeric value, so 5.0
  ''' and 5.00 are equal although their scale differs.
  ''' </summary>
  Public ChargenwechselNachMengeDiff As Decimal

  Public ChargenwechselNachZeit As Decimal
  ''' <summary>
  ''' Unit text for ChargenwechselNachZeit, compared ignoring case.
  ''' </summary>
  Public ChargenwechselNachZeitME As String
  Public ChargenwechselNachMenge As Decimal

  ''' <summary>
  ''' Compared ignoring case, unlike ChargenProbeJePaletteWdhTyp, which Equals compares
  ''' case-sensitively.
  ''' </summary>
  Public ChargenSonderregel As String

  ''' <summary>
  ''' Wenn zum Zeitpunkt des automatischen Erzeugens der Charge der Wert als 1 definiert ist, so wird die erzeugte Charge automatisch auf gesperrt=0 gesetzt
  ''' </summary>
  Public ChargeSofortFreigeben As Boolean

  ''' <summary>
  ''' Chargenwechsel bei WE "fortsetzen" erlauben
  ''' </summary>
  Public ChargenwechselWEFortsetzen As Boolean
  ''' <summary>
  ''' Neue Charge je N Paletten
  ''' </summary>
  Public ChargenProbeJePalette As Integer
  ''' <summary>
  ''' Probeziehungs-Modus: 0=SpezCharge, 1=wdh. Probeziehung
  ''' </summary>
  Public ChargenProbeJePaletteWdhTyp As String

  ''' <summary>
  ''' Haltbarkeit in us: MHD
  ''' </summary>
  Public MHD As Integer
  ''' <summary>
  ''' MHDME and MHDSonderregel are compared ignoring case; MHDmax and the two Short day settings are
  ''' compared exactly.
  ''' </summary>
  Public MHDME As String
  Public MHDmax As Integer
  Public MHDaufWochentag As Short
  Public MHDaufTagImMonat As Short
  Public MHDSonderregel As String

  ''' <summary>
  ''' Mindesthaltbarkeitsdatum durch den Benutzer/PPS erfasst (Scanner und Chargendialog), 1=ja
  ''' </summary>
  ''' <remarks>Default: 0</remarks>
  Public MHDManuelleEingabe As Short

  ''' <summary>
  ''' Vorlage-Datum für die Berechnung des MHD für neue Chargen
  ''' </summary>
  Public MHDVorlageDatum As DateTime

  ''' <remarks>Default: 0</remarks>
  Public IstChargeOhneMHD As Boolean

  ''' <summary>
  ''' Option für Scanner zum automatisierten Einsetzen des MHD
  ''' </summary>
  Public IstScannerMHDAutovergabe As Boolean

  ''' <summary>
  ''' Compared by value in Equals, like the other Boolean shelf-life flags.
  ''' </summary>
  Public FAChargeOhneMHDWechsel As Boolean

  ''' <summary>
  ''' Net and gross weights for each unit level (Basis, LME, VK, VP); each of the eight is compared
  ''' on its own by numeric value.
  ''' </summary>
  Public GewichtBasisNetto As Decimal
  Public GewichtBasisBrutto As Decimal
  Public GewichtLMENetto As Decimal
  Public GewichtLMEBrutto As Decimal
  Public GewichtVKNetto As Decimal
  Public GewichtVKBrutto As Decimal
  Public GewichtVPNetto As Decimal
  Public GewichtVPBrutto As Decimal

  ''' <summary>
  ''' Lagerverweildauer für Ware 1=fest, 2=je Lagerbewegung
  ''' </summary>
  Public VerweildauerModus As Short

  ''' <summary>
  ''' Haltbarkeit in us: Lagerfähigkeit Hersteller (VK-ME)
  ''' </summary>
  Public VerweildauerHersteller As Integer
  ''' <summary>
  ''' Haltbarkeit in us: Lagerfähigkeit Zentrallager (VE/CU = VK-ME)
  ''' </summary>
  Public VerweildauerZentrallager As Integer
  ''' <summary>
  ''' Haltbarkeit in us: Lagerfähigkeit Verkaufsstelle (Handelseinheit)
  ''' </summary>
  Public VerweildauerVerkaufsstelle As Integer
  ''' <summary>
  ''' Haltbarkeit in us: Lagerfähigkeit Endverbraucher (Verbrauchereinheit)
  ''' </summary>
  Public VerweildauerEndverbraucher As Integer

  ''' <summary>
  ''' Conversion factors here are Decimal, and Equals compares them by value; VerbraucherEinheitME
  ''' is compared ignoring case.
  ''' </summary>
  Public MehrproduktionZulaessig As Boolean
  Public UmrechnungPaletteVerbraucherVP As Decimal
  Public VerbraucherEinheitME As String
  Public VPVKUmrechnung As Decimal

  ''' <summary>
  ''' EAN codes are compared ignoring case.
  ''' </summary>
  Public EANPalette As String
  Public EANUnterVP As String 'Codiert eine Umverpackung innerhalb der Palette (VK-Einheit)

  ''' <summary>
  ''' Lagen and StckLage are Shorts compared exactly; LageHoehe is Decimal.
  ''' </summary>
  Public Lagen As Short
  Public StckLage As Short
  Public LageHoehe As Decimal

  ''' <summary>
  ''' Compared ignoring case in Equals.
  ''' </summary>
  Public NVENummernkreis As String

  Public PreisHandelseinheit1 As Decimal

  Public CUinVKME As Decimal

  ''' <summary>
  ''' Trade-unit factor, quantity type, unit and EAN; MengeArtHandelseinheitDefined further down is
  ''' a separate flag and is compared separately.
  ''' </summary>
  Public UmrechnungHandelseinheit As Decimal
  Public MengeartHandelseinheit As Short
  Public HandelseinheitME As String
  Public EANHandelseinheit As String

  ''' <summary>
  ''' This factor is Double, unlike the Decimal factors. Object.Equals compares it exactly, so a
  ''' value computed as 0.1 + 0.2 does not equal 0.3.
  ''' </summary>
  Public UmrechnungVerbrauchereinheit As Double
  Public MengeartVerbrauchereinheit As Short

  ''' <summary>
  ''' 1 Palettenetikett vor dem Wareneingang drucken, wo die Chargendetails erfasst werden und als Barcode Codiert auf die Palette gedruckt werden.
  ''' An der Waage wird wenn vorhanden die Paletten-Identnummer (vormals nur Chg.Bezeichnung) aus dem Barcode gelesen und die Wägedaten der Charge zugewiesen
  ''' </summary>
  Public PalettenetikettMitChargendialog As Boolean

  ''' <summary>
  ''' 0=fest,1=aenderbar
  ''' </summary>
  Public PaletteMengeIstAenderbar As Boolean

  ''' <summary>
  ''' PickPlatzID is turned into a storage identifier by PickPlatz; LagerPlatzID is only stored and
  ''' compared.
  ''' </summary>
  Public PickPlatzID As Integer
  Public LagerPlatzID As Integer

  Public MengeArtHandelseinheitDefined As Boolean
  Public MengeArtVerbrauchereinheitDefined As Boolean

  ''' <summary>
  ''' The trailing notes give 1 or 0, but MitChargen and MitSeriennummern treat any nonzero value as
  ''' set.
  ''' </summary>
  Public Chargenpflicht As Short '1 or 0
  Public Nachweispflicht As Short '1 or 0

  Public Lagerfuehrung As Short

  ''' <summary>
  ''' For each unit level: Einheit text is compared ignoring case, NKS Shorts are compared exactly,
  ''' and Umrechnung Decimals are compared by value.
  ''' </summary>
  Public MengeBasisEinheit As String
  Public MengeBasisNKS As Short
  Public MengeVKUmrechnung As Decimal
  Public MengeVKEinheit As String
  Public MengeVKNKS As Short
  Public MengeLagerUmrechnung As Decimal
  Public MengeLagerEinheit As String
  Public MengeLagerNKS As Short
  Public MengeVPUmrechnung As Decimal
  Public MengeVPEinheit As String
  Public MengeVPNKS As Short


  Public IstPalettenArtikel As Boolean
  Public IstMengenAufteilungManuell As Boolean

  ''' <summary>
  ''' PAO is compared as an integer; PAOHinweis and PAOME are compared ignoring case.
  ''' </summary>
  Public PAO As Integer
  Public PAOHinweis As String
  Public PAOME As String

  ''' <summary>
  ''' Analysenzertifikat drucken ab 1(sofort) bis 9999(ignorieren)
  ''' </summary>
  ''' <value>Default=1</value>
  Public DruckModusAnalysezertifikat As Integer

  ''' <summary>
  ''' Analysis and QS flags are compared by value; QSPruefungSperrgrund is compared ignoring case.
  ''' </summary>
  Public MitChargenAnalysenEK As Boolean
  Public MitChargenAnalysenVK As Boolean
  Public MitQSPruefung As Boolean
  Public QSPruefungSperrgrund As String

  ''' <summary>
  ''' Equals includes this flag, so two configurations that differ only in MengenDirty are not
  ''' equal.
  ''' </summary>
  Public MengenDirty As Boolean

  ''' <summary>
  ''' The getter returns the backing field as it is, Nothing included. The setter stores the given
  ''' reference without copying it. Clone uses this setter to attach its own copy.
  ''' </summary>
  Public Property Ladungstraeger As ILadungstraeger

    Get
      ' The empty block leaves the getter's result unchanged; nothing is created here.
      If _ladungstraeger Is Nothing Then

      End If
      Return _ladungstraeger
    End Get
    Set(value As ILadungstraeger)
      _ladungstraeger = value
    End Set
  End Property

  ''' <summary>
  ''' Behaves like Ladungstraeger: it returns the stored collection, possibly Nothing, and the
  ''' setter keeps the caller's reference.
  ''' </summary>
  Public Property Lagentrenner() As LadungstraegerCollectionBase

    Get
      If _lagentrenner Is Nothing Then

      End If
      Return _lagentrenner
    End Get
    Set(value As LadungstraegerCollectionBase)
      _lagentrenner = value
    End Set
  End Property

  ''' <summary>
  ''' These are the only non-string reference-type members, which is why Clone copies them
  ''' separately after MemberwiseClone.
  ''' </summary>
  Private _ladungstraeger As ILadungstraeger
  Private _lagentrenner As LadungstraegerCollectionBase
#End Region

#Region " Eigenschaften "

  Public ReadOnly Property MitChargen As Boolean
    Get
      ' Any nonzero value counts, so Chargenpflicht = 2 also gives True.
      Return Me.Chargenpflicht <> 0
    End Get
  End Property

  Public ReadOnly Property MitSeriennummern As Boolean
    Get
      ' As with MitChargen, any nonzero Nachweispflicht gives True.
      Return Me.Nachweispflicht <> 0
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Resolves PickPlatzID for the given Mandant through LagerHelper.GetLagerkennung; the result
  ''' depends entirely on that helper.
  ''' </summary>
  Public Function PickPlatz(man As Mandant) As String

    Return Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, PickPlatzID)
  End Function

#Region " Methoden "

  ''' <summary>
  ''' Checks the three checks one after another without stopping early, so one call reports every
  ''' problem. Only errors make the result False. Example: printer empty, name set, count 3 gives
  ''' one warning and returns True.
  ''' </summary>
  Public Function ValidatePalettenEtikett(ByVal errors As ApplicationStateInfo) As Boolean

    Dim message As String
    Dim res As Boolean = True

    ' A missing printer only adds a warning and leaves res True.
    If Info.IsNullOrEmpty(Me.PalettenetikettDrucker) Then
      message = StringHelper.ReplaceString(String.Format(My.Resources.ErrPALETTENETTIKETT_PRINTER_NOTDEFINED, Me.Artikelnummer))
      errors.AppendWarning(1, message)
    End If

    ' A missing report name is an error and makes the result False.
    If Info.IsNullOrEmpty(Me.PalettenetikettName) Then
      message = String.Format(My.Resources.ErrPALETTENETTIKETT_REPORT_NOTDEFINED, Me.Artikelnummer)
      message = StringHelper.ReplaceString(message)
      errors.AppendError(1, message)
      res = False
    End If

    ' Only exactly 0 is rejected here; any other count, negative ones included, passes this check.
    If Me.PalettenetikettAnzahl = 0 Then
      message = String.Format(My.Resources.ErrPALETTENETTIKETT_ANZAHL_NOTDEFINED, Me.Artikelnummer)
      message = StringHelper.ReplaceString(message)
      errors.AppendError(1, message)
      res = False
    End If

    Return res

  End Function
#End Region

  ''' <summary>
  ''' Returns a new instance whose value fields equal this one's, with its own clones of the load
  ''' carrier and layer separators.
  ''' </summary>
  Public Function Clone() As EtikettenConfig
    Try
      Dim copy As EtikettenConfig
      ' MemberwiseClone copies every field shallowly, so at this point the copy still shares
      ' _ladungstraeger and _lagentrenner with the original; strings can be shared because they
      ' are immutable.
      copy = DirectCast(Me.MemberwiseClone(), EtikettenConfig)

      If Not _ladungstraeger Is Nothing Then
        ' Replacing the shared reference makes later changes to the copy's load carrier leave the
        ' original untouched.
        copy.Ladungstraeger = Me._ladungstraeger.Clone()
      End If

      If Not _lagentrenner Is Nothing Then
        ' Nothing is passed on as the Clone argument; what it controls depends on
        ' LadungstraegerCollectionBase.
        copy.Lagentrenner = Me._lagentrenner.Clone(Nothing)
      End If

      Return copy
    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Ladungsträger immutable (kein Clone), Lagenstrenner weniger geeignet, darum nicht verglichen
  ''' </summary>
  Public Function Equals(config As EtikettenConfig) As Boolean

    ' Compares member by member and returns False at the first difference. Strings mostly ignore
    ' case, Decimals compare by value, and other value types go through Object.Equals, which boxes
    ' both sides and compares equal types by value.
    Try
      ' A null argument is never equal, while two distinct instances with the same values are.
      If config Is Nothing Then
        Return False
      End If

      If (ReferenceEquals(Me, config)) Then
        Return True
      End If

      If Not Object.Equals(config.Mandant, Mandant) Then Return False
      If Not String.Equals(config.Kto, Kto, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not String.Equals(config.Artikelnummer, Artikelnummer, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.AuspraegungId, AuspraegungId) Then Return False
      If Not String.Equals(config.Matchcode, Matchcode, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not String.Equals(config.Bezeichnung1, Bezeichnung1, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not String.Equals(config.Bezeichnung2, Bezeichnung2, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.ChargennummerManuelleEingabe, ChargennummerManuelleEingabe) Then Return False
      If Not String.Equals(config.ChargennummerPraefix, ChargennummerPraefix, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.ChargennummerRegel, ChargennummerRegel) Then Return False
      If Not String.Equals(config.ChargennummerSuffix, ChargennummerSuffix, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.Chargenpflicht, Chargenpflicht) Then Return False
      If Not Object.Equals(config.ChargenProbeJePalette, ChargenProbeJePalette) Then Return False
      ' This is the one string compared with the default ordinal, case-sensitive comparison, so
      ' "a" and "A" differ here.
      If Not String.Equals(config.ChargenProbeJePaletteWdhTyp, ChargenProbeJePaletteWdhTyp) Then Return False
      If Not String.Equals(config.ChargenSonderregel, ChargenSonderregel, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.ChargenwechselJeFertigungsauftrag, ChargenwechselJeFertigungsauftrag) Then Return False
      If Not Object.Equals(config.ChargenwechselNachDatumswechsel, ChargenwechselNachDatumswechsel) Then Return False
      If Not Decimal.Equals(config.ChargenwechselNachMenge, ChargenwechselNachMenge) Then Return False
      If Not Decimal.Equals(config.ChargenwechselNachMengeDiff, ChargenwechselNachMengeDiff) Then Return False
      If Not Object.Equals(config.ChargenwechselNachSchicht, ChargenwechselNachSchicht) Then Return False
      If Not Decimal.Equals(config.ChargenwechselNachZeit, ChargenwechselNachZeit) Then Return False
      If Not [String].Equals(config.ChargenwechselNachZeitME, ChargenwechselNachZeitME, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.ChargenwechselWEFortsetzen, ChargenwechselWEFortsetzen) Then Return False
      If Not Object.Equals(config.ChargeSofortFreigeben, ChargeSofortFreigeben) Then Return False
      If Not Decimal.Equals(config.CUinVKME, CUinVKME) Then Return False
      If Not Object.Equals(config.DruckModusAnalysezertifikat, DruckModusAnalysezertifikat) Then Return False
      If Not String.Equals(config.EANHandelseinheit, EANHandelseinheit, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not String.Equals(config.EANPalette, EANPalette, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not String.Equals(config.EANUnterVP, EANUnterVP, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.FAChargeOhneMHDWechsel, FAChargeOhneMHDWechsel) Then Return False
      If Not Decimal.Equals(config.GewichtBasisBrutto, GewichtBasisBrutto) Then Return False
      If Not Decimal.Equals(config.GewichtBasisNetto, GewichtBasisNetto) Then Return False
      If Not [Decimal].Equals(config.GewichtLMEBrutto, GewichtLMEBrutto) Then Return False
      If Not Decimal.Equals(config.GewichtLMENetto, GewichtLMENetto) Then Return False
      If Not Decimal.Equals(config.GewichtVKBrutto, GewichtVKBrutto) Then Return False
      If Not Decimal.Equals(config.GewichtVKNetto, GewichtVKNetto) Then Return False
      If Not Decimal.Equals(config.GewichtVPBrutto, GewichtVPBrutto) Then Return False
      If Not Decimal.Equals(config.GewichtVPNetto, GewichtVPNetto) Then Return False
      If Not [String].Equals(config.HandelseinheitME, HandelseinheitME, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.IstChargeOhneMHD, IstChargeOhneMHD) Then Return False
      If Not Object.Equals(config.IstMengenAufteilungManuell, IstMengenAufteilungManuell) Then Return False
      If Not Object.Equals(config.IstPalettenArtikel, IstPalettenArtikel) Then Return False
      If Not Object.Equals(config.IstScannerMHDAutovergabe, IstScannerMHDAutovergabe) Then Return False

      ' Both load carriers Nothing counts as equal, and exactly one Nothing as unequal. Otherwise
      ' the other config's carrier decides through its own Equals.
      If Not config.Ladungstraeger Is Nothing Then
        If Not config.Ladungstraeger.Equals(Ladungstraeger) Then Return False
      Else
        If Not Ladungstraeger Is Nothing Then Return False
      End If

      ' The layer separators are compared the same way, through the other config's collection
      ' Equals.
      If Not config.Lagentrenner Is Nothing Then
        If Not config.Lagentrenner.Equals(Lagentrenner) Then Return False
      Else
        If Not Lagentrenner Is Nothing Then Return False
      End If

      If Not Decimal.Equals(config.LageHoehe, LageHoehe) Then Return False
      If Not Object.Equals(config.Lagen, Lagen) Then Return False
      If Not Object.Equals(config.Lagerfuehrung, Lagerfuehrung) Then Return False
      If Not Object.Equals(config.LagerPlatzID, LagerPlatzID) Then Return False
      If Not Object.Equals(config.MehrproduktionZulaessig, MehrproduktionZulaessig) Then Return False
      If Not Object.Equals(config.MengeartHandelseinheit, MengeartHandelseinheit) Then Return False
      If Not Object.Equals(config.MengeArtHandelseinheitDefined, MengeArtHandelseinheitDefined) Then Return False
      If Not Object.Equals(config.MengeartVerbrauchereinheit, MengeartVerbrauchereinheit) Then Return False
      If Not Object.Equals(config.MengeArtVerbrauchereinheitDefined, MengeArtVerbrauchereinheitDefined) Then Return False
      If Not [String].Equals(config.MengeBasisEinheit, MengeBasisEinheit, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.MengeBasisNKS, MengeBasisNKS) Then Return False
      If Not [String].Equals(config.MengeLagerEinheit, MengeLagerEinheit, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.MengeLagerNKS, MengeLagerNKS) Then Return False
      If Not Decimal.Equals(config.MengeLagerUmrechnung, MengeLagerUmrechnung) Then Return False
      If Not Object.Equals(config.MengenDirty, MengenDirty) Then Return False
      If Not [String].Equals(config.MengeVKEinheit, MengeVKEinheit, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.MengeVKNKS, MengeVKNKS) Then Return False
      If Not Decimal.Equals(config.MengeVKUmrechnung, MengeVKUmrechnung) Then Return False
      If Not [String].Equals(config.MengeVPEinheit, MengeVPEinheit, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.MengeVPNKS, MengeVPNKS) Then Return False
      If Not Decimal.Equals(config.MengeVPUmrechnung, MengeVPUmrechnung) Then Return False
      If Not Object.Equals(config.MHD, MHD) Then Return False
      If Not Object.Equals(config.MHDaufTagImMonat, MHDaufTagImMonat) Then Return False
      If Not Object.Equals(config.MHDaufWochentag, MHDaufWochentag) Then Return False
      If Not Object.Equals(config.MHDManuelleEingabe, MHDManuelleEingabe) Then Return False
      If Not Object.Equals(config.MHDmax, MHDmax) Then Return False
      If Not [String].Equals(config.MHDME, MHDME, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.MHDSonderregel, MHDSonderregel, StringComparison.InvariantCultureIgnoreCase) Then Return False
      ' DateTime.Equals compares ticks only, so two equal times with different Kind count as
      ' equal.
      If Not [DateTime].Equals(config.MHDVorlageDatum, MHDVorlageDatum) Then Return False
      If Not Object.Equals(config.MitChargenAnalysenEK, MitChargenAnalysenEK) Then Return False
      If Not Object.Equals(config.MitChargenAnalysenVK, MitChargenAnalysenVK) Then Return False
      If Not Object.Equals(config.MitQSPruefung, MitQSPruefung) Then Return False
      If Not Object.Equals(config.MitVaterPalettenEtikett, MitVaterPalettenEtikett) Then Return False
      If Not Object.Equals(config.Nachweispflicht, Nachweispflicht) Then Return False
      If Not String.Equals(config.NVENummernkreis, NVENummernkreis, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.PaletteMengeIstAenderbar, PaletteMengeIstAenderbar) Then Return False
      If Not Object.Equals(config.PalettenetikettAnzahl, PalettenetikettAnzahl) Then Return False
      If Not Object.Equals(config.PalettenetikettAnzahl2, PalettenetikettAnzahl2) Then Return False
      If Not Object.Equals(config.PalettenetikettAnzahlVk, PalettenetikettAnzahlVk) Then Return False
      If Not [String].Equals(config.PalettenetikettDrucker, PalettenetikettDrucker, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.PalettenetikettDrucker2, PalettenetikettDrucker2, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.PalettenetikettDruckerVk, PalettenetikettDruckerVk, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.PalettenetikettMitChargendialog, PalettenetikettMitChargendialog) Then Return False
      If Not [String].Equals(config.PalettenetikettName, PalettenetikettName, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.PalettenetikettName2, PalettenetikettName2, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.PalettenetikettNameVk, PalettenetikettNameVk, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.PAO, PAO) Then Return False
      If Not [String].Equals(config.PAOHinweis, PAOHinweis, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.PAOME, PAOME, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.PickPlatzID, PickPlatzID) Then Return False
      If Not Decimal.Equals(config.PreisHandelseinheit1, PreisHandelseinheit1) Then Return False
      If Not Object.Equals(config.ProbenetikettAnzahl, ProbenetikettAnzahl) Then Return False
      If Not [String].Equals(config.ProbenetikettBericht, ProbenetikettBericht, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.ProbenetikettDrucker, ProbenetikettDrucker, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.QSPruefungSperrgrund, QSPruefungSperrgrund, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.StckLage, StckLage) Then Return False
      If Not Decimal.Equals(config.UmrechnungHandelseinheit, UmrechnungHandelseinheit) Then Return False
      If Not Decimal.Equals(config.UmrechnungPaletteVerbraucherVP, UmrechnungPaletteVerbraucherVP) Then Return False
      ' Both sides are Double, so equality here means identical Double values.
      If Not Object.Equals(config.UmrechnungVerbrauchereinheit, UmrechnungVerbrauchereinheit) Then Return False
      If Not Object.Equals(config.VaterPalettenEtikettAnzahl, VaterPalettenEtikettAnzahl) Then Return False
      If Not [String].Equals(config.VaterPalettenEtikettDrucker, VaterPalettenEtikettDrucker, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.VaterPalettenEtikettLadungstraegerKz, VaterPalettenEtikettLadungstraegerKz, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.VaterPalettenEtikettMitVorschau, VaterPalettenEtikettMitVorschau) Then Return False
      If Not [String].Equals(config.VaterPalettenEtikettName, VaterPalettenEtikettName, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not [String].Equals(config.VerbraucherEinheitME, VerbraucherEinheitME, StringComparison.InvariantCultureIgnoreCase) Then Return False
      If Not Object.Equals(config.VerweildauerEndverbraucher, VerweildauerEndverbraucher) Then Return False
      If Not Object.Equals(config.VerweildauerHersteller, VerweildauerHersteller) Then Return False
      If Not Object.Equals(config.VerweildauerModus, VerweildauerModus) Then Return False
      If Not Object.Equals(config.VerweildauerVerkaufsstelle, VerweildauerVerkaufsstelle) Then Return False
      If Not Object.Equals(config.VerweildauerZentrallager, VerweildauerZentrallager) Then Return False
      If Not Decimal.Equals(config.VPVKUmrechnung, VPVKUmrechnung) Then Return False

      ' Reached only when every comparison above has matched.
      Return True
    Catch ex As Exception
      Throw
    End Try
  End Function

End Class
