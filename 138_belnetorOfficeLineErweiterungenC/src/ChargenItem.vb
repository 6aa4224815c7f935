' Holds one batch record, keyed by article number, variant ID and batch number, together with its
' long text, expiry date, FaBelID, release status and a collection of user-defined fields. The
' property setters compare the old and new values and set the dirty flag only when a value
' actually changes. Each constructor fills the fields and then resets the flag to False, so a new
' object starts clean. ChargenItemDataProvider fills these objects from the database and clears
' the flag after loading or saving. ToCharge and one constructor move the batch number and any
' matching user fields to and from Integration.Charge.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Extensions

Public Class ChargenItem

  ''' <summary>
  ''' Becomes True when a tracked setter or the default property changes a value, or when
  ''' UserProperties is replaced. The ChargeMitArtikelVarianten setter never touches it.
  ''' </summary>
  Private _dirty As Boolean = False

  Private _artikelnummer As String
  Private _auspraegungId As Int32
  Private _charge As String
  Private _userProperties As UserDefinedFieldCollection
  Private _langtext As String
  Private _verfallsdatum As DateTime
  Private _faBelId As Int32
  Private _freigabeStatus As abaEnum.abaFREIGABE_STATUS

  ''' <summary>
  ''' Decides whether the variant ID is part of the key. Data2Object reads the AuspraegungID column
  ''' only when this is True.
  ''' </summary>
  Private _chargeMitArtikelVarianten As Boolean


  ''' <summary>
  ''' Leaves _userProperties unset, so UserProperties must be assigned through the Friend setter
  ''' before anything iterates it.
  ''' </summary>
  Public Sub New()

  End Sub

  Public Sub New(man As Mandant)
    Me.New()

    If ((man Is Nothing)) Then
      Throw New ArgumentNullException("man")
    End If

    ' Loads the mandant's user-defined field definitions registered under "Charge". GetItem loads
    ' the same set.
    _userProperties = man.UserDefinedFieldManager.GetUserDefinedFields("Charge")
    _chargeMitArtikelVarianten = ChargenItemDataProvider.ChargeMitArtikelVarianten(man)
    _dirty = False
  End Sub

  Public Sub New(userProperties As UserDefinedFieldCollection, mitArtikelVarianten As Boolean)
    Me.New()

    If ((userProperties Is Nothing)) Then
      Throw New ArgumentNullException("userProperties")
    End If

    _userProperties = userProperties
    _chargeMitArtikelVarianten = mitArtikelVarianten
    _dirty = False
  End Sub

  Public Sub New(artikelnummer As String, auspraegungId As Int32, charge As String, userProperties As UserDefinedFieldCollection, mitArtikelVarianten As Boolean)
    Me.New(userProperties, mitArtikelVarianten)

    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId
    _charge = charge
    _dirty = False
  End Sub

  Public Sub New(man As Mandant, artikelnummer As String, auspraegungId As Int32, charge As String)
    Me.New(man)
    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId
    _charge = charge
    _dirty = False
  End Sub

  ''' <summary>
  ''' Only user fields that exist in this item's own collection are copied, and any assignment that
  ''' throws is skipped silently.
  ''' </summary>
  Public Sub New(man As Mandant, intCharge As Integration.Charge, artikelnummer As String, auspraegungId As Int32)
    Me.New(man)
    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId
    _charge = intCharge.Charge
    _verfallsdatum = intCharge.ToChargenEintrag().VerfallsdatumGet(man, artikelnummer)

    For Each ufException As UserDefinedField In intCharge.UserProperties

      If UserProperties.Contains(ufException.Name) Then
        Try
          ' Goes through the default property, which sets _dirty on a changed value. This is why
          ' the flag is reset at the end of the constructor.
          Me(ufException.Name) = ufException.Value
        Catch ex As Exception

        End Try
      End If
    Next

    _dirty = False
  End Sub

  Public Property ChargeMitArtikelVarianten As Boolean
    Set(value As Boolean)
      ' Unlike the other setters, this one leaves Dirty alone, so switching the key mode does not
      ' mark the record as changed.
      If (Object.Equals(_chargeMitArtikelVarianten, value)) Then
        Return
      End If
      _chargeMitArtikelVarianten = value
    End Set
    Get
      Return _chargeMitArtikelVarianten
    End Get
  End Property
  ''' <summary>
  ''' Artikelnummer
  ''' </summary>
  ''' <value>Artikelnummer</value>
  ''' <returns>Artikelnummer</returns>
  Public Property Artikelnummer() As String
    Get
      Return _artikelnummer
    End Get
    Set(ByVal Value As String)
      If (Object.Equals(_artikelnummer, Value)) Then
        Return
      End If
      _artikelnummer = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Artikelausprägung
  ''' </summary>
  ''' <value>Artikelausprägung</value>
  ''' <returns>Artikelausprägung</returns>
  Public Property AuspraegungID() As Int32
    Get
      Return _auspraegungId
    End Get
    Set(ByVal Value As Int32)
      If (Object.Equals(_auspraegungId, Value)) Then
        Return
      End If
      _auspraegungId = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Chargennummer
  ''' </summary>
  ''' <value>Chargennummer</value>
  ''' <returns>Chargennummer</returns>
  Public Property Charge() As String
    Get
      ' The value is trimmed on read because constructors store the raw string. For example, " A12
      ' " stored through a constructor reads back as "A12".
      Return ConversionHelper.ToString(_charge).Trim()
    End Get
    Set(ByVal Value As String)
      ' The comparison is made after trimming both sides, so setting "A12 " over a stored "A12" is
      ' no change and Dirty stays False.
      If (Object.Equals(ConversionHelper.ToString(_charge).Trim(), ConversionHelper.ToString(Value).Trim())) Then
        Return
      End If
      _charge = ConversionHelper.ToString(Value).Trim()
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Wurden seit dem Laden eine Daten geändert ?
  ''' </summary>
  ''' <value>Wahrheitswert, ob die Daten bearbeitet wurden</value>
  ''' <returns>Wahrheitswert</returns>
  Public Property Dirty() As Boolean
    Get
      Return _dirty
    End Get
    Set(ByVal Value As Boolean)
      ' This is a plain assignment with no comparison. The provider and CopyTo use it to force the
      ' flag.
      _dirty = Value
    End Set
  End Property

  ''' <summary>
  ''' Langtext
  ''' </summary>
  ''' <value>Langtext</value>
  ''' <returns>Langtext</returns>
  Public Property Langtext() As String
    Get
      Return _langtext
    End Get
    Set(ByVal Value As String)
      If (Object.Equals(_langtext, Value)) Then
        Return
      End If
      _langtext = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Verfallsdatum
  ''' </summary>
  ''' <value>Verfallsdatum</value>
  ''' <returns>Verfallsdatum</returns>
  Public Property Verfallsdatum() As DateTime
    Get
      Return _verfallsdatum
    End Get
    Set(ByVal Value As DateTime)
      If (Object.Equals(_verfallsdatum, Value)) Then
        Return
      End If
      _verfallsdatum = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' FaBelID
  ''' </summary>
  ''' <value>FaBelID</value>
  ''' <returns>FaBelID</returns>
  Public Property FaBelID() As Int32
    Get
      Return _faBelId
    End Get
    Set(ByVal Value As Int32)
      If (Object.Equals(_faBelId, Value)) Then
        Return
      End If
      _faBelId = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' FreigabeStatus
  ''' </summary>
  ''' <value>FreigabeStatus</value>
  ''' <returns>FreigabeStatus</returns>
  Public Property FreigabeStatus() As Integration.abaEnum.abaFREIGABE_STATUS
    Get
      Return _freigabeStatus
    End Get
    Set(ByVal Value As Integration.abaEnum.abaFREIGABE_STATUS)
      If (Object.Equals(_freigabeStatus, Value)) Then
        Return
      End If
      _freigabeStatus = Value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' When onlyInfos is True, the key fields are skipped. The info fields and Dirty are always
  ''' copied.
  ''' </summary>
  Public Sub CopyTo(chargenItem As ChargenItem, onlyInfos As Boolean, copyUserfiels As Boolean)
    If Not onlyInfos Then
      With chargenItem
        .ChargeMitArtikelVarianten = ChargeMitArtikelVarianten
        .Artikelnummer = Artikelnummer
        .AuspraegungID = AuspraegungID
        .Charge = Charge
      End With
    End If
    If copyUserfiels Then

      For Each ufException As UserDefinedField In UserProperties
        If chargenItem.UserProperties.Contains(ufException.Name) Then
          Try
            ' Writes straight to the target's UserDefinedField, bypassing its default property, so
            ' this copy does not mark the target dirty. Failures are ignored.
            Dim ufValue As UserDefinedField = chargenItem.UserProperties(ufException.Name)
            ufValue.Value = ufException.Value
          Catch ex As Exception

          End Try

        End If
      Next

    End If
    chargenItem.Verfallsdatum = Verfallsdatum
    chargenItem.Langtext = Langtext
    chargenItem.FreigabeStatus = FreigabeStatus
    chargenItem.FaBelID = FaBelID
    ' Runs last so that the target ends with the source's dirty state, overriding whatever the
    ' setters above set.
    chargenItem.Dirty = Dirty
  End Sub

  Public Overloads Function ToString() As String
    ' Uses the raw fields, so the batch number is not trimmed here. For example, article "4711",
    ' variant 0 and batch "A12" gives "4711::0::A12", the same key format LoadItem puts in its
    ' error message.
    Return String.Format("{0}::{1}::{2}", _artikelnummer, _auspraegungId, _charge)
  End Function
  ''' <summary>
  ''' Only the batch number and user fields are transferred. Article number, variant, expiry date
  ''' and status are not set on the result.
  ''' </summary>
  Public Function ToCharge() As Integration.Charge
    Dim returnCharge As New Integration.Charge()


    returnCharge.Charge = Charge
    ' Fields missing from the target's collection are skipped, and assignments that throw are
    ' ignored.
    For Each ufException As UserDefinedField In UserProperties
      If returnCharge.UserProperties.Contains(ufException.Name) Then
        Try
          returnCharge.UserDefinedProperty(ufException.Name) = ufException.Value
        Catch ex As Exception

        End Try
      End If

    Next

    Return returnCharge
  End Function

  Public Property UserProperties() As UserDefinedFieldCollection

    Get
      Return _userProperties
    End Get
    Friend Set(ByVal Value As UserDefinedFieldCollection)
      _userProperties = Value
      ' Replacing the whole collection always marks the item dirty, even if the same instance is
      ' assigned again.
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' The getter returns DBNull.Value when the name is unknown or the lookup throws, for example
  ''' item("Missing").
  ''' </summary>
  Default Public Property UserDefinedProperty(ByVal name As String) As Object

    Get
      Dim property_ As UserDefinedField = Nothing
      UserDefinedProperty = DBNull.Value

      Try
        property_ = UserProperties(name)
      Catch ex As Exception

      End Try

      If (Not property_ Is Nothing) Then
        UserDefinedProperty = property_.Value
      Else

      End If
    End Get
    Set(ByVal Value As Object)
      Dim property_ As UserDefinedField = Nothing

      Try
        property_ = UserProperties(name)
      Catch ex As Exception

      End Try

      ' An unknown name is ignored without error. A known field is written only when the value
      ' differs, and only then does Dirty become True.
      If (Not property_ Is Nothing) Then

        If (Object.Equals(property_.Value, Value)) Then
          Return
        End If

        property_.Value = Value
        _dirty = True
      Else

      End If
    End Set
  End Property

End Class
