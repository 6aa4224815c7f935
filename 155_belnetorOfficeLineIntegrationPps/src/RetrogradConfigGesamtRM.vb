' Collects the settings for a client's production-order feedback and decides which positions of a
' production order get booked retrogradely. The constructor reads the settings from the client's
' PropertyManager, computes MitFertigMeldung from the order, and then derives the booking mode
' through GetBuchenModus. BookMaPosition uses that mode to choose a per-article lookup, a
' per-USER_Standort lookup, or a fixed yes. BookAGPositionen checks whether feedback rows already
' exist for the order's operations. Both methods depend on the client and mode that the
' constructor stores, so construction must finish before either is called.
Imports System.Text
Imports belnetor.Sage100.Integration.Standort.Data

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Public Class RetrogradConfigGesamtRM

  ''' <summary>
  ''' Client used for every property read and database lookup; it is set once by the constructor,
  ''' which rejects Nothing.
  ''' </summary>
  Private _man As Mandant
  Private _retrogradBuchenModus As RetrogradBuchenModus
  ''' <summary>
  ''' Property IDs passed to PropertyManager.GetValue; the value stored under
  ''' ManPropertyDatumFuerGesamt is what ends up in DatumFuerRueckmeldung.
  ''' </summary>
  Const ManPropertyBehandlungRueckmeldungen = 250207801
  Const ManPropertyGesamtRueckmeldungFertigungsmengeSplitten = 250207809
  Const ManPropertyDatumFuerGesamt = 250207811
  Const ManPropertyDatumFuerRueckmeldung = 250207808

#Region " Properties "

  Public Property RetrogradBuchenModus As RetrogradBuchenModus
    Get
      Return _retrogradBuchenModus
    End Get
    Set(value As RetrogradBuchenModus)
      _retrogradBuchenModus = value
    End Set
  End Property

  Public Property MaterialEntnahmeArt As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten
  Public Property MaterialZugangArt As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialZugangArten
  Public Property MaterialZeitBuchungsArt As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten
  Public Property AutomatischBuchenMaterial As Boolean
  Public Property MitFertigungsauftragBeenden As Boolean
  Public Property PpsRueckmeldungenUnterbaugruppen As Short
  Public Property BehandlungRueckmeldungen As BehandlungRueckmeldungen
  Public Property BehandlungRueckmeldungenGesamtFM As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten
  Public Property AutomatischBuchenArbeitsplatz As Boolean
  Public Property AutomatischBuchenFremdfertigung As Boolean
  Public Property MitRuestzeitenBuchen As Boolean
  Public Property MitFertigMeldung As Boolean
  Public Property SplitFertigungsmengenProMonat As Boolean
  Public Property DatumFuerRueckmeldung As DatumFuerRueckmeldung

