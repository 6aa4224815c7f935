' Holds one split position of an article and fills it from a single record of a generic reader.
' Read copies the record's columns into the properties, zeroes the quantity, price and booking
' fields, applies the licence check to the storage-place flag, and then calls LagerpositionenRead.
' That step uses the article number, characteristic and place handle just read to query the stock
' and short name of the place, and stores the result as a one-entry storage collection.
' SplitPositionDictionary is a serializable string-keyed collection of such positions.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine



Public Class SplitPosition

#Region "Private Member"
  Private _artikelnummer As String = String.Empty
  Private _auspraegungsHandle As Integer
  Private _splitIndex As Int16
  Private _menge As Decimal
  Private _mengeOld As Decimal
  Private _lagerbuchungsHandle As Integer
  Private _einzelpreis As Decimal
  Private _seriennummern As SeriennummernEintragCollection
  Private _chargenEintraege As ChargenEintragCollection

  Private _hatLagerzuordnung As Boolean
  ''' <summary>
  ''' Starts as an empty collection so Lagerplaetze is not Nothing before Read runs;
  ''' LagerpositionenRead later swaps in a new instance.
  ''' </summary>
  Private _lagerplaetze As New LagerPositionCollection()


  Private _hatSeriennummer As Boolean
  Private _hatChargen As Boolean
  Private _hatLagerplatzzuordnung As Boolean
  Private _matchcode As String = String.Empty
  Private _lagerME As String = String.Empty
  Private _nksBasis As Int16
  Private _nksLager As Int16
  Private _umrechnungsfaktorLagerME As Decimal
  Private _hatLagerfuehrung As Boolean
  Private _lagerplatzHandle As Integer
  ''' <summary>
  ''' Set only by the constructor, which rejects Nothing, so Read and LagerpositionenRead can use it
  ''' for licence checks and database access without a null test.
  ''' </summary>
  Private _mandant As Mandant
#End Region

#Region "Constructor"
  Public Sub New(ByVal mandant As Mandant)
    If mandant Is Nothing Then Throw New ArgumentNullException("mandant")
    _mandant = mandant
  End Sub
#End Region


