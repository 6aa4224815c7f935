' Loads one production-order operation position for collective feedback. ReadBasisDaten takes the
' order, position and operation handles, the article and the matchcode from a row the caller has
' already positioned, and marks the entry active. Read then uses those handles to load the start
' date and quantities. It also checks whether a later active operation exists and loads the order
' header's article, variant and storage place. ReadBasisDaten therefore has to run before Read,
' because Read depends on the handles it sets. All values are exposed read-only and later copied
' by SammelRueckmeldungFa.PositionsDataSet.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class SammelrueckmeldungArbeitsplatz

  Private _belegHandleFA As Integer
  Private _belegPositionsHandleFA As Integer
  Private _belegArbeitsgangPositionsHandle As Integer
  Private _istAktiv As Boolean
  ''' <summary>
  ''' Stays Date.MinValue until Read finds the position row.
  ''' </summary>
  Private _datumStart As Date = Date.MinValue
  Private _dimensionstext As String = String.Empty
  Private _fertigungsmenge As Decimal
  Private _istMenge As Decimal
  Private _istLetzterArbeitsgang As Boolean
  Private _artikelnummerFA As String = String.Empty
  Private _auspraegungsHandleFA As Integer
  Private _matchcodeFA As String = String.Empty
  Private _lagerplatzHandle As Integer
  Private _mandant As Mandant

  ''' <summary>
  ''' The Mandant is required because all queries in Read run through its MainDevice and filter on
  ''' its Id.
  ''' </summary>
  Sub New(ByVal mandant As Mandant)
    If mandant Is Nothing Then Throw New ArgumentNullException("mandant")
    _mandant = mandant
  End Sub
  Public ReadOnly Property BelegHandleFA As Integer
    Get
      Return _belegHandleFA
    End Get
  End Property

  Public ReadOnly Property BelegPositionsHandleFA As Integer
    Get
      Return _belegPositionsHandleFA
    End Get
  End Property
  Public ReadOnly Property BelegArbeitsgangPositionsHandle As Integer
    Get
      Return _belegArbeitsgangPositionsHandle
    End Get
  End Property

  Public ReadOnly Property IstAktiv As Boolean
    Get
      Return _istAktiv
    End Get
  End Property
  Public ReadOnly Property DatumStart As Date
    Get
      Return _datumStart
    End Get
  End Property
  Public ReadOnly Property Dimensionstext As String
    Get
      Return _dimensionstext
    End Get
  End Property
  Public ReadOnly Property Fertigungsmenge As Decimal
    Get
      Return _fertigungsmenge
    End Get
  End Property
  Public ReadOnly Property IstMenge As Decimal
    Get
      Return _istMenge
    End Get
  End Property
  Public ReadOnly Property IstLetzterArbeitsgang As Boolean
    Get
      Return _istLetzterArbeitsgang
    End Get
  End Property

  Public ReadOnly Property ArtikelnummerFA As String
    Get
      Return _artikelnummerFA
    End Get
  End Property

  Public ReadOnly Property AuspraegungsHandleFA As Integer
    Get
      Return _auspraegungsHandleFA
    End Get
  End Property

  Public ReadOnly Property MatchcodeFA As String
    Get
      Return _matchcodeFA
    End Get
  End Property

  Friend ReadOnly Property LagerplatzHandle As Integer
    Get
      Return _lagerplatzHandle
    End Get
  End Property

  Friend ReadOnly Property Mandant As Mandant
    Get
      Return _mandant
    End Get
  End Property

  ''' <summary>
  ''' Always returns True; when a row is missing, the fields it would set keep their previous
  ''' values.
  ''' </summary>
  Friend Function Read() As Boolean
    Dim position As Int16
    Dim myCommand As String

    'Daten der Arbeitsgangposition
    myCommand = "SELECT Sollstarttermin, Fertigungmenge, Istmenge, Dimensionstext, Matchcode, Position FROM KHKPPSFaBelegePositionen WITH(Readuncommitted) WHERE Mandant = " & _mandant.Id & " AND BelPosId = " & BelegPositionsHandleFA
    Using reader As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(myCommand, GenericReaderBehaviour.SingleRow)
      If reader.Read Then
        _datumStart = reader.GetDateTime("Sollstarttermin")
        _fertigungsmenge = reader.GetDecimal("Fertigungmenge")
        _istMenge = reader.GetDecimal("IstMenge")
        _dimensionstext = reader.GetString("Dimensionstext")
        ' An empty Dimensionstext falls back to the position's matchcode.
        If _dimensionstext = String.Empty Then _dimensionstext = reader.GetString("Matchcode")
        position = reader.GetInt16("Position")
      Else
        ' Without a position row, the following check compares against 0, so any active operation
        ' position counts as a later one.
        position = 0
      End If
    End Using

    'Ist es der Letzte Arbeitsgang
    myCommand = "SELECT * FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) WHERE Mandant = " & _mandant.Id & " AND BelId = " & BelegHandleFA & " AND Position > " & position & " AND Ressourcetyp IN ('AP', 'AG', 'FF') AND Aktiv=-1"
    ' The operation counts as last when no active (Aktiv = -1) position of type AP, AG or FF with
    ' a higher position number exists in the same order. Example: for the current position 20, an
    ' active AG at position 30 means it is not the last.
    Using reader2 As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(myCommand, GenericReaderBehaviour.Default)
      _istLetzterArbeitsgang = reader2.HasRows = False
    End Using

    ' The order header overwrites the article number and matchcode from ReadBasisDaten and also
    ' supplies the variant handle and storage place.
    myCommand = "SELECT * FROM ELBELORPpsFaBelege WITH(Readuncommitted) WHERE Mandant = " & _mandant.Id & " AND BelId = " & _belegHandleFA
    Using reader3 As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(myCommand, GenericReaderBehaviour.SingleRow)
      If (reader3.Read) Then
        _artikelnummerFA = reader3.GetString("Artikelnummer")
        _auspraegungsHandleFA = reader3.GetInt32("AuspraegungId")
        _matchcodeFA = reader3.GetString("Matchcode")
        _lagerplatzHandle = reader3.GetInt32("PlatzId")
      End If
    End Using

    Return True
  End Function

  ''' <summary>
  ''' Reads the current row of a reader the caller has already advanced; the reader is neither moved
  ''' nor closed here. The row must contain BelId, Artikelnummer, Matchcode, BelPosId and
  ''' BelAGPosId.
  ''' </summary>
  Friend Sub ReadBasisDaten(ByVal reader As IGenericReader)
    _belegHandleFA = reader.GetInt32("BelId")
    _artikelnummerFA = reader.GetString("Artikelnummer")
    _matchcodeFA = reader.GetString("Matchcode")
    _belegPositionsHandleFA = reader.GetInt32("BelPosId")
    _belegArbeitsgangPositionsHandle = reader.GetInt32("BelAGPosId")
    ' IstAktiv is set only here and is never reset by this class.
    _istAktiv = True
  End Sub

End Class