#End Region

  ''' <summary>
  ''' Falls back to Artikelbezogen when the order has no USER_Standort field, when the field is
  ''' blank or whitespace, or when StandortData has no entry for that name; otherwise it casts the
  ''' entry's ModusRetrogradBuchen number straight to the enum.
  ''' </summary>
  Public Function GetBuchenModus(faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As RetrogradBuchenModus
    Dim standortName As String = If(faBeleg.UserDefinedFields.Contains(PpsKonstanten.FaUserFields.UserStandort), ConversionHelper.ToString(faBeleg.UserDefinedFields(PpsKonstanten.FaUserFields.UserStandort).Value), "")
    If String.IsNullOrWhiteSpace(standortName) Then Return RetrogradBuchenModus.Artikelbezogen
    Dim standortEintrag As belnetor.Sage100.Integration.Standort.Data.Standort

    standortEintrag = belnetor.Sage100.Integration.Standort.Data.StandortData.Get(_man, standortName)
    If standortEintrag Is Nothing Then Return RetrogradBuchenModus.Artikelbezogen
    Return CType(standortEintrag.ModusRetrogradBuchen, belnetor.OfficeLine.Integration.Pps.RetrogradBuchenModus)

  End Function

  ''' <summary>
  ''' Fills every setting from client properties; the booking mode is computed last because
  ''' GetBuchenModus needs _man to be assigned first.
  ''' </summary>
  Public Sub New(man As Mandant, faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

    If man Is Nothing Then Throw New ArgumentNullException("man")
    _man = man

    MaterialEntnahmeArt = CType(_man.PropertyManager.PropertiesAllUsers.PpsMaterialentnahmeBuchen, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten)
    MaterialZugangArt = CType(_man.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialZugangArten)
    MaterialZeitBuchungsArt = CType(_man.PropertyManager.PropertiesAllUsers.PpsGesamtfertigMeldungBuchungsArt, Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten)
    ' Any nonzero property value counts as enabled; the same rule applies to the workstation and
    ' external-production flags below.
    AutomatischBuchenMaterial = Not _man.PropertyManager.PropertiesAllUsers.PpsMaterialrueckmeldungenGesamtrueckmeldung = 0
    PpsRueckmeldungenUnterbaugruppen = CShort(_man.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenUnterbaugruppen)

    ' The raw property values are converted to Int16 and then cast to the enums, so an unexpected
    ' number becomes an undefined enum value rather than an error.
    BehandlungRueckmeldungen = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(ManPropertyBehandlungRueckmeldungen)), BehandlungRueckmeldungen)
    BehandlungRueckmeldungenGesamtFM = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(50862)), Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten)
    AutomatischBuchenArbeitsplatz = Not man.PropertyManager.PropertiesAllUsers.PpsArbeitsplatzrueckmeldungenGesamtrueckmeldung = 0
    AutomatischBuchenFremdfertigung = Not man.PropertyManager.PropertiesAllUsers.PpsFFRueckmeldungenGesamtrueckmeldung = 0

    MitRuestzeitenBuchen = Not (man.PropertyManager.PropertiesAllUsers.GetPpsRueckmeldungenRuestzeiten(-1) = 0)
    SplitFertigungsmengenProMonat = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(ManPropertyGesamtRueckmeldungFertigungsmengeSplitten))
    DatumFuerRueckmeldung = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(ManPropertyDatumFuerGesamt)), DatumFuerRueckmeldung)
    ' A stored value of 0 (Historie) is replaced with AktuellesDatum, so after construction
    ' DatumFuerRueckmeldung is never Historie.
    If DatumFuerRueckmeldung = DatumFuerRueckmeldung.Historie Then DatumFuerRueckmeldung = DatumFuerRueckmeldung.AktuellesDatum

    ' True only when the receipt setting is Zugang and the order's Fertigungsart is not "FF"; an
    ' "FF" order gets False even with Zugang.
    MitFertigMeldung = (MaterialZugangArt = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialZugangArten.Zugang AndAlso faBeleg.Fertigungsart <> "FF")

    _retrogradBuchenModus = GetBuchenModus(faBeleg)
  End Sub

  ''' <summary>
  ''' Overrides the property-based value; VB's CShort(True) yields -1 and CShort(False) yields 0.
  ''' </summary>
  Public Sub New(man As Mandant, faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, mitUnterbaugruppen As Boolean)
    Me.New(man, faBeleg)
    PpsRueckmeldungenUnterbaugruppen = CShort(mitUnterbaugruppen)
  End Sub

  ''' <summary>
  ''' Returns True for InternerTausch positions without any lookup, and True for
  ''' StandortImmerRetrogradBuchen or any mode not listed. The two lookup modes return whatever flag
  ''' is stored for the position's article.
  ''' </summary>
  Public Function BookMaPosition(faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, pos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition) As Boolean
    Dim sw As StringBuilder = New StringBuilder

    If pos.Materialteileart = Materialarten.InternerTausch Then Return True
    Select Case _retrogradBuchenModus
      Case RetrogradBuchenModus.Artikelbezogen
        sw = New StringBuilder
        ' Filters ELBELORArtikel by client and article number; the article number is quoted
        ' through SqlStrings.ToSqlString.
        sw.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id.ToString, SqlStrings.ToSqlString(pos.RessourceNummer))
        Return ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_RetrogradBuchen", "ELBELORArtikel", sw.ToString))
      Case RetrogradBuchenModus.StandortArtikelbezogen
        sw = New StringBuilder
        ' Narrows the lookup to the article, its AuspraegungsHandle (inserted unquoted), and the
        ' order's USER_Standort value (quoted).
        sw.AppendFormat("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2} AND Standort = {3}", _man.Id.ToString, SqlStrings.ToSqlString(pos.RessourceNummer), pos.AuspraegungsHandle, SqlStrings.ToSqlString(ConversionHelper.ToString(faBeleg.UserDefinedField(PpsKonstanten.FaUserFields.UserStandort))))
        Return ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("IstRetrogradBuchen", "abaStandorteArtikel WITH (ReadUnCommitted)", sw.ToString))
      Case RetrogradBuchenModus.StandortImmerRetrogradBuchen
        Return True
    End Select
    Return True

  End Function

  ''' <summary>
  ''' liefert zurück, ob für den Fa noch AG-Summierungen gebucht werden sollen oder nicht
  ''' </summary>
  Public Function BookAGPositionen(faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg) As Boolean
    ' Only the sollGleichIstBeiNichtVorhandenerRM handling inspects existing feedback; every other
    ' mode returns True.
    If BehandlungRueckmeldungen = BehandlungRueckmeldungen.sollGleichIstBeiNichtVorhandenerRM Then

      Dim agPositionen As IEnumerator(Of Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition),
          pos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition,
          sw As StringBuilder,
          agSw As StringBuilder,
          agPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.ArbeitsgangPosition

      Try
        ' Picks operation positions whose RessourceTyp is "AG" in any letter case.
        agPositionen = faBeleg.Positionen.Where(Function(p) p.RessourceTyp.ToUpper = "AG").GetEnumerator

        While agPositionen.MoveNext
          pos = agPositionen.Current
          sw = New StringBuilder
          sw.AppendFormat("Mandant = {0}", _man.Id)
          sw.AppendFormat(" AND BelId = {0}", faBeleg.BelegHandle)
          sw.AppendFormat(" AND Typ = {0}", CShort(PositionenTypen.Arbeitsgang))
          agSw = New StringBuilder
          For Each agPos In pos.ArbeitsgangPositionen
            If agSw.Length > 0 Then
              agSw.AppendFormat(" OR (Arbeitsplatznummer = {0})", SqlStrings.ToSqlString(agPos.RessourceNummerAG))
            Else
              agSw.AppendFormat(" AND ((Arbeitsplatznummer = {0})", SqlStrings.ToSqlString(agPos.RessourceNummerAG))
            End If
          Next
          ' With no work positions the filter stays at client, order and type, so it matches any
          ' operation feedback row of the order.
          If agSw.Length > 0 Then
            sw.AppendFormat("{0})", agSw.ToString)
          End If
          ' The first operation that already has a feedback row stops the scan with False. If
          ' there are no AG positions, or none has feedback, the result is True.
          If _man.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)", sw.ToString) Then Return False
        End While
        Return True
      Finally
        ' The enumerator can still be Nothing here if the Where call threw before the assignment.
        If Not agPositionen Is Nothing Then agPositionen.Dispose()
      End Try
    End If
    Return True
  End Function