#Region "Public Properties"


  Public Property Artikelnummer() As String
    Get
      Return _artikelnummer
    End Get
    Set(ByVal value As String)
      _artikelnummer = value
    End Set
  End Property

  Public Property AuspraegungsHandle() As Integer
    Get
      Return _auspraegungsHandle
    End Get
    Set(ByVal value As Integer)
      _auspraegungsHandle = value
    End Set
  End Property

  Public Property SplitIndex() As Int16
    Get
      Return _splitIndex
    End Get
    Set(ByVal value As Int16)
      _splitIndex = value
    End Set
  End Property

  Public Property Menge() As Decimal
    Get
      Return _menge
    End Get
    Set(ByVal value As Decimal)
      _menge = value
    End Set
  End Property

  Public Property MengeOld() As Decimal
    Get
      Return _mengeOld
    End Get
    Set(ByVal value As Decimal)
      _mengeOld = value
    End Set
  End Property

  Public Property LagerbuchungsHandle() As Integer
    Get
      Return _lagerbuchungsHandle
    End Get
    Set(ByVal value As Integer)
      _lagerbuchungsHandle = value
    End Set
  End Property

  Public Property Einzelpreis() As Decimal
    Get
      Return _einzelpreis
    End Get
    Set(ByVal value As Decimal)
      _einzelpreis = value
    End Set
  End Property

  Public Property Seriennummern() As SeriennummernEintragCollection
    Get
      Return _seriennummern
    End Get
    Set(ByVal value As SeriennummernEintragCollection)
      _seriennummern = value
    End Set
  End Property

  Public Property Chargen() As ChargenEintragCollection
    Get
      Return _chargenEintraege
    End Get
    Set(ByVal value As ChargenEintragCollection)
      _chargenEintraege = value
    End Set
  End Property

  Public Property HatLagerzuordnung() As Boolean
    Get
      Return _hatLagerzuordnung
    End Get
    Set(ByVal value As Boolean)
      _hatLagerzuordnung = value
    End Set
  End Property

  Public Property Lagerplaetze() As LagerPositionCollection
    Get
      Return _lagerplaetze
    End Get
    Set(ByVal value As LagerPositionCollection)
      _lagerplaetze = value
    End Set
  End Property

  Public Property HatSeriennummer() As Boolean
    Get
      Return _hatSeriennummer
    End Get
    Set(ByVal value As Boolean)
      _hatSeriennummer = value
    End Set
  End Property

  Public Property HatChargen() As Boolean
    Get
      Return _hatChargen
    End Get
    Set(ByVal value As Boolean)
      _hatChargen = value
    End Set
  End Property

  Public Property HatLagerplatzzuordnung() As Boolean
    Get
      Return _hatLagerplatzzuordnung
    End Get
    Set(ByVal value As Boolean)
      _hatLagerplatzzuordnung = value
    End Set
  End Property

  Public Property Matchcode() As String
    Get
      Return _matchcode
    End Get
    Set(ByVal value As String)
      _matchcode = value
    End Set
  End Property

  Public Property LagerME() As String
    Get
      Return _lagerME
    End Get
    Set(ByVal value As String)
      _lagerME = value
    End Set
  End Property

  Public Property NksBasis() As Int16
    Get
      Return _nksBasis
    End Get
    Set(ByVal value As Int16)
      _nksBasis = value
    End Set
  End Property

  Public Property NksLager() As Int16
    Get
      Return _nksLager
    End Get
    Set(ByVal value As Int16)
      _nksLager = value
    End Set
  End Property

  Public Property UmrechnungsfaktorLagerME() As Decimal
    Get
      Return _umrechnungsfaktorLagerME
    End Get
    Set(ByVal value As Decimal)
      _umrechnungsfaktorLagerME = value
    End Set
  End Property

  Public Property HatLagerfuehrung() As Boolean
    Get
      Return _hatLagerfuehrung
    End Get
    Set(ByVal value As Boolean)
      _hatLagerfuehrung = value
    End Set
  End Property

  Public Property LagerplatzHandle() As Integer
    Get
      Return _lagerplatzHandle
    End Get
    Set(ByVal value As Integer)
      _lagerplatzHandle = value
    End Set
  End Property

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Menge, LagerbuchungsHandle, MengeOld and Einzelpreis are not read from the record but reset to
  ''' 0, so calling Read again discards values set earlier. Reader exceptions propagate; otherwise
  ''' the result is always True.
  ''' </summary>
  Public Function Read(ByVal reader As IGenericRecord) As Boolean
    If reader Is Nothing Then Throw New ArgumentNullException("reader")

    Artikelnummer = reader.GetString("ArtikelnummerSplit")
    SplitIndex = reader.GetInt16("SplitIndex")
    Menge = 0
    LagerbuchungsHandle = 0
    MengeOld = 0
    Einzelpreis = 0
    AuspraegungsHandle = reader.GetInt32("AuspraegungIDSplit")
    ' Both flags are True only when the column holds exactly 3; for example a Chargenpflicht of 2
    ' gives HatChargen = False.
    HatChargen = reader.GetInt16("Chargenpflicht") = 3
    HatSeriennummer = reader.GetInt16("Nachweispflicht") = 3
    HatLagerplatzzuordnung = reader.GetDBBoolean("Lagerplatzzuordnung")
    Matchcode = reader.GetString("Matchcode")
    LagerME = reader.GetString("Lagermengeneinheit")
    NksBasis = reader.GetInt16("DezimalstellenBasis")
    NksLager = reader.GetInt16("DezimalstellenLager")
    UmrechnungsfaktorLagerME = reader.GetDecimal("UmrechnungsfaktorLME")
    LagerplatzHandle = reader.GetInt32("PlatzID")
    HatLagerfuehrung = reader.GetDBBoolean("Lagerfuehrung")

    ' Without the LagerErweitert licence token the place-assignment flag is forced to False,
    ' whatever the column said.
    If Not _mandant.IsLicenseTokenActive("LagerErweitert") Then HatLagerplatzzuordnung = False

    ' Has to run last, because its query is built from Artikelnummer, AuspraegungsHandle and
    ' LagerplatzHandle set above. Menge is 0 at this point, so the created storage entry also gets
    ' quantity 0.
    Call LagerpositionenRead()

    Return True
  End Function

  ''' <summary>
  ''' Replaces Lagerplaetze with a new collection that always holds exactly one entry, describing
  ''' the place given by LagerplatzHandle.
  ''' </summary>
  Private Sub LagerpositionenRead()

    Lagerplaetze = New LagerPositionCollection

    Dim lagerplatz As New LagerPosition

    lagerplatz.PlatzHandle = LagerplatzHandle
    lagerplatz.Menge = Menge

    ' A handle of 0 or less means no specific place: no query runs, Bestand keeps its default and
    ' the name becomes "*".
    If lagerplatz.PlatzHandle > 0 Then
        ' Sums the stock of every matching row for this article, characteristic, place and client.
        ' Only the article number goes through SqlStrings.ToSqlString; the numeric values are
        ' appended as they are.
        Dim sql As String = "SELECT SUM(Bestand) AS Bestand FROM ELBELORLagerplatzbestaende WHERE Artikelnummer = " & SqlStrings.ToSqlString(Artikelnummer) _
                  & " AND AuspraegungID = " & AuspraegungsHandle & " AND PlatzID = " & LagerplatzHandle & " AND Mandant = " & CInt(_mandant.Id)
        Using rdr As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.SingleResult)
            ' If the reader returns no row, Bestand is left unset.
            If rdr.Read Then
                lagerplatz.Bestand = rdr.GetDecimal("Bestand")
            End If
        End Using
        ' With the licence the place name comes from the Kurzbezeichnung column, otherwise from
        ' Lagerkennung. In both cases an empty string is returned when no place row matches.
        If _mandant.IsLicenseTokenActive("LagerErweitert") Then
            lagerplatz.Kurzbezeichnung = _mandant.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", "Mandant = " & CInt(_mandant.Id) & " AND PlatzID = " & LagerplatzHandle, String.Empty)
        Else
            lagerplatz.Kurzbezeichnung = _mandant.MainDevice.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze", "Mandant = " & CInt(_mandant.Id) & " AND PlatzID = " & LagerplatzHandle, String.Empty)
        End If
    Else
        lagerplatz.Kurzbezeichnung = "*"
    End If

    ' The entry is keyed by its short name, for example "*" for a position without a place.
    Lagerplaetze.Add(lagerplatz, lagerplatz.Kurzbezeichnung)
  End Sub

#End Region

End Class

''' <summary>
''' Keyed by string; the key format is chosen by whoever fills it, since nothing here adds entries.
''' </summary>
<Serializable()> _
Public Class SplitPositionDictionary
  Inherits Dictionary(Of String, SplitPosition)

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Deserialization constructor, which is needed so the Serializable attribute can rebuild the
  ''' dictionary through the base Dictionary's serialization support.
  ''' </summary>
  Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub
End Class
