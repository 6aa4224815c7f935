Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Integration

''' <summary>
''' Implements a Seriennummer
''' </summary>
''' <remarks></remarks>
Public Class SeriennummernItem

  ''' <summary>
  ''' Set by every setter below, except SeriennummerMitArtikelVarianten's, and only when the value
  ''' really changes. Cleared by the constructors, by Save and after loading from a reader.
  ''' </summary>
  Private _dirty As Boolean

  Public Sub New()
    ' This constructor leaves UserProperties as Nothing. Code that walks the user fields needs one
    ' of the constructors that supply them.
    Dirty = False
  End Sub

  Public Sub New(ByVal man As Mandant)
    Me.New()
    If man Is Nothing Then Throw New ArgumentNullException("man")
    ' Both the user field definitions and the variant setting are read from the Mandant once, when
    ' the object is built.
    _userProperties = man.UserDefinedFieldManager.GetUserDefinedFields("Seriennummer")
    _seriennummerMitArtikelVarianten = SeriennummernItemDataProvider.SeriennummerMitArtikelVarianten(man)
    _dirty = False
  End Sub

  Public Sub New(ByVal userProperties As UserDefinedFieldCollection, ByVal mitArtikelVarianten As Boolean)
    Me.New()
    If userProperties Is Nothing Then Throw New ArgumentNullException("userProperties")
    _userProperties = userProperties
    _seriennummerMitArtikelVarianten = mitArtikelVarianten
    _dirty = False
  End Sub

  Public Sub New(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal userProperties As UserDefinedFieldCollection, ByVal mitArtikelVarianten As Boolean)
    Me.New(userProperties, mitArtikelVarianten)
    ' Writes the backing fields directly, so a new item built with its key starts out not dirty.
    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId
    _seriennummer = seriennummer
    _dirty = False
  End Sub

  Public Sub New(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String)
    Me.New(man)
    _artikelnummer = artikelnummer
    _auspraegungId = auspraegungId
    _seriennummer = seriennummer
    _dirty = False
  End Sub

#Region " Properties "

  Private _seriennummerMitArtikelVarianten As Boolean

  ''' <summary>
  ''' Seriennummer mit Artikelvarianten
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property SeriennummerMitArtikelVarianten() As Boolean
    Get
      Return _seriennummerMitArtikelVarianten
    End Get
    Set(ByVal value As Boolean)
      ' Unlike the other setters, this does not mark the object dirty. It only selects how the key
      ' is matched when loading.
      If Object.Equals(_seriennummerMitArtikelVarianten, value) Then Return
      _seriennummerMitArtikelVarianten = value
    End Set
  End Property

  Private _artikelnummer As String

  ''' <summary>
  ''' Artikelnummer
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Artikelnummer() As String
    Get
      Return _artikelnummer
    End Get
    Set(ByVal value As String)
      ' Object.Equals also handles Nothing on either side, so setting the same value again leaves
      ' Dirty unchanged.
      If Object.Equals(_artikelnummer, value) Then Return
      _artikelnummer = value
      _dirty = True
    End Set
  End Property

  Private _auspraegungId As Integer

  ''' <summary>
  ''' Ausprägungs Id
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property AuspraegungID() As Integer
    Get
      Return _auspraegungId
    End Get
    Set(ByVal value As Integer)
      If Object.Equals(_auspraegungId, value) Then Return
      _auspraegungId = value
      _dirty = True
    End Set
  End Property

  Private _seriennummer As String

  ''' <summary>
  ''' Seriennummer
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Seriennummer() As String
    Get
      Return _seriennummer
    End Get
    Set(ByVal value As String)
      If Object.Equals(_seriennummer, value) Then Return
      _seriennummer = value
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Wird gesetzt, wenn das Objekt geänert wurde. Dadurch wird ein Update ausgelöst
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Dirty() As Boolean
    Get
      Return _dirty
    End Get
    Set(ByVal value As Boolean)
      _dirty = value
    End Set
  End Property

  Private _langtext As String

  ''' <summary>
  ''' Langtext
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Langtext() As String
    Get
      Return _langtext
    End Get
    Set(ByVal value As String)
      If Object.Equals(_langtext, value) Then Return
      _langtext = value
      _dirty = True
    End Set
  End Property

  Private _charge As String

  ''' <summary>
  ''' Charge
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property Charge() As String
    Get
      Return _charge
    End Get
    Set(ByVal value As String)
      If Object.Equals(_charge, value) Then Return
      _charge = value
      _dirty = True
    End Set
  End Property

  Private _freigabeStatus As abaFREIGABE_STATUS

  Public Property FreigabeStatus() As abaFREIGABE_STATUS
    Get
      Return _freigabeStatus
    End Get
    Set(ByVal value As abaFREIGABE_STATUS)
      If Object.Equals(_freigabeStatus, value) Then Return
      _freigabeStatus = value
      _dirty = True
    End Set
  End Property

#End Region ' Properties

