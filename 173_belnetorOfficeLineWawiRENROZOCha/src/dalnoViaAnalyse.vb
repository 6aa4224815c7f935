' Holds one stored batch analysis row and lets callers load, edit and delete it. Initialize
' supplies the client connection and the two characteristic helpers that later calls use. Load
' reads the row by client and ID with a parameterised query, then loads the characteristic to
' learn its Type and blanks the actual-value fields that Type does not use. Setters mark the
' object dirty only on a real change. Changing an actual value asks ChargenAnalysenDataProvider
' for a new rating, and changing MerkmalID pulls in master data and article targets. Saving,
' rating and tolerance checks all go to that provider, which receives the whole object.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration


''' <summary>
''' One quality analysis of a batch, stored in dalnoViaAnalysen per client and AnalysenID.
''' Initialize must run before any other member, because the client and the helper objects come from
''' there. Actual, target and tolerance values are each held in three parallel fields (Num, Text,
''' Date), and the characteristic's Type decides which one counts.
''' </summary>
Public Class dalnoViaAnalyse
#Region "  Declarations  "
    Private Const _modulname As String = "dalnoViaAnalyse"

    '==========================================================================================
    '= Chargen Eigenschaften
    '==========================================================================================
    Private _man As Mandant
  ''' <summary>
  ''' Characteristic master record, created by Initialize and reloaded when MerkmalID changes or
  ''' Load runs. Its Type picks which of the Num, Text or Date fields the value and formatting
  ''' members read, and its Nks and Size drive rounding and truncation.
  ''' </summary>
  Private _abaAnalysenMerkmal As abaAnalysenMerkmal
  ''' <summary>
  ''' Article-specific target settings for the current article, Auspraegung and characteristic. Only
  ''' the MerkmalID setter loads it, and it is the source that setter copies the Sollwert and
  ''' tolerance fields from.
  ''' </summary>
  Private _abaArtikelAnalysenMerkmal As abaArtikelAnalysenMerkmal
#Region "Bearbeitung"
    ' Identifikation
    Private _analysenID As Integer
    ''' <summary>
    ''' Empty after Clear. While it is empty, RecalcBewertung does nothing and the MerkmalID setter
    ''' skips the article target lookup, so set it before MerkmalID.
    ''' </summary>
    Private _artikelnummer As String
    ''' <summary>
    ''' Together with the article number, this keys the article target lookup in the MerkmalID
    ''' setter and in the own-article branch of RefreshMerkmalSollwerte.
    ''' </summary>
    Private _auspraegungID As Integer
    Private _charge As String
    ''' <summary>
    ''' Clear puts the text EMPTY here as a marker. RefreshMerkmalSollwerte treats any other value
    ''' as the article number whose targets apply.
    ''' </summary>
    Private _analysenReferenz As String
#End Region
#Region "   Standard  "
    ' Analysemerkmal
    Private _merkmalID As Integer
    ''' <summary>
    ''' Filled from the characteristic by the MerkmalID setter, but Load takes it from the stored
    ''' row, so it can differ from the current master data.
    ''' </summary>
    Private _bezeichnung As String
    Private _analysenReferenzBezeichnung As String
    Private _merkmalGruppe As Integer
    ' Palette
    Private _probenPalette As String
    Private _probenQuelle As String
#End Region
#Region "  Impfling-Analyse  "
    Private _wiederholungsID As Integer
    Private _wiederholungsTyp As String
#End Region
    ' MESSUNG
    Private _bemerkungen As String
    Private _bearbeiter As String
    Private _datum As Date

    ''' <summary>
    ''' StatusBearbeiter and StatusDatum get the same lazy defaults as Bearbeiter and Datum: the
    ''' client's user name, and the current time on first read when the field is empty or rejected
    ''' by DateTimeHelper.IsValidDate.
    ''' </summary>
    Private _statusBearbeiter As String
    Private _statusDatum As Date


    '==========================================================================================
    '= Baustein Eigenschaften
    '==========================================================================================
    Private _dirty As Boolean
#End Region
#Region " BO Eigenschaften "
  Private _istwertOperator As String
    '' Istwert
    Private _istwertNum As Nullable(Of Decimal)
    ''' <summary>
    ''' After Load this is Nothing when the column is DB NULL and the characteristic is a string
    ''' type, whereas Clear and the non-string branches of Load leave String.Empty.
    ''' </summary>
    Private _istwertText As String
    Private _istwertDate As Nullable(Of Date)
    '' Sollwert
    Private _sollwertNum As Nullable(Of Decimal)
    ''' <summary>
    ''' The three Sollwert fields are filled from the article settings by the MerkmalID setter, from
    ''' the row by Load, and per Type by RefreshMerkmalSollwerte. Of these, only the setter marks
    ''' the object dirty.
    ''' </summary>
    Private _sollwertText As String
    Private _sollwertDate As Nullable(Of Date)
    '' Sollwert-TOLERANZ absolut MIN
    Private _toleranzAbsolutMinNum As Nullable(Of Decimal)
    Private _toleranzAbsolutMinText As String
    Private _toleranzAbsolutMinDate As Nullable(Of Date)
    '' Sollwert-TOLERANZ absolut MAX
    Private _toleranzAbsolutMaxNum As Nullable(Of Decimal)
    Private _toleranzAbsolutMaxText As String
    Private _toleranzAbsolutMaxDate As Nullable(Of Date)
    '' Bewertung
  Private _bewertung As Nullable(Of Decimal)
  ''' <summary>
  ''' Three-state flag in which Nothing means not determined. RefreshToleranz resets it and calls
  ''' the provider only for an analysis with a positive ID.
  ''' </summary>
  Private _istAusserToleranz As Nullable(Of Boolean)
#End Region

#Region " Constructor "
  ''' <summary>
  ''' Leaves both helpers and the client unset, so any member that touches _abaAnalysenMerkmal or
  ''' _man fails with a NullReferenceException until Initialize runs.
  ''' </summary>
  Public Sub New()
  End Sub

#End Region

#Region " Funktionen und Properties "

#Region " abaAnalysenMerkmal Klasse "
  ''' <summary>
  ''' Returns the helper instance itself, so changes a caller makes to it affect this analysis's
  ''' Type-dependent behaviour.
  ''' </summary>
  Public ReadOnly Property abaAnalysenMerkmal() As abaAnalysenMerkmal
    Get
      Return _abaAnalysenMerkmal
    End Get
  End Property

  Public ReadOnly Property abaArtikelAnalysenMerkmal() As abaArtikelAnalysenMerkmal
    Get
      Return _abaArtikelAnalysenMerkmal
    End Get
  End Property
#End Region


  ''' <summary>
  ''' Read-only from outside. Only Load, CopyValues (when onlyInfos is False), Clear and
  ''' SetAnalysenId change it, and RefreshToleranz treats zero or below as not yet stored.
  ''' </summary>
  Public ReadOnly Property AnalysenID() As Integer
        Get
            Return _analysenID
        End Get
    End Property

    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(ByVal Value As String)
            ' Both sides pass through ConversionHelper.ToString before the ordinal, case-sensitive
            ' String.Equals, so an unchanged value returns early and leaves _dirty untouched. The
            ' other string setters follow the same pattern.
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_artikelnummer))) Then
                Exit Property
            End If

            _artikelnummer = Value
            _dirty = True
        End Set
    End Property

    Public Property AuspraegungID() As Integer
        Get
            Return _auspraegungID
        End Get
        Set(ByVal Value As Integer)
            ' Object.Equals boxes both integers and compares their values, so reassigning the same
            ' number does nothing.
            If (Object.Equals(Value, _auspraegungID)) Then
                Exit Property
            End If

            _auspraegungID = Value
            _dirty = True
        End Set
    End Property

    Public Property Charge() As String
        Get
            Return _charge
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_charge))) Then
                Exit Property
            End If

            _charge = Value
            _dirty = True
        End Set
    End Property

    Public Property AnalysenReferenz() As String
        Get
            Return _analysenReferenz
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_analysenReferenz))) Then
                Exit Property
            End If

            _analysenReferenz = Value
            _dirty = True
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new characteristic reloads its master data and, when an article number is set,
    ''' the article's target and tolerance settings. Set Artikelnummer and AuspraegungID first,
    ''' otherwise only Bezeichnung and MerkmalGruppe are refreshed.
    ''' </summary>
    Public Property MerkmalID() As Integer
        Get
            Return _merkmalID
        End Get
        Set(ByVal Value As Integer)
            ' A fresh error collector is created for each assignment, and its text surfaces only
            ' when the characteristic itself fails to load.
            Dim errors As New ApplicationStateInfo()

            If (Object.Equals(Value, _merkmalID)) Then
                Exit Property
            End If

            _merkmalID = Value
            ' Both helpers are cleared before any load, so after assigning zero or a negative ID
            ' the characteristic helper keeps whatever a cleared instance reports, including its
            ' Type.
            _abaAnalysenMerkmal.Clear()
            _abaArtikelAnalysenMerkmal.Clear()

            If (_merkmalID > 0) Then
                ' A failed characteristic load aborts with an ApplicationException carrying the
                ' collected messages. At that point _merkmalID already holds the new value, and
                ' _dirty is not set.
                If Not _abaAnalysenMerkmal.Load(_merkmalID, errors) Then
                    Throw New ApplicationException(errors.GetDescriptionSummary)
                End If
                _bezeichnung = _abaAnalysenMerkmal.Bezeichnung
                _merkmalGruppe = _abaAnalysenMerkmal.MerkmalGruppe
            End If

            ' Without an article number no article targets can be looked up, but the jump still
            ' marks the object dirty.
            If String.IsNullOrEmpty(_artikelnummer) Then
                GoTo ExitFunction
            End If

            ' When the article has no settings for this characteristic, the load fails quietly and
            ' the previous Sollwert and tolerance fields stay as they were.
            If Not _abaArtikelAnalysenMerkmal.Load(_artikelnummer, _auspraegungID, _merkmalID, True, errors) Then
                GoTo ExitFunction
            End If

            ' Only after a successful article load are all nine target and tolerance fields
            ' overwritten, in every representation regardless of Type.
            _sollwertDate = _abaArtikelAnalysenMerkmal.SollwertDate
            _sollwertNum = _abaArtikelAnalysenMerkmal.SollwertNum
            _sollwertText = _abaArtikelAnalysenMerkmal.SollwertText
            _toleranzAbsolutMinDate = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMinDate
            _toleranzAbsolutMinNum = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMinNum
            _toleranzAbsolutMinText = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMinText
            _toleranzAbsolutMaxDate = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMaxDate
            _toleranzAbsolutMaxNum = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMaxNum
            _toleranzAbsolutMaxText = _abaArtikelAnalysenMerkmal.ToleranzAbsolutMaxText

ExitFunction:
            ' Every path past the equality check that does not throw ends here, so a changed
            ' characteristic marks the object dirty even when no article targets were loaded.
            _dirty = True
        End Set
    End Property

    Public Property Bezeichnung() As String
        Get
            Return _bezeichnung
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_bezeichnung))) Then
                Exit Property
            End If

            _bezeichnung = Value
            _dirty = True
        End Set
    End Property

    Public Property AnalysenReferenzBezeichnung() As String
        Get
            Return _analysenReferenzBezeichnung
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_analysenReferenzBezeichnung))) Then
                Exit Property
            End If

            _analysenReferenzBezeichnung = Value
            _dirty = True
        End Set
    End Property

    ''' <summary>
    ''' The MerkmalID setter also writes this field from the characteristic, so a later
    ''' characteristic change overwrites a value set here.
    ''' </summary>
    Public Property MerkmalGruppe() As Integer
        Get
            Return _merkmalGruppe
        End Get
        Set(ByVal Value As Integer)
            If (Object.Equals(Value, _merkmalGruppe)) Then
                Exit Property
            End If

            _merkmalGruppe = Value
            _dirty = True
        End Set
    End Property

    Public Property ProbenPalette() As String
        Get
            Return _probenPalette
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_probenPalette))) Then
                Exit Property
            End If

            _probenPalette = Value
            _dirty = True
        End Set
    End Property

    Public Property ProbenQuelle() As String
        Get
            Return _probenQuelle
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_probenQuelle))) Then
                Exit Property
            End If

            _probenQuelle = Value
            _dirty = True
        End Set
    End Property

    Public Property WiederholungsID() As Integer
        Get
            Return _wiederholungsID
        End Get
        Set(ByVal Value As Integer)
            If (Object.Equals(Value, _wiederholungsID)) Then
                Exit Property
            End If

            _wiederholungsID = Value
            _dirty = True
        End Set
    End Property

    Public Property WiederholungsTyp() As String
        Get
            Return _wiederholungsTyp
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_wiederholungsTyp))) Then
                Exit Property
            End If

            _wiederholungsTyp = Value
            _dirty = True
        End Set
    End Property

    Public Property Bemerkungen() As String
        Get
            Return _bemerkungen
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_bemerkungen))) Then
                Exit Property
            End If

            _bemerkungen = Value
            _dirty = True
        End Set
    End Property

    Public Property Bearbeiter() As String
        Get
            ' Reading fills an empty editor with the client's current user name and keeps it,
            ' without setting _dirty. This needs the client from Initialize.
            If (String.IsNullOrEmpty(_bearbeiter)) Then
                _bearbeiter = _man.Benutzer.Name
            End If

            Return _bearbeiter
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_bearbeiter))) Then
                Exit Property
            End If

            _bearbeiter = Value
            _dirty = True
        End Set
    End Property

    Public Property Datum() As Date
        Get
            ' Any date DateTimeHelper.IsValidDate rejects is replaced by Date.Now and kept, so two
            ' reads return the same moment, and _dirty stays unchanged.
            If (Not DateTimeHelper.IsValidDate(_datum)) Then
                _datum = Date.Now
            End If

            Return _datum
        End Get
        Set(ByVal Value As Date)
            ' Date.Equals compares ticks, so a value that differs by a single tick marks the
            ' object dirty.
            If (Date.Equals(Value, _datum)) Then
                Exit Property
            End If

            _datum = Value
            _dirty = True
        End Set
    End Property

    Public Property StatusBearbeiter() As String
        Get
            If (String.IsNullOrEmpty(_statusBearbeiter)) Then
                _statusBearbeiter = _man.Benutzer.Name
            End If

            Return _statusBearbeiter
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_statusBearbeiter))) Then
                Exit Property
            End If

            _statusBearbeiter = Value
            _dirty = True
        End Set
    End Property

    Public Property StatusDatum() As Date
        Get
            If (Not DateTimeHelper.IsValidDate(_statusDatum)) Then
                _statusDatum = Date.Now
            End If

            Return _statusDatum
        End Get
        Set(ByVal Value As Date)
            If (Date.Equals(Value, _statusDatum)) Then
                Exit Property
            End If

            _statusDatum = Value
            _dirty = True
        End Set
    End Property

    ''' <summary>
    ''' Load and Clear reset the flag, and setters raise it only on a real change. This public
    ''' setter lets callers reset or raise it themselves.
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal Value As Boolean)
            _dirty = Value
        End Set
    End Property

    Public Property IstwertOperator() As String
        Get
            Return _istwertOperator
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_istwertOperator))) Then
                Exit Property
            End If

            _istwertOperator = Value
            _dirty = True
        End Set
    End Property

    Public Property IstwertNum() As Nullable(Of Decimal)
        Get
            Return _istwertNum
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            ' Object.Equals treats two empty Nullable values as equal and compares decimals by
            ' value, so replacing 1.50 with 1.5 counts as no change and triggers no recalculation.
            If (Object.Equals(Value, _istwertNum)) Then
                Exit Property
            End If

            _istwertNum = Value
            _dirty = True

            ' Each real change to any actual-value representation asks the provider for a new
            ' rating. RecalcBewertung returns early while the article number is empty or the
            ' characteristic ID is not positive.
            RecalcBewertung()
        End Set
    End Property

    Public Property IstwertText() As String
        Get
            Return _istwertText
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_istwertText))) Then
                Exit Property
            End If

            _istwertText = Value
            _dirty = True

            RecalcBewertung()
        End Set
    End Property

    Public Property IstwertDate() As Nullable(Of Date)
        Get
            Return _istwertDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If (Object.Equals(Value, _istwertDate)) Then
                Exit Property
            End If

            _istwertDate = Value
            _dirty = True

            RecalcBewertung()
        End Set
    End Property

    ''' <summary>
    ''' Unlike the actual-value setters, the target and tolerance setters only mark the object dirty
    ''' and leave the rating alone.
    ''' </summary>
    Public Property SollwertNum() As Nullable(Of Decimal)
        Get
            Return _sollwertNum
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If (Object.Equals(Value, _sollwertNum)) Then
                Exit Property
            End If

            _sollwertNum = Value
            _dirty = True
        End Set
    End Property

    Public Property SollwertText() As String
        Get
            Return _sollwertText
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_sollwertText))) Then
                Exit Property
            End If

            _sollwertText = Value
            _dirty = True
        End Set
    End Property

    Public Property SollwertDate() As Nullable(Of Date)
        Get
            Return _sollwertDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If (Object.Equals(Value, _sollwertDate)) Then
                Exit Property
            End If

            _sollwertDate = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMinNum() As Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMinNum
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If (Object.Equals(Value, _toleranzAbsolutMinNum)) Then
                Exit Property
            End If

            _toleranzAbsolutMinNum = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMinText() As String
        Get
            Return _toleranzAbsolutMinText
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_toleranzAbsolutMinText))) Then
                Exit Property
            End If

            _toleranzAbsolutMinText = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMinDate() As Nullable(Of Date)
        Get
            Return _toleranzAbsolutMinDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If (Object.Equals(Value, _toleranzAbsolutMinDate)) Then
                Exit Property
            End If

            _toleranzAbsolutMinDate = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMaxNum() As Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMaxNum
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If (Object.Equals(Value, _toleranzAbsolutMaxNum)) Then
                Exit Property
            End If

            _toleranzAbsolutMaxNum = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMaxText() As String
        Get
            Return _toleranzAbsolutMaxText
        End Get
        Set(ByVal Value As String)
            If (String.Equals(ConversionHelper.ToString(Value), ConversionHelper.ToString(_toleranzAbsolutMaxText))) Then
                Exit Property
            End If

            _toleranzAbsolutMaxText = Value
            _dirty = True
        End Set
    End Property

    Public Property ToleranzAbsolutMaxDate() As Nullable(Of Date)
        Get
            Return _toleranzAbsolutMaxDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If (Object.Equals(Value, _toleranzAbsolutMaxDate)) Then
                Exit Property
            End If

            _toleranzAbsolutMaxDate = Value
            _dirty = True
        End Set
    End Property

    ''' <summary>
    ''' Returns the field matching the characteristic's Type: text for strings, date for date/time,
    ''' and the decimal for every other type, including Boolean, Integer, Long and Currency. An
    ''' empty Nullable boxes to Nothing.
    ''' </summary>
    Public ReadOnly Property Istwert() As Object
        Get
            Select Case (_abaAnalysenMerkmal.Type)
                Case obvetorEnum.olUserType.olString
                    Return _istwertText
                Case obvetorEnum.olUserType.olDateTime
                    Return _istwertDate
                Case Else
                    Return _istwertNum
            End Select
        End Get
    End Property

    Public ReadOnly Property Sollwert() As Object
        Get
            Select Case (_abaAnalysenMerkmal.Type)
                Case obvetorEnum.olUserType.olString
                    Return _sollwertText
                Case obvetorEnum.olUserType.olDateTime
                    Return _sollwertDate
                Case Else
                    Return _sollwertNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Uses the same Type dispatch as Istwert, applied to the lower bound. Like all these getters,
    ''' it throws while the characteristic helper is unset.
    ''' </summary>
    Public ReadOnly Property ToleranzAbsolutMin() As Object
        Get
            Select Case (_abaAnalysenMerkmal.Type)
                Case obvetorEnum.olUserType.olString
                    Return _toleranzAbsolutMinText
                Case obvetorEnum.olUserType.olDateTime
                    Return _toleranzAbsolutMinDate
                Case Else
                    Return _toleranzAbsolutMinNum
            End Select
        End Get
    End Property

    Public ReadOnly Property ToleranzAbsolutMax() As Object
        Get
            Select Case (_abaAnalysenMerkmal.Type)
                Case obvetorEnum.olUserType.olString
                    Return _toleranzAbsolutMaxText
                Case obvetorEnum.olUserType.olDateTime
                    Return _toleranzAbsolutMaxDate
                Case Else
                    Return _toleranzAbsolutMaxNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored rating as it is, without computing anything, so it reflects the last
    ''' RecalcBewertung, Load, CopyValues or SetBewertung.
    ''' </summary>
    Public ReadOnly Property Bewertung() As Nullable(Of Decimal)
        Get
            If (_dirty) Then
            End If

            Return _bewertung
        End Get
    End Property

    Public ReadOnly Property IstAusserToleranz() As Nullable(Of Boolean)
        Get
            If (_dirty) Then
            End If

            Return _istAusserToleranz
        End Get
    End Property

    ''' <summary>
    ''' On a first call Clear runs before the helpers exist, so it skips the characteristic helper.
    ''' Repeated calls replace both helpers with new instances tied to the given client and reset
    ''' all values.
    ''' </summary>
    Public Function Initialize(man As Mandant) As Boolean
        If (man Is Nothing) Then
            Throw New System.ArgumentNullException("man")
        End If

        Try
            Clear()
            _man = man

            ' Each helper gets the client before it loads anything, which is why _man is stored
            ' first.
            _abaAnalysenMerkmal = New abaAnalysenMerkmal
            _abaAnalysenMerkmal.Initialize(_man)

            _abaArtikelAnalysenMerkmal = New abaArtikelAnalysenMerkmal
            _abaArtikelAnalysenMerkmal.Initialize(_man)

            ' Any exception from Clear or the helpers' Initialize propagates unchanged, so the
            ' method never returns False.
            Return True
        Catch ex As Exception
            Throw
        End Try
  End Function

  ''' <summary>
  ''' Starts a fresh analysis for a known characteristic. Because Initialize has just emptied the
  ''' article number, the MerkmalID assignment loads only master data, not article targets, and a
  ''' failed load surfaces as an ApplicationException.
  ''' </summary>
  Public Sub Initialize(man As Mandant, merkmalId As Integer)
    If (man Is Nothing) Then
      Throw New System.ArgumentNullException("man")
    End If
    ' IDs of zero or below are rejected through ArgumentNullException before any state is reset.
    If (merkmalId <= 0) Then
      Throw New System.ArgumentNullException("merkmalId")
    End If

    Dim errors As New ApplicationStateInfo

    Try
      Initialize(man)
      ' Merkmal erzwingen
      _merkmalID = 0
      Me.MerkmalID = merkmalId
    Catch ex As Exception
      Throw
    End Try
  End Sub

    ''' <summary>
    ''' Assigns the key directly, without marking the object dirty.
    ''' </summary>
    Public Sub SetAnalysenId(ByVal id As Integer)
        _analysenID = id
    End Sub

    ''' <summary>
    ''' Writes the rating directly, bypassing _dirty, with no check against the characteristic.
    ''' </summary>
    Public Sub SetBewertung(ByVal value As Nullable(Of Decimal))
        _bewertung = value
    End Sub

    Public Sub SetIstAusserToleranz(ByVal value As Nullable(Of Boolean))
        _istAusserToleranz = value
    End Sub

    ''' <summary>
    ''' Formats by Type. Text is returned unchanged, which can be Nothing after Load. A date uses
    ''' Date.ToString in the current culture when either DateTimeHelper check accepts it. Numbers
    ''' are rounded to the characteristic's Nks decimals, and String.Empty covers anything absent.
    ''' </summary>
    Public Function IstwertFormatiert() As String
    Select Case (_abaAnalysenMerkmal.Type)
      Case obvetorEnum.olUserType.olString
        Return _istwertText
      Case obvetorEnum.olUserType.olDateTime
        If (_istwertDate.HasValue) Then
          If DateTimeHelper.IsValidDate(_istwertDate.Value) Then
            Return _istwertDate.Value.ToString
          ElseIf DateTimeHelper.IsValidDateTime(_istwertDate.Value) Then
            Return _istwertDate.Value.ToString
          Else
            Return String.Empty
          End If
        Else
          Return String.Empty
        End If

      Case Else
        If _istwertNum.HasValue Then
          ' MidpointRounding.ToEven rounds ties to the even digit: with Nks 2, 2.345 becomes 2.34
          ' and 2.355 becomes 2.36. Decimal.Round throws if Nks lies outside 0 to 28.
          Return Decimal.Round(_istwertNum.Value, _abaAnalysenMerkmal.Nks, MidpointRounding.ToEven).ToString
        Else
          Return String.Empty
        End If
    End Select
  End Function

    ''' <summary>
    ''' Applies the same rules to the target. A target refreshed by RefreshMerkmalSollwerte is
    ''' String.Empty rather than Nothing when its text column is NULL.
    ''' </summary>
    Public Function SollwertFormatiert() As String
    Select Case (_abaAnalysenMerkmal.Type)
      Case obvetorEnum.olUserType.olString
        Return _sollwertText
      Case obvetorEnum.olUserType.olDateTime
        If (_sollwertDate.HasValue) Then
          If DateTimeHelper.IsValidDate(_sollwertDate.Value) Then
            Return _sollwertDate.Value.ToString
          ElseIf DateTimeHelper.IsValidDateTime(_sollwertDate.Value) Then
            Return _sollwertDate.Value.ToString
          Else
            Return String.Empty
          End If
        Else
          Return String.Empty
        End If

      Case Else
        If _sollwertNum.HasValue Then
          Return Decimal.Round(_sollwertNum.Value, _abaAnalysenMerkmal.Nks, MidpointRounding.ToEven).ToString
        Else
          Return String.Empty
        End If
    End Select
  End Function

  ''' <summary>
  ''' Applies the same formatting rules to the lower tolerance bound.
  ''' </summary>
  Public Function ToleranzAbsolutMinFormatiert() As String
    Select Case (_abaAnalysenMerkmal.Type)
      Case obvetorEnum.olUserType.olString
        Return _toleranzAbsolutMinText
      Case obvetorEnum.olUserType.olDateTime
        If (_toleranzAbsolutMinDate.HasValue) Then
          If DateTimeHelper.IsValidDate(_toleranzAbsolutMinDate.Value) Then
            Return _toleranzAbsolutMinDate.Value.ToString
          ElseIf DateTimeHelper.IsValidDateTime(_toleranzAbsolutMinDate.Value) Then
            Return _toleranzAbsolutMinDate.Value.ToString
          Else
            Return String.Empty
          End If
        Else
          Return String.Empty
        End If

      Case Else
        If _toleranzAbsolutMinNum.HasValue Then
          Return Decimal.Round(_toleranzAbsolutMinNum.Value, _abaAnalysenMerkmal.Nks, MidpointRounding.ToEven).ToString
        Else
          Return String.Empty
        End If
    End Select
  End Function

  ''' <summary>
  ''' Applies the same formatting rules to the upper tolerance bound.
  ''' </summary>
  Public Function ToleranzAbsolutMaxFormatiert() As String
    Select Case (_abaAnalysenMerkmal.Type)
      Case obvetorEnum.olUserType.olString
        Return _toleranzAbsolutMaxText
      Case obvetorEnum.olUserType.olDateTime
        If (_toleranzAbsolutMaxDate.HasValue) Then
          If DateTimeHelper.IsValidDate(_toleranzAbsolutMaxDate.Value) Then
            Return _toleranzAbsolutMaxDate.Value.ToString
          ElseIf DateTimeHelper.IsValidDateTime(_toleranzAbsolutMaxDate.Value) Then
            Return _toleranzAbsolutMaxDate.Value.ToString
          Else
            Return String.Empty
          End If
        Else
          Return String.Empty
        End If

      Case Else
        If _toleranzAbsolutMaxNum.HasValue Then
          Return Decimal.Round(_toleranzAbsolutMaxNum.Value, _abaAnalysenMerkmal.Nks, MidpointRounding.ToEven).ToString
        Else
          Return String.Empty
        End If
    End Select
  End Function

  ''' <summary>
  ''' Removes the stored row for the given ID within the current client. This instance's fields stay
  ''' as they are, so the object still carries the deleted analysis's data and ID.
  ''' </summary>
  Public Function Delete(ByVal analysenID As Integer, ByVal errors As ApplicationStateInfo) As Boolean
    Dim conditionBuilder As New System.Text.StringBuilder
    Dim sqlBuilder As New System.Text.StringBuilder

    Try
      If errors Is Nothing Then
        ' A caller passing Nothing gets a local collector, so the 5202 message is not returned and
        ' only the False result remains.
        errors = New ApplicationStateInfo
      End If

      Dim bError As Boolean = False

      If bError = False Then
        '' Condition
        conditionBuilder = New System.Text.StringBuilder
        ' Both keys are numeric and are formatted straight into the statement text. The client ID
        ' comes from the client set by Initialize.
        conditionBuilder.AppendFormat("(Mandant = {0})", _man.Id)
        conditionBuilder.AppendFormat(" AND (AnalysenID = {0})", analysenID)

        '' SQL
        sqlBuilder = New System.Text.StringBuilder
        sqlBuilder.AppendFormat("DELETE FROM {0}", "dalnoViaAnalysen")
        sqlBuilder.AppendFormat(" WHERE {0}", conditionBuilder.ToString)

        Try
          ' The number of affected rows is ignored, so deleting an ID that does not exist returns
          ' True.
          _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString)
        Catch ex As Exception
          bError = True
          errors.AppendErrorWithSource(5202, _
                                       String.Format(My.Resources.NLS_DeleteFailed, "Chargenanalyse", _
                                       ex.Message), "dalnoViaAnalyse::Delete")
        End Try
      End If

      Return Not bError
    Catch ex As Exception
      ' Failures outside the statement, such as an unset client, are shown through
      ' Bfct.CatchException with an OK-only message box and yield False.
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Replaces the whole state with one stored row. Clear runs first, so a missing row leaves the
  ''' object empty. The row comes next, then the characteristic for its Type, and _dirty is reset
  ''' even when the result is False.
  ''' </summary>
  Public Function Load(ByVal analysenID As Integer, ByVal errors As ApplicationStateInfo) As Boolean
    Dim command As IGenericCommand

    Try
      ' This check throws inside the Try, so the handler below catches a non-positive ID, shows
      ' it, and Load returns False instead of raising.
      If (analysenID <= 0) Then
        Throw New ArgumentException("AnalysenID")
      End If

      Dim bError As Boolean = False
      Dim sqlBuilder As System.Text.StringBuilder

      If (errors Is Nothing) Then
        errors = New ApplicationStateInfo
      End If

      Clear()

      '' SQL
      sqlBuilder = New System.Text.StringBuilder
      sqlBuilder.AppendFormat("SELECT * FROM {0}", "dalnoViaAnalysen")
      sqlBuilder.Append(" WHERE (Mandant = @Mandant) AND (AnalysenID = @AnalysenID)")

      command = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlBuilder.ToString)
      ' Client and ID are passed as typed parameters, with the client ID as a 16-bit integer.
      command.AppendInParameter("Mandant", GetType(Int16), _man.Id)
      command.AppendInParameter("AnalysenID", GetType(Int32), analysenID)

      Using reader As IGenericReader = command.ExecuteReader
        ' Only the first matching row is read, since client and AnalysenID together select the
        ' analysis.
        If reader.Read = True Then
          ' Bearbeitung
          _analysenID = reader.GetInt32("AnalysenID")
          _artikelnummer = reader.GetString("Artikelnummer")
          _auspraegungID = reader.GetInt32("AuspraegungID")
          _charge = reader.GetString("Charge")
          _analysenReferenz = reader.GetString("AnalysenReferenz")
          ' Standard
          _merkmalID = reader.GetInt32("MerkmalID")
          _bezeichnung = reader.GetString("Bezeichnung")
          _analysenReferenzBezeichnung = reader.GetString("AnalysenReferenzBezeichnung")
          _merkmalGruppe = reader.GetInt32("MerkmalGruppe")
          ' Proben
          _probenPalette = reader.GetString("ProbenPalette")
          _probenQuelle = reader.GetString("ProbenQuelle")
          ' Impfling-Analyse
          _wiederholungsID = reader.GetInt32("WiederholungsID")
          _wiederholungsTyp = reader.GetString("WiederholungsTyp")
          ' Bemerkungen Bearbeitung
          _bemerkungen = reader.GetString("Bemerkungen")
          _bearbeiter = reader.GetString("Bearbeiter")
          _datum = reader.GetDateTime("Datum")
          _statusBearbeiter = reader.GetString("StatusBearbeiter")
          _statusDatum = reader.GetDateTime("StatusDatum")

          ' Daten
            _istwertOperator = reader.GetString("IstwertOperator")
            ' Each nullable value column maps DB NULL to Nothing. The identification and text
            ' columns above are read with GetString and no NULL check.
            If reader.IsDBNull("IstwertNum") Then
                _istwertNum = Nothing
            Else
                _istwertNum = CType(reader.GetValue("IstwertNum"), Decimal)
            End If
            If reader.IsDBNull("IstwertText") Then
                _istwertText = Nothing
            Else
                _istwertText = reader.GetString("IstwertText")
            End If
            If reader.IsDBNull("IstwertDate") Then
                _istwertDate = Nothing
            Else
                _istwertDate = reader.GetDateTime("IstwertDate")
            End If
            If reader.IsDBNull("SollwertNum") Then
                _sollwertNum = Nothing
            Else
                _sollwertNum = CType(reader.GetValue("SollwertNum"), Decimal)
            End If
            If reader.IsDBNull("SollwertText") Then
                _sollwertText = Nothing
            Else
                _sollwertText = reader.GetString("SollwertText")
            End If
            If reader.IsDBNull("SollwertDate") Then
                _sollwertDate = Nothing
            Else
                _sollwertDate = reader.GetDateTime("SollwertDate")
            End If
            If reader.IsDBNull("ToleranzAbsolutMinNum") Then
                _toleranzAbsolutMinNum = Nothing
            Else
                _toleranzAbsolutMinNum = CType(reader.GetValue("ToleranzAbsolutMinNum"), Decimal)
            End If
            If reader.IsDBNull("ToleranzAbsolutMinText") Then
                _toleranzAbsolutMinText = Nothing
            Else
                _toleranzAbsolutMinText = reader.GetString("ToleranzAbsolutMinText")
            End If
            If reader.IsDBNull("ToleranzAbsolutMinDate") Then
                _toleranzAbsolutMinDate = Nothing
            Else
                _toleranzAbsolutMinDate = reader.GetDateTime("ToleranzAbsolutMinDate")
            End If
            If reader.IsDBNull("ToleranzAbsolutMaxNum") Then
                _toleranzAbsolutMaxNum = Nothing
            Else
                _toleranzAbsolutMaxNum = CType(reader.GetValue("ToleranzAbsolutMaxNum"), Decimal)
            End If
            If reader.IsDBNull("ToleranzAbsolutMaxText") Then
                _toleranzAbsolutMaxText = Nothing
            Else
                _toleranzAbsolutMaxText = reader.GetString("ToleranzAbsolutMaxText")
            End If
            If reader.IsDBNull("ToleranzAbsolutMaxDate") Then
                _toleranzAbsolutMaxDate = Nothing
            Else
                _toleranzAbsolutMaxDate = reader.GetDateTime("ToleranzAbsolutMaxDate")
            End If
            ' Bewertung
            If reader.IsDBNull("Bewertung") Then
                _bewertung = Nothing
            Else
                _bewertung = CType(reader.GetValue("Bewertung"), Decimal)
            End If
            If reader.IsDBNull("IstAusserToleranz") Then
                _istAusserToleranz = Nothing
            Else
                _istAusserToleranz = CType(reader.GetValue("IstAusserToleranz"), Boolean)
            End If
        Else
          ' With no row, error 5201 is recorded, the object stays as Clear left it, and the
          ' characteristic is not loaded.
          bError = True
          errors.AppendErrorWithSource(5201, _
                                       String.Format(My.Resources.NLS_LoadFailed, "Chargenanalyse", ""), "dalnoViaAnalyse::Load")
        End If

        reader.Close()
      End Using

      '' MerkmalGruppe
      If Not bError Then
        _abaAnalysenMerkmal.Clear()
        ' The Type needed by every value accessor comes from the characteristic master, loaded
        ' with the ID just read. If that load fails, the method returns False but keeps the row
        ' values.
        If Not _abaAnalysenMerkmal.Load(_merkmalID, errors) Then
          bError = True
        End If
      End If

      '' Datentypen anpassen
      If Not bError Then
        ' Only the actual value is normalised here, while target and tolerance fields keep every
        ' representation from the row. Convert.ToInt32 and Convert.ToInt64 round ties to even, so
        ' 2.5 becomes 2 and 3.5 becomes 4. An out-of-range value throws OverflowException into the
        ' handler.
        Select Case _abaAnalysenMerkmal.Type
          Case obvetorEnum.olUserType.olBoolean
            ' Istwert
            If _istwertNum.HasValue Then
              ' Convert.ToBoolean maps any nonzero decimal to True. Storing the Boolean back in a
              ' Nullable(Of Decimal) uses Visual Basic's conversion, so 0.3 ends up as -1 and 0
              ' stays 0.
              _istwertNum = Convert.ToBoolean(_istwertNum.Value)
            End If
            _istwertDate = Nothing
            _istwertText = String.Empty

          Case obvetorEnum.olUserType.olInteger
            ' Istwert
            If _istwertNum.HasValue Then
              _istwertNum = Convert.ToInt32(_istwertNum.Value)
            End If
            _istwertDate = Nothing
            _istwertText = String.Empty

          Case obvetorEnum.olUserType.olLong
            ' Istwert
            If _istwertNum.HasValue Then
              _istwertNum = Convert.ToInt64(_istwertNum.Value)
            End If
            _istwertDate = Nothing
            _istwertText = String.Empty

          ' Currency keeps the decimal exactly as stored, with no rounding; only the date and text
          ' representations are blanked.
          Case obvetorEnum.olUserType.olCurrency
            ' Istwert
            _istwertDate = Nothing
            _istwertText = String.Empty

          Case obvetorEnum.olUserType.olDateTime
            ' Istwert
            _istwertNum = Nothing
            _istwertText = String.Empty

          ' For strings the text is kept, even when it is Nothing from a NULL column.
          Case obvetorEnum.olUserType.olString
            ' Istwert
            _istwertNum = Nothing
            _istwertDate = Nothing
        End Select
      End If

      _dirty = False

      Return Not bError
    Catch ex As Exception
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Hands the whole object to ChargenAnalysenDataProvider.SaveChargenAnalyse. Success means no
  ''' exception was thrown, and any exception propagates to the caller instead of being recorded in
  ''' errors.
  ''' </summary>
  Public Function Save(ByVal errors As ApplicationStateInfo) As Boolean
    Try
      Dim ret As Boolean = False

      ChargenAnalysenDataProvider.SaveChargenAnalyse(_man, Me)
      ret = True
      Return ret
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Resets every value to its empty default and clears the characteristic helper, but leaves the
  ''' client and the article helper as they are. Exceptions are shown through Bfct.CatchException
  ''' rather than raised.
  ''' </summary>
  Public Sub Clear()
    Try
      If Not _abaAnalysenMerkmal Is Nothing Then
        _abaAnalysenMerkmal.Clear()
      End If

      ' Bearbeitung
      _analysenID = 0
      _artikelnummer = String.Empty
      _auspraegungID = 0
      _charge = String.Empty
      ' The text EMPTY marks that there is no reference article. RefreshMerkmalSollwerte compares
      ' against exactly this value, so a reference set to String.Empty selects the reference
      ' branch.
      _analysenReferenz = "EMPTY"
      ' Standard
      _merkmalID = 0
      _bezeichnung = String.Empty
      _analysenReferenzBezeichnung = String.Empty
      _merkmalGruppe = 0
      ' Proben
      _probenPalette = String.Empty
      _probenQuelle = String.Empty
      ' Impfling-Analyse
      _wiederholungsID = 0
      _wiederholungsTyp = String.Empty
      ' Bemerkungen Bearbeitung
      _bemerkungen = String.Empty
      _bearbeiter = String.Empty
      ' The OLE Automation zero date stands for not set. The Datum getter replaces it with the
      ' current time if DateTimeHelper.IsValidDate rejects it.
      _datum = Date.FromOADate(0)

      _statusBearbeiter = String.Empty
      _statusDatum = Date.FromOADate(0)

      ' Baustein
      _dirty = False
      ' Istwert
      _istwertOperator = String.Empty
      _istwertNum = Nothing
      _istwertText = String.Empty
      _istwertDate = Nothing
      ' Sollwert
      _sollwertNum = Nothing
      _sollwertText = String.Empty
      _sollwertDate = Nothing
      ' Toleranz MIN
      _toleranzAbsolutMinNum = Nothing
      _toleranzAbsolutMinText = String.Empty
      _toleranzAbsolutMinDate = Nothing
      ' Toleranz MAX
      _toleranzAbsolutMaxNum = Nothing
      _toleranzAbsolutMaxText = String.Empty
      _toleranzAbsolutMaxDate = Nothing
      ' Bewertung
      _bewertung = Nothing
      _istAusserToleranz = Nothing
    Catch ex As Exception
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
    End Try
  End Sub

    ''' <summary>
    ''' Needs both an article number and a positive characteristic ID; without them the previous
    ''' rating stays untouched. Otherwise the rating is cleared first, so a provider that sets none
    ''' leaves Nothing rather than a stale value.
    ''' </summary>
    Public Sub RecalcBewertung()
        If (String.IsNullOrEmpty(_artikelnummer)) Then
            Exit Sub
        End If

        If (_merkmalID <= 0) Then
            Exit Sub
        End If

        _bewertung = Nothing
        ChargenAnalysenDataProvider.RecalcBewertung(_man, Me)
    End Sub

    ''' <summary>
    ''' The flag is cleared on every call, so an analysis with an ID of zero or below ends with
    ''' Nothing, meaning not determined.
    ''' </summary>
    Public Sub RefreshToleranz()
        _istAusserToleranz = Nothing
        If (_analysenID > 0) Then
            ChargenAnalysenDataProvider.RefreshToleranz(_man, Me)
        Else
            ' Kein Bewertung-Refresh
        End If
    End Sub

    ''' <summary>
    ''' Reloads target and tolerance values for the given characteristic ID, which may differ from
    ''' MerkmalID, from the article settings joined with the characteristic master. Fields are
    ''' written directly, so neither _dirty nor the rating changes.
    ''' </summary>
    Public Sub RefreshMerkmalSollwerte(ByVal merkmalID As Integer)
    Dim sollwerteVorgabe As Boolean
    Dim sqlBuilder As System.Text.StringBuilder
    Dim rs As IGenericRecordset = Nothing

    Try
      ' Any reference other than the exact text EMPTY, including String.Empty, switches to the
      ' reference article's settings.
      If (_analysenReferenz <> "EMPTY") Then
        sollwerteVorgabe = True
      End If

      ' SQL
      sqlBuilder = New System.Text.StringBuilder
      sqlBuilder.Append("SELECT abaArtikelAnalysenMerkmale.*")
      sqlBuilder.Append(", abaAnalysenMerkmale.Bezeichnung")
      sqlBuilder.Append(", abaAnalysenMerkmale.MerkmalGruppe")
      sqlBuilder.Append(", abaAnalysenMerkmale.Aktiv")
      sqlBuilder.Append(", abaAnalysenMerkmale.""Type"" AS MerkmalTyp")
      sqlBuilder.Append(", abaAnalysenMerkmale.Nullable")
      sqlBuilder.Append(" FROM abaArtikelAnalysenMerkmale")
      sqlBuilder.Append(" INNER JOIN abaAnalysenMerkmale")
      sqlBuilder.Append("  ON abaArtikelAnalysenMerkmale.Mandant = abaAnalysenMerkmale.Mandant")
      sqlBuilder.Append("  AND abaArtikelAnalysenMerkmale.MerkmalID = abaAnalysenMerkmale.MerkmalID")
      sqlBuilder.AppendFormat(" WHERE (abaArtikelAnalysenMerkmale.Mandant = {0})", _man.Id)

      If (sollwerteVorgabe) Then
        ' The reference branch matches on article number alone, with no Auspraegung filter. When
        ' several rows qualify, only the row the recordset starts on is used.
        sqlBuilder.AppendFormat(" AND (abaArtikelAnalysenMerkmale.Artikelnummer = {0})", SqlStrings.ToSqlString(_analysenReferenz))
      Else
        ' For the own article, both article number and Auspraegung must match. Text values go
        ' through SqlStrings.ToSqlString, and numbers are formatted directly.
        sqlBuilder.AppendFormat(" AND (abaArtikelAnalysenMerkmale.Artikelnummer = {0})", SqlStrings.ToSqlString(_artikelnummer))
        ' Auspraegung
        sqlBuilder.AppendFormat(" AND abaArtikelAnalysenMerkmale.AuspraegungID = {0}", _auspraegungID)

      End If

      sqlBuilder.AppendFormat(" AND abaArtikelAnalysenMerkmale.MerkmalID = {0}", merkmalID)

      rs = _man.MainDevice.GenericConnection.OpenRecordset(sqlBuilder.ToString)

      ' BOF and EOF both true means an empty result, and then every field keeps its previous
      ' value.
      If (Not (rs.BOF And rs.EOF)) Then
        ' The Type comes from the joined characteristic row for the requested ID, not from
        ' _abaAnalysenMerkmal, so it matches merkmalID even when that differs from the loaded
        ' characteristic.
        Dim typ As obvetorEnum.olUserType = CType(rs.GetInt16("MerkmalTyp"), obvetorEnum.olUserType)

        ' Only the fields of the requested characteristic's type are refreshed, and the other two
        ' groups keep their values. An empty text column becomes String.Empty here, whereas Load
        ' stores Nothing.
        Select Case typ
          Case obvetorEnum.olUserType.olDateTime
            ' Sollwert
            If rs.IsDBNull("SollwertDate") Then
              _sollwertDate = Nothing
            Else
              _sollwertDate = rs.GetDateTime("SollwertDate")
            End If

            ' ToleranzAbsolutMin
            If rs.IsDBNull("ToleranzAbsolutMinDate") Then
              _toleranzAbsolutMinDate = Nothing
            Else
              _toleranzAbsolutMinDate = rs.GetDateTime("ToleranzAbsolutMinDate")
            End If

            ' ToleranzAbsolutMax
            If rs.IsDBNull("ToleranzAbsolutMaxDate") Then
              _toleranzAbsolutMaxDate = Nothing
            Else
              _toleranzAbsolutMaxDate = rs.GetDateTime("ToleranzAbsolutMaxDate")
            End If

          Case obvetorEnum.olUserType.olString
            ' Sollwert
            If rs.IsDBNull("SollwertText") Then
              _sollwertText = String.Empty
            Else
              _sollwertText = rs.GetString("SollwertText")
            End If

            ' ToleranzAbsolutMin
            If rs.IsDBNull("ToleranzAbsolutMinText") Then
              _toleranzAbsolutMinText = String.Empty
            Else
              _toleranzAbsolutMinText = rs.GetString("ToleranzAbsolutMinText")
            End If

            ' ToleranzAbsolutMax
            If rs.IsDBNull("ToleranzAbsolutMaxText") Then
              _toleranzAbsolutMaxText = String.Empty
            Else
              _toleranzAbsolutMaxText = rs.GetString("ToleranzAbsolutMaxText")
            End If

          Case Else
            ' Sollwert
            If rs.IsDBNull("SollwertNum") Then
              _sollwertNum = Nothing
            Else
              _sollwertNum = CDec(rs.GetDecimal("SollwertNum"))
            End If

            ' ToleranzAbsolutMin
            If rs.IsDBNull("ToleranzAbsolutMinNum") Then
              _toleranzAbsolutMinNum = Nothing
            Else
              _toleranzAbsolutMinNum = CDec(rs.GetDecimal("ToleranzAbsolutMinNum"))
            End If

            ' ToleranzAbsolutMax
            If rs.IsDBNull("ToleranzAbsolutMaxNum") Then
              _toleranzAbsolutMaxNum = Nothing
            Else
              _toleranzAbsolutMaxNum = CDec(rs.GetDecimal("ToleranzAbsolutMaxNum"))
            End If

        End Select
      End If
      ' The recordset is disposed on both the normal and the failure path, and errors are shown
      ' through Bfct.CatchException rather than raised.
      Bfct.DisposeRecordset(rs)
      rs = Nothing
    Catch ex As Exception
      If rs IsNot Nothing Then
        Bfct.DisposeRecordset(rs)
      End If
      rs = Nothing
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
    End Try
  End Sub

  ''' <summary>
  ''' Copies another analysis into this one through the public setters, so every differing value
  ''' marks the object dirty. With onlyInfos set, this object keeps its AnalysenID, and the flag is
  ''' passed on to the characteristic helper's own CopyValues.
  ''' </summary>
  Public Sub CopyValues(ByVal source As dalnoViaAnalyse, ByVal onlyInfos As Boolean)
    Try
      If (source Is Nothing) Then
        Exit Sub
      End If

      Dim quelle As dalnoViaAnalyse
      quelle = source

      If (Not onlyInfos) Then
        _analysenID = quelle.AnalysenID
      End If
      ' The helper copy runs before the MerkmalID assignment, which clears and reloads the helper
      ' anyway when the ID differs.
      _abaAnalysenMerkmal.CopyValues(quelle.abaAnalysenMerkmal, onlyInfos)

      ' Article number and Auspraegung must come before MerkmalID so its setter can load the
      ' article targets. The source's target and tolerance values assigned below then overwrite
      ' whatever that setter loaded.
      Artikelnummer = quelle.Artikelnummer
      AuspraegungID = quelle.AuspraegungID
      Charge = quelle.Charge
      AnalysenReferenz = quelle.AnalysenReferenz
      ' A failed characteristic load throws here. The handler shows the error and the copy stops
      ' halfway, with the fields above already taken over.
      MerkmalID = quelle.MerkmalID
      Bezeichnung = quelle.Bezeichnung
      AnalysenReferenzBezeichnung = quelle.AnalysenReferenzBezeichnung
      MerkmalGruppe = quelle.MerkmalGruppe
      ProbenPalette = quelle.ProbenPalette
      ProbenQuelle = quelle.ProbenQuelle
      WiederholungsID = quelle.WiederholungsID
      WiederholungsTyp = quelle.WiederholungsTyp
      Bemerkungen = quelle.Bemerkungen
      ' Reading the source's Bearbeiter and Datum runs their lazy defaults on the source. An empty
      ' editor therefore arrives as the source client's user name, and a rejected date as the
      ' current time.
      Bearbeiter = quelle.Bearbeiter
      Datum = quelle.Datum
      StatusBearbeiter = quelle.StatusBearbeiter
      StatusDatum = quelle.StatusDatum

      ' Daten
      IstwertOperator = quelle.IstwertOperator
      ' Each actual-value assignment that changes something triggers RecalcBewertung, but the
      ' source's rating copied at the end overwrites that result.
      IstwertNum = quelle.IstwertNum
      IstwertText = quelle.IstwertText
      IstwertDate = quelle.IstwertDate
      SollwertNum = quelle.SollwertNum
      SollwertText = quelle.SollwertText
      SollwertDate = quelle.SollwertDate
      ToleranzAbsolutMinNum = quelle.ToleranzAbsolutMinNum
      ToleranzAbsolutMinText = quelle.ToleranzAbsolutMinText
      ToleranzAbsolutMinDate = quelle.ToleranzAbsolutMinDate
      ToleranzAbsolutMaxNum = quelle.ToleranzAbsolutMaxNum
      ToleranzAbsolutMaxText = quelle.ToleranzAbsolutMaxText
      ToleranzAbsolutMaxDate = quelle.ToleranzAbsolutMaxDate
      ' Bewertung
      _bewertung = quelle.Bewertung
      _istAusserToleranz = quelle.IstAusserToleranz

      quelle = Nothing
    Catch ex As Exception
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
    End Try
  End Sub

  ''' <summary>
  ''' Empties the object and releases the client and the characteristic helper. Initialize must run
  ''' again before any member that needs them.
  ''' </summary>
  Public Sub Dispose()
    ' Defaults
    Clear()

    _man = Nothing
    If Not _abaAnalysenMerkmal Is Nothing Then
      _abaAnalysenMerkmal.Dispose()
      _abaAnalysenMerkmal = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Trims all four value groups to the representation the characteristic's Type uses, as Load does
  ''' for the actual value alone. Types other than the six listed leave every field as it is.
  ''' </summary>
  Public Sub ValidateValues()
    Select Case _abaAnalysenMerkmal.Type
      Case obvetorEnum.olUserType.olBoolean
        '' Istwert
        If _istwertNum.HasValue Then
          ' Any nonzero decimal becomes True and is stored back as -1, while zero stays 0. The
          ' target and bounds below follow the same rule.
          _istwertNum = Convert.ToBoolean(_istwertNum.Value)
        End If
        _istwertDate = Nothing
        _istwertText = String.Empty
        '' Sollwert
        If _sollwertNum.HasValue Then
          _sollwertNum = Convert.ToBoolean(_sollwertNum.Value)
        End If
        _sollwertDate = Nothing
        _sollwertText = String.Empty
        '' Sollwert-Toleranz MIN
        If _toleranzAbsolutMinNum.HasValue Then
          _toleranzAbsolutMinNum = Convert.ToBoolean(_toleranzAbsolutMinNum.Value)
        End If
        _toleranzAbsolutMinDate = Nothing
        _toleranzAbsolutMinText = String.Empty
        '' Sollwert-Toleranz MAX
        If _toleranzAbsolutMaxNum.HasValue Then
          _toleranzAbsolutMaxNum = Convert.ToBoolean(_toleranzAbsolutMaxNum.Value)
        End If
        _toleranzAbsolutMaxDate = Nothing
        _toleranzAbsolutMaxText = String.Empty

      Case obvetorEnum.olUserType.olInteger
        '' Istwert
        If _istwertNum.HasValue Then
          ' Ties round to even, so 2.5 becomes 2 and 3.5 becomes 4. A value beyond the Int32 range
          ' throws OverflowException, which this method does not catch.
          _istwertNum = Convert.ToInt32(_istwertNum.Value)
        End If
        _istwertDate = Nothing
        _istwertText = String.Empty
        '' Sollwert
        If _sollwertNum.HasValue Then
          _sollwertNum = Convert.ToInt32(_sollwertNum.Value)
        End If
        _sollwertDate = Nothing
        _sollwertText = String.Empty
        '' Sollwert-Toleranz MIN
        If _toleranzAbsolutMinNum.HasValue Then
          _toleranzAbsolutMinNum = Convert.ToInt32(_toleranzAbsolutMinNum.Value)
        End If
        _toleranzAbsolutMinDate = Nothing
        _toleranzAbsolutMinText = String.Empty
        '' Sollwert-Toleranz MAX
        If _toleranzAbsolutMaxNum.HasValue Then
          _toleranzAbsolutMaxNum = Convert.ToInt32(_toleranzAbsolutMaxNum.Value)
        End If
        _toleranzAbsolutMaxDate = Nothing
        _toleranzAbsolutMaxText = String.Empty

      Case obvetorEnum.olUserType.olLong
        '' Istwert
        If _istwertNum.HasValue Then
          _istwertNum = Convert.ToInt64(_istwertNum.Value)
        End If
        _istwertDate = Nothing
        _istwertText = String.Empty
        '' Sollwert
        If _sollwertNum.HasValue Then
          _sollwertNum = Convert.ToInt64(_sollwertNum.Value)
        End If
        _sollwertDate = Nothing
        _sollwertText = String.Empty
        '' Sollwert-Toleranz MIN
        If _toleranzAbsolutMinNum.HasValue Then
          _toleranzAbsolutMinNum = Convert.ToInt64(_toleranzAbsolutMinNum.Value)
        End If
        _toleranzAbsolutMinDate = Nothing
        _toleranzAbsolutMinText = String.Empty
        '' Sollwert-Toleranz MAX
        If _toleranzAbsolutMaxNum.HasValue Then
          _toleranzAbsolutMaxNum = Convert.ToInt64(_toleranzAbsolutMaxNum.Value)
        End If
        _toleranzAbsolutMaxDate = Nothing
        _toleranzAbsolutMaxText = String.Empty

      ' Currency keeps its decimals unrounded here; Nks applies only when formatting.
      Case obvetorEnum.olUserType.olCurrency
        '' Istwert
        _istwertDate = Nothing
        _istwertText = String.Empty
        '' Sollwert
        _sollwertDate = Nothing
        _sollwertText = String.Empty
        '' Sollwert-Toleranz MIN
        _toleranzAbsolutMinDate = Nothing
        _toleranzAbsolutMinText = String.Empty
        '' Sollwert-Toleranz MAX
        _toleranzAbsolutMaxDate = Nothing
        _toleranzAbsolutMaxText = String.Empty

      Case obvetorEnum.olUserType.olDateTime
        '' Istwert
        _istwertNum = Nothing
        _istwertText = String.Empty
        '' Sollwert
        _sollwertNum = Nothing
        _sollwertText = String.Empty
        '' Sollwert-Toleranz MIN
        _toleranzAbsolutMinNum = Nothing
        _toleranzAbsolutMinText = String.Empty
        '' Sollwert-Toleranz MAX
        _toleranzAbsolutMaxNum = Nothing
        _toleranzAbsolutMaxText = String.Empty

      ' For strings the text fields are kept as they are, including Nothing.
      Case obvetorEnum.olUserType.olString
        '' Istwert
        _istwertNum = Nothing
        _istwertDate = Nothing
        '' Sollwert
        _sollwertNum = Nothing
        _sollwertDate = Nothing
        '' Sollwert-Toleranz MIN
        _toleranzAbsolutMinNum = Nothing
        _toleranzAbsolutMinDate = Nothing
        '' Sollwert-Toleranz MAX
        _toleranzAbsolutMaxNum = Nothing
        _toleranzAbsolutMaxDate = Nothing
    End Select
  End Sub

  ''' <summary>
  ''' Turns a value into SQL literal text with BasicFunctions.ConvertPropertyValueToSql, typed by
  ''' the characteristic. For string characteristics the text is first cut to the characteristic's
  ''' Size, so Size 5 turns ABCDEFG into ABCDE.
  ''' </summary>
  Private Function ValueToSql(ByVal wert As Object, ByVal sqlTyp As obvetorEnum.sqlServerTypes) As String
    Try
      If _abaAnalysenMerkmal.Type = obvetorEnum.olUserType.olString Then
        wert = Left(CStr(wert), _abaAnalysenMerkmal.Size)
      End If

      Return BasicFunctions.ConvertPropertyValueToSql(wert, _abaAnalysenMerkmal.Type, sqlTyp)
    Catch ex As Exception
      Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly)
      ' On any failure the literal NULL is returned, so a conversion error yields a NULL literal
      ' instead of an exception.
      Return "NULL"
    End Try
  End Function

#End Region

End Class
#Region " Wertenachweis "
#End Region
