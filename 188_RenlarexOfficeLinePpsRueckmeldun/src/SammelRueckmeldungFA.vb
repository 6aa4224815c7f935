' Prepares one production-order operation for collective feedback. PositionsDataSet copies the
' handles, article and quantities from a SammelrueckmeldungArbeitsplatz and derives the open
' quantity. It also decides on the finish and completion flags and builds a fresh Split. For the
' last operation that Split takes its positions from stored split data when any exist; otherwise
' it gets one position for the whole open quantity, with article master data from ELBELORArtikel.
' Each split position then gets a single-entry storage location list, and the Lagerkennung
' property condenses those lists into one display text.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core.Tools

Public Class SammelRueckmeldungFa

#Region "Constants"
  ''' <summary>
  ''' Shared constant 10, the same value that SammelRueckmeldungMaterial.Positionstyp returns.
  ''' </summary>
  Public Shared ReadOnly Property Positionstyp As Short
    Get
      Return 10
    End Get
  End Property
#End Region

  Private _belegHandleFA As Integer
  ''' <summary>
  ''' Handle des FA-Belegs
  ''' </summary>
  Public Property BelegHandleFA As Integer
    Get
      Return _belegHandleFA
    End Get
    Set(ByVal value As Integer)
      _belegHandleFA = value
    End Set
  End Property

  Private _belegPositionsHandleFA As Integer
  ''' <summary>
  ''' Positionshandle der FA-Position
  ''' </summary>
  Public Property BelegPositionsHandleFA As Integer
    Get
      Return _belegPositionsHandleFA
    End Get
    Set(ByVal value As Integer)
      _belegPositionsHandleFA = value
    End Set
  End Property

  Private _belegArbeitsgangPositionsHandle As Integer
  ''' <summary>
  ''' Set by PositionsDataSet from the source position's operation handle.
  ''' </summary>
  Public Property BelegArbeitsgangPositionsHandle As Integer
    Get
      Return _belegArbeitsgangPositionsHandle
    End Get
    Set(ByVal value As Integer)
      _belegArbeitsgangPositionsHandle = value
    End Set
  End Property

  Private _dimensionstext As String = String.Empty
  ''' <summary>
  ''' Das ist der Dimensionstext des Bearbeiteten Artikels
  ''' </summary>
  Public Property Dimensionstext As String
    Get
      Return _dimensionstext
    End Get
    Set(ByVal value As String)
      _dimensionstext = value
    End Set
  End Property

  ''' <summary>
  ''' Die Lagerkennung des Lagerplatzes der Splitpositionen wird vermittelt
  ''' </summary>
  Public ReadOnly Property Lagerkennung As String
    Get
      ' Walks all split positions and keeps the first positive single location handle. A position
      ' with several locations, or a single location whose positive handle differs from the
      ' remembered one, yields the "diverse" text. Positions without locations or with handle 0
      ' are ignored. Example: handles 5 and 5 look up the text for 5; handles 5 and 7 give
      ' "diverse"; no positive handle at all gives "none".
      Dim lagerplatzHandle As Integer
      Dim lagerPlaetzeDiverse As Boolean
      Dim lagerPlaetzeNone As Boolean = True

      ' The Split getter creates an empty Split on first access, so reading this before
      ' PositionsDataSet yields the "none" text.
      If Me.Split IsNot Nothing Then
        For Each splitPos As SplitPosition In Me.Split.Positionen.Values
          If splitPos.Lagerplaetze.Count > 1 Then
            lagerPlaetzeDiverse = True
            lagerPlaetzeNone = False
            Exit For
          Else
            If splitPos.Lagerplaetze.Count = 1 Then
              ' The first positive handle found becomes the reference value that later positions
              ' are compared with.
              If lagerplatzHandle = 0 AndAlso splitPos.Lagerplaetze.Item(0).PlatzHandle > 0 Then
                lagerplatzHandle = splitPos.LagerplatzHandle
                lagerPlaetzeNone = False
              Else
                If lagerplatzHandle > 0 And splitPos.Lagerplaetze.Item(0).PlatzHandle > 0 Then
                  If splitPos.Lagerplaetze.Item(0).PlatzHandle <> lagerplatzHandle Then
                    lagerPlaetzeDiverse = True
                    lagerPlaetzeNone = False
                    Exit For
                  End If
                End If
              End If
            End If
          End If
        Next
      End If

      If lagerPlaetzeNone = True Then
        Return My.Resources.Resources.LagerplatzKeiner
      ElseIf lagerPlaetzeDiverse = True Then
        Return My.Resources.Resources.LagerplatzeDiverse
      Else
        ' Only reached with exactly one distinct positive location handle; Lookup returns
        ' String.Empty when KHKlagerplaetze has no matching row.
        Return CType(_mandant.MainDevice, GenericDevice).Lookup.GetString("Lagerkennung", "KHKlagerplaetze", " Mandant = " & _mandant.Id & " AND PlatzId = " & lagerplatzHandle, String.Empty)
      End If
    End Get
  End Property


  Private _artikelnummerFA As String = String.Empty
  ''' <summary>
  ''' Die Artikelnummer des FA-Belegs wird vermittelt
  ''' </summary>
  Public ReadOnly Property ArtikelnummerFA As String
    Get
      Return _artikelnummerFA
    End Get
  End Property

  Private _auspraegungsHandleFA As Integer
  Public ReadOnly Property AuspraegungsHandleFA As Integer
    Get
      Return _auspraegungsHandleFA
    End Get
  End Property

  Private _matchcodeFA As String
  ''' <summary>
  ''' Der Matchcode des FA-Belegs wird vermittelt
  ''' </summary>
  Public ReadOnly Property MatchcodeFA As String
    Get
      Return _matchcodeFA
    End Get
  End Property

  ''' <summary>
  ''' Copied from the source position's Fertigungsmenge by PositionsDataSet.
  ''' </summary>
  Private _sollMenge As Decimal
  Public ReadOnly Property SollMenge As Decimal
    Get
      Return _sollMenge
    End Get
  End Property

  Private _istMenge As Decimal
  Public ReadOnly Property IstMenge As Decimal
    Get
      Return _istMenge
    End Get
  End Property

  ''' <summary>
  ''' PositionsDataSet initialises this to the still open quantity and also uses it as the Split's
  ''' starting total.
  ''' </summary>
  Private _menge As Decimal
  Public Property Menge As Decimal
    Get
      Return _menge
    End Get
    Set(ByVal value As Decimal)
      _menge = value
    End Set
  End Property

  ''' <summary>
  ''' Starts out equal to Menge after PositionsDataSet.
  ''' </summary>
  Private _gutMenge As Decimal
  Public Property Gutmenge As Decimal
    Get
      Return _gutMenge
    End Get
    Set(ByVal value As Decimal)
      _gutMenge = value
    End Set
  End Property

  Private _faBeenden As Boolean
  Private _chargenpflicht As Boolean
  Private _nachweispflicht As Boolean

  Public ReadOnly Property FABeendenString As String
    Get
      Dim result As String = String.Empty

      If _faBeenden Then
        result = My.Resources.Resources.MessageYes
      Else
        result = My.Resources.Resources.MessageNo
      End If

      Return result
    End Get
  End Property

  ''' <summary>
  ''' PositionsDataSet presets this to IstLetzterArbeitsgang; callers may override it afterwards.
  ''' </summary>
  Public Property FABeenden As Boolean
    Get
      Return _faBeenden
    End Get
    Set(ByVal value As Boolean)
      _faBeenden = value
    End Set
  End Property

  Private _istLetzterArbeitsgang As Boolean
  Public ReadOnly Property IstLetzterArbeitsgang As Boolean
    Get
      Return _istLetzterArbeitsgang
    End Get
  End Property

  Private _sollStueckzeit As Decimal
  Friend Property SollStueckzeit As Decimal
    Get
      Return _sollStueckzeit
    End Get
    Set(ByVal value As Decimal)
      _sollStueckzeit = value
    End Set
  End Property

  Private _sollRuestzeit As Decimal
  Friend Property SollRuestzeit As Decimal
    Get
      Return _sollRuestzeit
    End Get
    Set(ByVal value As Decimal)
      _sollRuestzeit = value
    End Set
  End Property

  Private _umrechnungsfaktor As Decimal
  Public Property Umrechnungsfaktor As Decimal
    Get
      Return _umrechnungsfaktor
    End Get
    Set(ByVal value As Decimal)
      _umrechnungsfaktor = value
    End Set
  End Property

  ''' <summary>
  ''' True only for the last operation when the all-users setting PpsRueckmeldungenTeilezugang
  ''' equals 1.
  ''' </summary>
  Private _mitFertigmeldung As Boolean
  Public ReadOnly Property MitFertigmeldung As Boolean
    Get
      Return _mitFertigmeldung
    End Get
  End Property

  Public ReadOnly Property MitFertigmeldungText As String
    Get
      Dim result As String = String.Empty

      If _mitFertigmeldung Then
        result = My.Resources.Resources.MessageYes
      Else
        result = My.Resources.Resources.MessageNo
      End If

      Return result
    End Get
  End Property

  Private _rueckmeldungOK As Boolean
  ''' <summary>
  ''' The setter is Friend, so only code in this assembly can mark the feedback result.
  ''' </summary>
  Public Property RueckmeldungOK As Boolean
    Get
      Return _rueckmeldungOK
    End Get
    Friend Set(ByVal value As Boolean)
      _rueckmeldungOK = value
    End Set
  End Property

  Private _split As Split
  ''' <summary>
  ''' Created lazily on first read; the private setter lets only PositionsDataSet replace the whole
  ''' Split.
  ''' </summary>
  Public Property Split As Split
    Get
      If _split Is Nothing Then
        _split = New Split(_mandant)
      End If
      Return _split
    End Get
    Private Set(ByVal value As Split)
      _split = value
    End Set
  End Property

  Private _mandant As Mandant
  ''' <summary>
  ''' The Mandant is required because the Split, the article query and the storage location lookups
  ''' all go through its MainDevice.
  ''' </summary>
  Sub New(ByVal mandant As Mandant)
    If mandant Is Nothing Then Throw New ArgumentNullException("mandant")
    _mandant = mandant
  End Sub

  ''' <summary>
  ''' Fills this object from the given position and rebuilds the Split; it always returns True, and
  ''' database errors surface as exceptions.
  ''' </summary>
  Public Function PositionsDataSet(ByVal position As SammelrueckmeldungArbeitsplatz) As Boolean
    Dim result As Boolean
    Dim myCommand As String = String.Empty

    If _mandant Is Nothing Then Throw New ArgumentNullException("mandant")

    With position
      _belegHandleFA = .BelegHandleFA
      _belegPositionsHandleFA = .BelegPositionsHandleFA
      _belegArbeitsgangPositionsHandle = .BelegArbeitsgangPositionsHandle
      _dimensionstext = .Dimensionstext
      _matchcodeFA = .MatchcodeFA
      _sollMenge = .Fertigungsmenge
      _istMenge = .IstMenge

      ' The open quantity is never negative. Example: Fertigungsmenge 100 and IstMenge 30 give
      ' Menge 70; IstMenge 120 gives 0.
      If _istMenge > .Fertigungsmenge Then
        Me.Menge = 0
      Else
        Me.Menge = .Fertigungsmenge - _istMenge
      End If

      _gutMenge = Me.Menge

      _istLetzterArbeitsgang = .IstLetzterArbeitsgang

      ' Both conditions must hold; any other setting value or a non-final operation leaves
      ' completion posting off.
      If _istLetzterArbeitsgang = True And _mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang = 1 Then
        _mitFertigmeldung = True
      Else
        _mitFertigmeldung = False
      End If

      _faBeenden = .IstLetzterArbeitsgang
      _artikelnummerFA = .ArtikelnummerFA
      _auspraegungsHandleFA = .AuspraegungsHandleFA

    End With

    ' A new Split discards any split positions from a previous call before the article, variant
    ' and total are set.
    Me.Split = New Split(_mandant)
    With Me.Split
      .Artikelnummer = _artikelnummerFA
      .AuspraegungsHandle = _auspraegungsHandleFA
      .Gesamtmenge = Me.Menge
    End With

    Dim splitPosition2 As SplitPosition
    ' OrElse calls SplitDatenRead only for the last operation. If it returns a nonzero value, the
    ' stored split positions are kept; otherwise one split position with index 1 covering all of
    ' Menge is created.
    If _istLetzterArbeitsgang = False OrElse Me.Split.SplitDatenRead() = 0 Then
      splitPosition2 = New SplitPosition(_mandant)
      With splitPosition2
        .SplitIndex = 1
        .Artikelnummer = _artikelnummerFA
        .AuspraegungsHandle = _auspraegungsHandleFA
        ' These flags are preset from the class fields and overwritten by the article master row
        ' when one is found.
        .HatChargen = _chargenpflicht
        .HatSeriennummer = _nachweispflicht
        .Matchcode = position.MatchcodeFA
        .Menge = Me.Menge

        ' The article number is quoted with SqlStrings.ToSqlString before it is concatenated into
        ' the SQL.
        myCommand = "SELECT DezimalstellenBasis, DezimalstellenLager, Lagermengeneinheit, Lagerfuehrung, UmrechnungsfaktorLME, Chargenpflicht, Nachweispflicht, PlatzId " &
                      "FROM ELBELORArtikel WITH(READUNCOMMITTED) " &
                      "WHERE Mandant = " & _mandant.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(_artikelnummerFA)
        Using reader As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(myCommand)
          If reader.Read Then
            .LagerME = reader.GetString("Lagermengeneinheit")
            .NksBasis = reader.GetInt16("DezimalstellenBasis")
            .NksLager = reader.GetInt16("DezimalstellenLager")
            .UmrechnungsfaktorLagerME = reader.GetDecimal("UmrechnungsfaktorLME")
            .HatLagerfuehrung = reader.GetDBBoolean("Lagerfuehrung")
            ' Only the stored value 3 sets the batch or serial number flag; every other value
            ' clears it.
            .HatChargen = (reader.GetInt16("Chargenpflicht") = 3)
            .HatSeriennummer = (reader.GetInt16("Nachweispflicht") = 3)
            .LagerplatzHandle = reader.GetInt32("PlatzId")
          End If
        End Using

        ' Split positions are keyed by their index as a string, here "1".
        Me.Split.Positionen.Add(CStr(.SplitIndex), splitPosition2)

      End With
    End If

    ' The total is recomputed from the positions, so split data read from the database win over
    ' Menge. Example: positions of 40 and 30 give 70 even when Menge was 100.
    Me.Split.Gesamtmenge = 0
    Dim spos As SplitPosition
    For Each spos In Me.Split.Positionen.Values
      Me.Split.Gesamtmenge += spos.Menge
      ' Rebuilds each position's location list from its own LagerplatzHandle; the Lagerkennung
      ' property relies on these lists.
      SplitLagerCollectionSet(spos, spos.LagerplatzHandle)
    Next spos

    result = True
    Return result

  End Function

  ''' <summary>
  ''' For a nonzero handle, replaces the position's Lagerplaetze with a one-entry collection for
  ''' that place. Handle 0 leaves the position unchanged.
  ''' </summary>
  Private Sub SplitLagerCollectionSet(ByRef splitPos As SplitPosition, ByVal lagerplatzhandle As Integer)
    Dim lagerplatzPosition As LagerPosition
    If lagerplatzhandle <> 0 Then
      With splitPos
        .LagerplatzHandle = lagerplatzhandle
        .Lagerplaetze = New LagerPositionCollection
        lagerplatzPosition = New LagerPosition
        With lagerplatzPosition
          .PlatzHandle = splitPos.LagerplatzHandle
          ' The short name is the place's Lagerkennung from KHKlagerplaetze, or String.Empty when
          ' no row matches.
          .Kurzbezeichnung = CType(_mandant.MainDevice, GenericDevice).Lookup.GetString("Lagerkennung", "KHKlagerplaetze", " Mandant = " & _mandant.Id & " AND PlatzId = " & splitPos.LagerplatzHandle, String.Empty)
          splitPos.Lagerplaetze.Add(lagerplatzPosition)
        End With
      End With
    End If
  End Sub

End Class
