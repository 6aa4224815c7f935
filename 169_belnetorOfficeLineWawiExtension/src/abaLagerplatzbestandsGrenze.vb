' Holds one stock-limit record (minimum stock, maximum quantity, pack factor, active flag,
' pick-from-reserve threshold) for a storage place, article and variant id. The location data
' comes either from extra reader columns or from setLagerplatzID, which looks it up per place.
' Setters mark the record dirty only when a value really changes, while Load, Read and Clone
' assign fields directly and do not set the flag. Several read-only properties fetch article and
' place details on first access and cache them behind sentinel values. Save delegates to
' LagerplatzbestandsGrenzenDataProvider, and Delete runs a delete command built by
' SqlLagerplatzBestandsgrenzen.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info

''' <summary>
''' Data class for Bestandsgrenzen
''' </summary>

Public Class abaLagerplatzbestandsGrenze
  Implements IDisposable

#Region "Member"
  ''' <summary>
  ''' Filled on the first CollectionKey read, or set directly. It is not reset when Load or Read
  ''' change the underlying fields.
  ''' </summary>
  Private _collectionKey As String
  Private _parent As abaLagerplatzbestandsGrenzen
  Private _man As Mandant
  Private _platzID As Integer
  Private _artikelnummer As String
  Private _auspraegungId As Integer
  Private _mindestbestand As Decimal
  Private _maximalMenge As Decimal
  Private _gebindefaktor As Decimal
  Private _lagerkennung As String
  Private _lagerplatzKurzbezeichnung As String
  Private _standort As String
  Private _kommissionierzone As String
  Private _standortLagerkennung As String
  Private _standortBasisLagerplatzID As Integer
  Private _kommissionierzoneLagerkennung As String
  Private _kommissionierzoneBasisLagerplatzID As Integer
  Private _aktiv As Boolean
  Private _kommAusVorratAbMenge As Decimal
  ''' <summary>
  ''' Set by the value setters on real changes and by Delete, and cleared by Save.
  ''' </summary>
  Private _dirty As Boolean

  ''' <summary>
  ''' -1 means "not looked up yet", so any real value from the lookup, including 0, is cached.
  ''' </summary>
  Private _dezimalstellenLager As Int16 = -1
  ''' <summary>
  ''' An empty string means "not loaded", so a lookup that itself returns empty is repeated on every
  ''' access.
  ''' </summary>
  Private _bezeichnung1 As String = String.Empty  
  Private _lagerplatz As String = String.Empty
  Private _lme As String = String.Empty
  ''' <summary>
  ''' Uses a sentinel rather than "" so that an empty variant text is still cached after the first
  ''' lookup.
  ''' </summary>
  Private _variante As String = "<Empty>"

#End Region

#Region "abaLagerplatzbestandsGrenze"
  ''' <summary>
  ''' No Mandant is set here. The lookup properties and setLagerplatzID dereference _man, so Mandant
  ''' must be assigned before they are used.
  ''' </summary>
  Public Sub New()
    _aktiv = True
    Return
  End Sub

  Public Sub New(ByVal man As Mandant)
    _man = man
    _aktiv = True
    Return
  End Sub

  ''' <summary>
  ''' Validates its arguments and then calls setLagerplatzID, so constructing the object already
  ''' triggers several database lookups for the place.
  ''' </summary>
  Public Sub New(ByVal man As Mandant, ByVal platzID As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer)
    If man Is Nothing Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Mandant")
    If IsNullOrEmpty(platzID) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException("PlatzID")
    If IsNullOrEmpty(artikelnummer) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Artikelnummer")

    _man = man
    _platzID = platzID
    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId

    _aktiv = True
    setLagerplatzID(_platzID)

    Return
  End Sub

  ''' <summary>
  ''' Convention used to build the Key
  ''' </summary>
  ''' <param name="platzID"></param>
  ''' <param name="lagerkennung"></param>
  ''' <param name="standort"></param>
  ''' <param name="kommissionierzone"></param>
  ''' <param name="artikelnummer"></param>
  ''' <param name="auspraegungId"></param>
  Public Shared Function GetCollectionKey(ByVal platzID As Integer, ByVal lagerkennung As String, ByVal standort As String, ByVal kommissionierzone As String, ByVal artikelnummer As String, ByVal auspraegungId As Integer) As String
    ' The location part is the first non-empty value in this order: platzID, lagerkennung,
    ' standort, kommissionierzone. For example, platzID 42, article "A100" and variant 3 give
    ' "42:A100:3", whatever the other values are. If platzID counts as empty and lagerkennung is
    ' "L1", the key is "L1:A100:3".
    Dim lagerKennzeichnung = ""

    If Not IsNullOrEmpty(platzID) Then
      lagerKennzeichnung = platzID.ToString
    ElseIf Not String.IsNullOrWhiteSpace(lagerkennung) Then
      lagerKennzeichnung = lagerkennung
    ElseIf Not String.IsNullOrWhiteSpace(standort) Then
      lagerKennzeichnung = standort
    ElseIf Not String.IsNullOrWhiteSpace(kommissionierzone) Then
      lagerKennzeichnung = kommissionierzone
    End If

    ' Throws when no location part could be chosen, or when the article number is blank. The
    ' variant id is always accepted.
    If String.IsNullOrWhiteSpace(lagerKennzeichnung) Then Throw New OfficeLineException("Lager")
    If String.IsNullOrWhiteSpace(artikelnummer) Then Throw New OfficeLineException("Artikelnummer")

    Return $"{lagerKennzeichnung}:{artikelnummer}:{auspraegungId}"
  End Function

  Public Property CollectionKey() As String
    Get
      ' Returns the cached key unchanged even if place, article or variant fields have been
      ' overwritten since it was computed.
      If Not String.IsNullOrEmpty(_collectionKey) Then Return _collectionKey

      _collectionKey = GetCollectionKey(_platzID, _lagerkennung, _standort, _kommissionierzone, _artikelnummer, _auspraegungId)
      Return _collectionKey
    End Get
    Set(value As System.String)
      _collectionKey = value
    End Set
  End Property

  Public Property Parent As abaLagerplatzbestandsGrenzen
    Get
      Return _parent
    End Get
    Set(value As abaLagerplatzbestandsGrenzen)
      _parent = value
    End Set
  End Property

  Public Property Mandant As Mandant
    Get
      Return _man
    End Get
    Set(value As Mandant)
      _man = value
    End Set
  End Property

  Public ReadOnly Property PlatzID() As Integer
    Get
      Return _platzID
    End Get
  End Property

  Public ReadOnly Property Artikelnummer() As String
    Get
      Return _artikelnummer
    End Get
  End Property

  Public ReadOnly Property AuspraegungId As Integer
    Get
      Return _auspraegungId
    End Get
  End Property

  Public Property Mindestbestand() As Decimal
    Get
      Return _mindestbestand
    End Get
    Set(value As Decimal)
      ' Assigning an equal value leaves Dirty untouched; the same pattern applies to every value
      ' setter.
      If _mindestbestand = value Then Return
      _dirty = True
      _mindestbestand = value
    End Set
  End Property

  Public Property MaximalMenge() As Decimal
    Get
      Return _maximalMenge
    End Get
    Set(value As Decimal)
      If _maximalMenge = value Then Return
      _dirty = True
      _maximalMenge = value
    End Set
  End Property

  Public Property Gebindefaktor() As Decimal
    Get
      Return _gebindefaktor
    End Get
    Set(value As Decimal)
      If _gebindefaktor = value Then Return
      _dirty = True
      _gebindefaktor = value
    End Set
  End Property

  Public ReadOnly Property Lagerkennung() As String
    Get
      Return _lagerkennung
    End Get
  End Property

  Public ReadOnly Property LagerplatzKurzbezeichnung() As String
    Get
      Return _lagerplatzKurzbezeichnung
    End Get
  End Property

  Public ReadOnly Property Standort() As String
    Get
      Return _standort
    End Get
  End Property

  Public ReadOnly Property Kommissionierzone() As String
    Get
      Return _kommissionierzone
    End Get
  End Property

  Public ReadOnly Property StandortLagerkennung() As String
    Get
      Return _standortLagerkennung
    End Get
  End Property

  Public ReadOnly Property StandortBasisLagerplatzID() As Integer
    Get
      Return _standortBasisLagerplatzID
    End Get
  End Property

  Public ReadOnly Property KommissionierzoneLagerkennung() As String
    Get
      Return _kommissionierzoneLagerkennung
    End Get
  End Property

  Public ReadOnly Property KommissionierzoneBasisLagerplatzID() As Integer
    Get
      Return _kommissionierzoneBasisLagerplatzID
    End Get
  End Property

  Public Property Aktiv() As Boolean
    Get
      Return _aktiv
    End Get
    Set(value As Boolean)
      If _aktiv = value Then Return
      _dirty = True
      _aktiv = value
    End Set
  End Property

  Public Property KommAusVorratAbMenge() As Decimal
    Get
      Return _kommAusVorratAbMenge
    End Get
    Set(value As Decimal)
      If _kommAusVorratAbMenge = value Then Return
      _dirty = True
      _kommAusVorratAbMenge = value
    End Set
  End Property

  ''' <summary>
  ''' Writable so callers can reset or force the flag; nothing else is updated with it.
  ''' </summary>
  Public Property Dirty() As Boolean
    Get
      Return _dirty
    End Get
    Set(value As Boolean)
      _dirty = value
    End Set
  End Property

#Region "Lookups"

  Public ReadOnly Property DezimalstellenLager() As Int16
    Get
      ' Queries ELBELORArtikel by client and article number. ToSqlString turns the article number
      ' into a SQL string literal for the WHERE text.
      If _dezimalstellenLager = -1 Then
        Dim where = New StringBuilder
        where.AppendFormat("Mandant={0} AND Artikelnummer={1}", _man.Id(), SqlStrings.ToSqlString(_artikelnummer))
        _dezimalstellenLager = _man.MainDevice.GenericConnection.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", where.ToString())
      End If
      Return _dezimalstellenLager
    End Get
  End Property
  Public ReadOnly Property Bezeichnung1() As String
    Get
      If _bezeichnung1 = "" Then
        Dim where = New StringBuilder
        where.AppendFormat("Mandant={0} AND Artikelnummer={1}", _man.Id(), SqlStrings.ToSqlString(_artikelnummer))
        _bezeichnung1 = _man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung1", "ELBELORArtikel", where.ToString())
      End If
      Return _bezeichnung1
    End Get
  End Property
  Public ReadOnly Property Lagerplatz() As String
    Get
      ' Uses the same source as _lagerplatzKurzbezeichnung, but keeps its own cache that
      ' setLagerplatzID never refreshes.
      If Me._lagerplatz = "" Then Me._lagerplatz = belnetor.OfficeLine.Integration.LagerIntegration.GetLagerplatzKurzbezeichnung(_man, _platzID)
      Return _lagerplatz
    End Get
  End Property
  Public ReadOnly Property LME() As String
    Get
      If _lme = "" Then
        Dim where = New StringBuilder
        where.AppendFormat("Mandant={0} AND Artikelnummer={1}", _man.Id(), SqlStrings.ToSqlString(_artikelnummer))
        _lme = _man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "ELBELORArtikel", where.ToString())
      End If

      Return _lme

    End Get
  End Property
  Public ReadOnly Property Variante() As String
    Get
      If _variante = "<Empty>" Then
        Dim varianteText = ""
        ' Builds a WawiMethods helper for the current client and asks it for the variant's long
        ' text.
        Dim methoden = New WawiMethods(_man.MainDevice, _man.Id(), _man.PropertyManager)
        varianteText = methoden.GetArtikelVariantenText(_auspraegungId, ArtikelVariantenTextType.Langtext, _artikelnummer)
        _variante = varianteText
      End If
      Return _variante

    End Get
  End Property
#End Region

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' The lagerkennung, standort and kommissionierzone arguments only steer the select. The stored
  ''' location fields come from the row, or from the lookups in setLagerplatzID. With no row it
  ''' returns Nothing and leaves this instance unchanged; otherwise it returns Me.
  ''' </summary>
  Public Function Load(ByVal platzID As Integer, ByVal lagerkennung As String, ByVal standort As String, ByVal kommissionierzone As String, ByVal artikelnummer As String, ByVal auspraegungId As Integer) As abaLagerplatzbestandsGrenze
    Dim cmd As IGenericCommand

    cmd = SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzenSelect(_man, standort, kommissionierzone, lagerkennung, platzID, artikelnummer, auspraegungId, False)
    Using reader = cmd.ExecuteReader()
      If reader.Read Then
        _platzID = platzID
        _artikelnummer = artikelnummer
        _auspraegungId = auspraegungId
        _gebindefaktor = reader.GetDecimal("Gebindefaktor")
        _mindestbestand = reader.GetDecimal("Mindestbestand")
        _maximalMenge = reader.GetDecimal("MaximalMenge")
        _kommAusVorratAbMenge = reader.GetDecimal("KommAusVorratAbMenge")
        _aktiv = reader.GetDBBoolean("Aktiv")
        ' All eight extra columns must be present for the row values to be used. If any one is
        ' missing, all location data is looked up per place instead.
        If reader.Contains("Kurzbezeichnung") AndAlso reader.Contains("Lagerkennung") AndAlso reader.Contains("USER_Standort") AndAlso reader.Contains("StandortBasislager") AndAlso reader.Contains("StandortBasisLP") AndAlso reader.Contains("USER_Kommissionierzone") AndAlso reader.Contains("KommissionierzoneBasislager") AndAlso reader.Contains("KommissionierzoneBasisLP") Then
          _lagerplatzKurzbezeichnung = reader.GetString("Kurzbezeichnung")
          _lagerkennung = reader.GetString("Lagerkennung")
          _standort = reader.GetString("USER_Standort")
          _standortLagerkennung = reader.GetString("StandortBasislager")
          _standortBasisLagerplatzID = reader.GetInt32("StandortBasisLP")
          _kommissionierzone = reader.GetString("USER_Kommissionierzone")
          _kommissionierzoneLagerkennung = reader.GetString("KommissionierzoneBasislager")
          _kommissionierzoneBasisLagerplatzID = reader.GetInt32("KommissionierzoneBasisLP")
        Else
          setLagerplatzID(_platzID)
        End If
      Else
        Return Nothing
      End If
    End Using
    Return Me
  End Function

  ''' <summary>
  ''' Fills the record from a reader the caller has already positioned, including the key columns.
  ''' Dirty and the cached CollectionKey are not changed.
  ''' </summary>
  Public Sub Read(ByVal reader As IGenericReader)
    _platzID = reader.GetInt32("PlatzID")
    _artikelnummer = reader.GetString("Artikelnummer")
    _auspraegungId = reader.GetInt32("AuspraegungID")
    _gebindefaktor = reader.GetDecimal("Gebindefaktor")
    _mindestbestand = reader.GetDecimal("Mindestbestand")
    _maximalMenge = reader.GetDecimal("MaximalMenge")
    _kommAusVorratAbMenge = reader.GetDecimal("KommAusVorratAbMenge")
    _aktiv = reader.GetDBBoolean("Aktiv")
    If reader.Contains("Kurzbezeichnung") AndAlso reader.Contains("Lagerkennung") AndAlso reader.Contains("USER_Standort") AndAlso reader.Contains("StandortBasislager") AndAlso reader.Contains("StandortBasisLP") AndAlso reader.Contains("USER_Kommissionierzone") AndAlso reader.Contains("KommissionierzoneBasislager") AndAlso reader.Contains("KommissionierzoneBasisLP") Then
      _lagerplatzKurzbezeichnung = reader.GetString("Kurzbezeichnung")
      _lagerkennung = reader.GetString("Lagerkennung")
      _standort = reader.GetString("USER_Standort")
      _standortLagerkennung = reader.GetString("StandortBasislager")
      _standortBasisLagerplatzID = reader.GetInt32("StandortBasisLP")
      _kommissionierzone = reader.GetString("USER_Kommissionierzone")
      _kommissionierzoneLagerkennung = reader.GetString("KommissionierzoneBasislager")
      _kommissionierzoneBasisLagerplatzID = reader.GetInt32("KommissionierzoneBasisLP")
    Else
      setLagerplatzID(_platzID)
    End If
  End Sub

  ''' <summary>
  ''' Always returns True once the provider call completes. An exception from the provider
  ''' propagates before Dirty is cleared.
  ''' </summary>
  Public Function Save() As Boolean
    LagerplatzbestandsGrenzenDataProvider.SaveLagerplatzbestandsGrenze(_man, Me)
    Dirty = False
    Return True
  End Function

  Public Sub Delete()
    ' Deletes by place, article and variant only, passing empty strings for the location filters.
    ' The in-memory values remain available after the row is gone.
    SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzenDeleteCommand(_man, "", "", "", _platzID, _artikelnummer, _auspraegungId, False).ExecuteNonQuery()
    _dirty = True
  End Sub

  ''' <summary>
  ''' Copies every value field, the lookup caches and the dirty flag. Parent and the cached
  ''' collection key are not copied, and the clone shares the same Mandant reference.
  ''' </summary>
  Public Function Clone() As abaLagerplatzbestandsGrenze
    Dim grenze As New abaLagerplatzbestandsGrenze(Me.Mandant)
    With grenze
      ._platzID = Me._platzID
      ._artikelnummer = Me._artikelnummer
      ._auspraegungId = Me._auspraegungId
      ._gebindefaktor = Me._gebindefaktor
      ._mindestbestand = Me._mindestbestand
      ._maximalMenge = Me._maximalMenge
      ._kommAusVorratAbMenge = Me._kommAusVorratAbMenge
      ._aktiv = Me._aktiv
      ._lagerplatzKurzbezeichnung = Me._lagerplatzKurzbezeichnung
      ._lagerkennung = Me._lagerkennung
      ._standort = Me._standort
      ._standortLagerkennung = Me._standortLagerkennung
      ._standortBasisLagerplatzID = Me._standortBasisLagerplatzID
      ._kommissionierzone = Me._kommissionierzone
      ._kommissionierzoneLagerkennung = Me._kommissionierzoneLagerkennung
      ._kommissionierzoneBasisLagerplatzID = Me._kommissionierzoneBasisLagerplatzID
      ._lagerplatz = Me._lagerplatz
      ._dezimalstellenLager = Me._dezimalstellenLager
      ._lme = Me._lme
      ._bezeichnung1 = Me._bezeichnung1
      ._variante = Me._variante
      ._dirty = Me._dirty
    End With

    Return grenze
  End Function

  ''' <summary>
  ''' Clears the place-dependent fields first and then refills them through lookups.
  ''' StandortLagerkennung and the two base-place ids are not touched here and keep whatever value
  ''' they had.
  ''' </summary>
  Private Sub setLagerplatzID(ByVal newLagerplatzID As Integer)
    ' Reset PlatzID data
    _platzID = 0
    _lagerplatzKurzbezeichnung = String.Empty
    _lagerkennung = String.Empty
    _standort = String.Empty
    _kommissionierzone = String.Empty

    _platzID = newLagerplatzID

    ' Set PlatzID data
    _lagerplatzKurzbezeichnung = belnetor.OfficeLine.Integration.LagerIntegration.GetLagerplatzKurzbezeichnung(_man, _platzID)

    ' The client id and place id are integers formatted straight into the WHERE text.
    Dim whereStr As String = String.Format("Mandant = {0} AND PlatzID = {1}", _man.Id(), _platzID)
    ' The ReadUnCommitted hint is passed as part of the table argument, so the lookup reads
    ' without waiting on locks.
    Dim kennung As String = _man.MainDevice.GenericConnection.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze WITH (ReadUnCommitted)", whereStr)
    _lagerkennung = kennung
    _standort = belnetor.Sage100.Integration.Lager.LagerData.GetStandort(_man, _platzID)
    _kommissionierzone = belnetor.Sage100.Integration.Lager.LagerData.GetKommissionierzone(_man, _platzID)
  End Sub
#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only drops the references to Mandant and Parent. disposedValue ensures repeated calls do
    ' nothing further.
    If Not Me.disposedValue Then
      If disposing Then
        _man = Nothing
        _parent = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub


  Public Sub Dispose() Implements IDisposable.Dispose
    ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
    Dispose(True)
    ' Stops the garbage collector from calling a finalizer for this object, since cleanup has
    ' already run.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