#Region " Functions "

  ''' <summary>
  ''' Kopiert den Inhalt dieses Objektes in das Uebergebene
  ''' </summary>
  ''' <param name="seriennummernItem">Ziel Objekt</param>
  ''' <param name="onlyInfos">Erzeugt ein Info Objekt mit nur Kopfdaten (keine Parameter)</param>
  ''' <param name="copyUserfiels">Kopiert die Benutzer Felder mit</param>
  ''' <remarks></remarks>
  Public Sub CopyTo(ByVal seriennummernItem As SeriennummernItem, ByVal onlyInfos As Boolean, ByVal copyUserfiels As Boolean)

    ' With onlyInfos True the target keeps its own key fields. Batch, long text, release status
    ' and Dirty are copied either way.
    If onlyInfos = False Then
      With seriennummernItem
        .SeriennummerMitArtikelVarianten = SeriennummerMitArtikelVarianten
        .Artikelnummer = Artikelnummer
        .AuspraegungID = AuspraegungID
        .Seriennummer = Seriennummer
      End With
    End If

    If copyUserfiels Then
      For Each ufd As UserDefinedField In UserProperties
        ' Only fields that the target has under the same name are copied. A failure on one field
        ' is ignored and the rest still get copied.
        If seriennummernItem.UserProperties.Contains(ufd.Name) Then
          Try
            Dim newUfd As UserDefinedField = seriennummernItem.UserProperties(ufd.Name)
            newUfd.Value = ufd.Value
          Catch exc As Exception
          End Try
        End If
      Next
    End If

    With seriennummernItem
      .Charge = Charge
      .Langtext = Langtext
      .FreigabeStatus = FreigabeStatus
      ' Must come last, because the setters above mark the target dirty whenever a value differs.
      ' This makes the target's flag equal the source's.
      .Dirty = Dirty
    End With

  End Sub

  ''' <summary>
  ''' Erzeugt einen String aus den Wichtigsten Eigenschaften des Objektes
  ''' </summary>
  ''' <returns>Rückgabewert</returns>
  ''' <remarks></remarks>
  Public Overloads Function ToString() As String
    ' Overloads, not Overrides, so a call through an Object reference gets the type name instead.
    ' Example: article "A100", variant 3, serial "X9" gives "A100::3::X9".
    Return String.Format("{0}::{1}::{2}", _artikelnummer, _auspraegungId, _seriennummer)
  End Function

#End Region ' Functions

#Region " Conversions "

  ''' <summary>
  ''' Konvertiert den SeriennummerEintrag in eine Seriennummer
  ''' </summary>
  ''' <returns>Rückgabewert</returns>
  ''' <remarks></remarks>
  Public Function ToSeriennummer() As Seriennummer

    ' Only article, batch, long text, serial and matching user fields are carried over.
    ' AuspraegungID and FreigabeStatus are not.
    Dim result As New Seriennummer()

    result.Artikelnummer = Artikelnummer
    result.Charge.Charge = Charge
    result.Langtext = Langtext
    result.Seriennummer = Seriennummer

    For Each ufd As UserDefinedField In UserProperties
      If result.UserProperties.Contains(ufd.Name) Then
        Try
          ' A user field that cannot be set is skipped without an error.
          result.UserDefinedProperty(ufd.Name) = ufd.Value
        Catch exc As Exception
          ' ignore
        End Try
      End If
    Next

    Return result
  End Function

#End Region ' Conversions

#Region " ufds "

  Private _userProperties As UserDefinedFieldCollection

  ''' <summary>
  ''' Benutzer definierte Felder
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>
  ''' Gibt die Benutzer Felder zurück
  ''' </remarks>
  Public Property UserProperties() As UserDefinedFieldCollection
    Get
      Return _userProperties
    End Get
    Friend Set(ByVal value As UserDefinedFieldCollection)
      _userProperties = value
      ' Replacing the collection always marks the object dirty, even when it is the same instance.
      _dirty = True
    End Set
  End Property

  ''' <summary>
  ''' Benutzerfeld Prozedur
  ''' </summary>
  ''' <param name="name">Name des Feldes</param>
  ''' <returns>Rückgabewert</returns>
  ''' <remarks></remarks>
  Default Public Property UserDefinedProperty(ByVal name As String) As Object
    Get
      Dim ufd As UserDefinedField = Nothing

      ' A missing field yields DBNull.Value, not Nothing, so callers must test for DBNull.
      Dim result As Object = DBNull.Value

      Try
        ' Any exception from the lookup is treated as "no such field".
        ufd = UserProperties(name)
      Catch exc As Exception
      End Try

      If Not ufd Is Nothing Then
        result = ufd.Value
      Else
        ' There is no such user defined property
        ' has none value.
      End If

      Return result

    End Get
    Set(ByVal value As Object)
      Dim ufd As UserDefinedField = Nothing

      Try
        ufd = UserProperties(name)
      Catch exc As Exception
      End Try

      If Not ufd Is Nothing Then
        ' Writing an equal value does not mark the object dirty. Unknown names are ignored
        ' silently.
        If Object.Equals(ufd.Value, value) Then Return
        ufd.Value = value
        _dirty = True
      Else
        ' There is no such user defined property, so ignore.
      End If
    End Set
  End Property

#End Region ' ufds

End Class