End Class

''' <summary>
''' Values are stored as numbers in the client property read by the constructor; 0 stands for the
''' standard handling.
''' </summary>
Public Enum BehandlungRueckmeldungen
  officeLinePpsStandard = 0
  ''' <summary>
  ''' Bestehende Materialrückmeldungen werden mit denen der Gesamtfertigmeldung überschrieben.
  ''' Soll = Ist (Material und Zeit)
  ''' </summary>
  sollGleichIstBeiNichtVorhandenerRM = 1
  ''' <summary>
  ''' Bestehene Materialrückmeldungen werden mit den anteilig gefertigten Mengen aus der F-Meldung überschrieben.
  ''' z.B. Die Ressource oder der Auftrag ist zu 25% gefertigt. Es wird 25% von der Solltzeit und 25% von den Material gebucht.
  ''' </summary>
  anteiligMaterialUndZeitGemFertigmeldung = 2
End Enum

''' <summary>
''' Field names and a group ID shared by the code above; UserStandort is read in both GetBuchenModus
''' and BookMaPosition.
''' </summary>
Public Structure PpsKonstanten
  Structure GruppenKennzeichen
    Const Standorte = 1250209601
  End Structure

  Structure ArtikelUserFields
    Const UserRetrogradBuchen = "USER_RetrogradBuchen"
  End Structure

  Structure FaUserFields
    Const UserReihenfolge = "USER_Reihenfolge"
    Const UserSperrstatus = "USER_Sperrstatus"
    Const UserFaBelIdSource = "USER_SourceBelID"
    Const UserFertigungsmengeAlt = "USER_FertigungsmengeAlt"
    Const UserSollendterminInklPuffer = "USER_SollendterminInklPuffer"
    Const UserSollstartterminInklPuffer = "USER_SollstartterminInklPuffer"
    Const UserStandort = "USER_Standort"
  End Structure

  Structure RmUserFields
    Const UserGesamtFmBatchId = "USER_BatchId"
    Const UserIstVerwendetInGesamtFM = "USER_IstVerwendetInGesamtFM"
    Const UserRueckmeldungArt = "USER_RueckmeldungArt"
    Const UserErfassungsTyp = "USER_ErfassungsTyp"
  End Structure
End Structure

''' <summary>
''' Implicitly numbered from Undefined = 0 to Verlust = 3.
''' </summary>
Public Enum RueckmeldungArt
  Undefined
  Manuell
  Auto
  Verlust
End Enum

''' <summary>
''' Implicitly numbered from Historie = 0 to LetzteMaterialrueckmeldung = 3; the constructor maps
''' the stored Int16 onto these values.
''' </summary>
Public Enum DatumFuerRueckmeldung
  Historie
  AktuellesDatum
  LetzteFertigmeldung
  LetzteMaterialrueckmeldung
End Enum

''' <summary>
''' GetBuchenModus casts stored numbers directly, so the order matters: 0 is Artikelbezogen, 1 is
''' StandortImmerRetrogradBuchen and 2 is StandortArtikelbezogen.
''' </summary>
Public Enum RetrogradBuchenModus
  Artikelbezogen
  StandortImmerRetrogradBuchen
  StandortArtikelbezogen
End Enum
