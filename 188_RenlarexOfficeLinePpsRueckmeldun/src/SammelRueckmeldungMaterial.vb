' Holds one material line for collective feedback: article identity, storage unit, decimal places,
' batch flag, storage location and the withdrawal, rest and distributed quantities. Read needs
' Artikelnummer to be set beforehand. It loads the unit, decimals, matchcode, batch flag and
' default storage place from ELBELORArtikel and stores the Mandant. Once that Mandant is stored,
' every read of Lagerplatzbestand queries the summed stock of the article variant at the current
' place again. Clear resets the values but keeps the Mandant, so stock reads keep going to the
' database afterwards.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class SammelRueckmeldungMaterial
#Region "Constants"
  ''' <summary>
  ''' Shared constant 10, the same value that SammelRueckmeldungFa.Positionstyp returns.
  ''' </summary>
  Public Shared ReadOnly Property Positionstyp As Short
    Get
      Return 10
    End Get
  End Property

#End Region


  Private _artikelnummer As String = String.Empty
  Public Property Artikelnummer As String
    Get
      Return _artikelnummer
    End Get
    Set(value As String)
      _artikelnummer = value
    End Set
  End Property

  Private _auspraegungsHandle As Integer
  Public Property AuspraegungsHandle As Integer
    Get
      Return _auspraegungsHandle
    End Get
    Set(value As Integer)
      _auspraegungsHandle = value
    End Set
  End Property

  Private _matchcode As String = String.Empty
  Public Property Matchcode As String
    Get
      Return _matchcode
    End Get
    Set(value As String)
      _matchcode = value
    End Set
  End Property

  Private _lagermengeneinheit As String = String.Empty
  Public Property Lagermengeneinheit As String
    Get
      Return _lagermengeneinheit
    End Get
    Set(value As String)
      _lagermengeneinheit = value
    End Set
  End Property

  ''' <summary>
  ''' Number of decimal places for quantities, taken from DezimalstellenLager by Read.
  ''' </summary>
  Private _mengeNks As Short
  Public Property MengeNks As Short
    Get
      Return _mengeNks
    End Get
    Set(value As Short)
      _mengeNks = value
    End Set
  End Property

  Private _charge As String = String.Empty
  Public Property Charge As String
    Get
      Return _charge
    End Get
    Set(value As String)
      _charge = value
    End Set
  End Property

  Private _lagerplatzHandle As Integer
  Public Property LagerplatzHandle As Integer
    Get
      Return _lagerplatzHandle
    End Get
    Set(value As Integer)
      _lagerplatzHandle = value
    End Set
  End Property

  Private _lagerkennung As String = String.Empty
  Public Property Lagerkennung As String
    Get
      Return _lagerkennung
    End Get
    Set(value As String)
      _lagerkennung = value
    End Set
  End Property

  Private _entnahmeMenge As Decimal
  Public Property EntnahmeMenge As Decimal
    Get
      Return _entnahmeMenge
    End Get
    Set(value As Decimal)
      _entnahmeMenge = value
    End Set
  End Property

  ''' <summary>
  ''' Read does not reset this value, unlike EntnahmeMenge and VerteilteMenge.
  ''' </summary>
  Private _restMenge As Decimal
  Public Property RestMenge As Decimal
    Get
      Return _restMenge
    End Get
    Set(value As Decimal)
      _restMenge = value
    End Set
  End Property

  Private _verteilteMenge As Decimal
  Public Property VerteilteMenge As Decimal
    Get
      Return _verteilteMenge
    End Get
    Set(value As Decimal)
      _verteilteMenge = value
    End Set
  End Property

  ''' <summary>
  ''' After Read has stored a Mandant, every get queries the database again and overwrites any value
  ''' set here when a row is read. Before Read, the last assigned value is returned.
  ''' </summary>
  Private _lagerplatzbestand As Decimal
  Public Property Lagerplatzbestand As Decimal
    Get
      ReadLagerplatzbestand()
      Return _lagerplatzbestand
    End Get
    Set(ByVal value As Decimal)
      _lagerplatzbestand = value
    End Set
  End Property

  Private _chargenpflicht As Boolean
  Public Property Chargenpflicht As Boolean
    Get
      Return _chargenpflicht
    End Get
    Set(value As Boolean)
      _chargenpflicht = value
    End Set
  End Property

  Private _restmengeInit As Boolean
  Public Property RestmengeInit As Boolean
    Get
      Return _restmengeInit
    End Get
    Set(value As Boolean)
      _restmengeInit = value
    End Set
  End Property

  Private _mandant As Mandant

  ''' <summary>
  ''' Resets all values to empty or zero, but the Mandant from an earlier Read stays, so
  ''' Lagerplatzbestand still re-queries the stock afterwards.
  ''' </summary>
  Public Sub Clear()
    Me.Artikelnummer = String.Empty
    Me.AuspraegungsHandle = 0
    Me.Matchcode = String.Empty
    Me.Lagermengeneinheit = String.Empty
    Me.MengeNks = 0
    Me.Charge = String.Empty
    Me.LagerplatzHandle = 0
    Me.Lagerkennung = String.Empty
    Me.EntnahmeMenge = 0
    Me.RestMenge = 0
    Me.VerteilteMenge = 0
    Me.Lagerplatzbestand = 0
    Me.RestmengeInit = False
  End Sub

  ''' <summary>
  ''' Always returns True. When the article is not found, the master fields keep their previous
  ''' values, while EntnahmeMenge and VerteilteMenge are reset to 0 either way.
  ''' </summary>
  Public Function Read(ByVal mandant As Mandant) As Boolean

    Dim cmd As String
    If mandant Is Nothing Then Throw New ArgumentNullException("mandant")

    _mandant = mandant

    Me.EntnahmeMenge = 0
    Me.VerteilteMenge = 0

    cmd = "SELECT Lagermengeneinheit, DezimalstellenLager, Matchcode,  Chargenpflicht, PlatzID " &
          "FROM ELBELORArtikel WITH(Readuncommitted) " &
          "WHERE Mandant = " & mandant.Id & " AND Artikelnummer = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Artikelnummer)
    Using reader As IGenericRecordset = CType(mandant.MainDevice, GenericDevice).GenericConnection.OpenRecordset(cmd, True)
      If Not reader.EOF Then
        Me.Lagermengeneinheit = reader.GetString("Lagermengeneinheit")
        Me.MengeNks = reader.GetInt16("DezimalstellenLager")
        Me.Matchcode = reader.GetString("Matchcode")
        ' Only the stored value 3 marks the article as requiring batches.
        Me.Chargenpflicht = reader.GetInt16("Chargenpflicht") = 3

        ' The default storage place from the article master replaces any place set before.
        Me.LagerplatzHandle = reader.GetInt32("PlatzID")
        Me.Lagerkennung = CType(mandant.MainDevice, GenericDevice).Lookup.GetString("Lagerkennung", "KHKlagerplaetze", " Mandant = " & mandant.Id & " AND PlatzId = " & Me.LagerplatzHandle, String.Empty)
      End If
    End Using

    ' Uses the AuspraegungsHandle already set by the caller, since Read does not load it.
    ReadLagerplatzbestand()
    Return True
  End Function

  ''' <summary>
  ''' Exits without a query while no Mandant is stored.
  ''' </summary>
  Private Sub ReadLagerplatzbestand()
    Dim cmd As String
    If _mandant Is Nothing Then Exit Sub

    ' Sums the stock over all rows for this article, variant, storage place and Mandant.
    cmd = "SELECT SUM(Bestand) AS Bestand " & _
          "FROM ELBELORLagerplatzbestaende WITH(Readuncommitted) " & _
          "WHERE Artikelnummer = " & SqlStrings.ToSqlString(Me.Artikelnummer) & _
          " AND AuspraegungID = " & Me.AuspraegungsHandle & _
          " AND PlatzID = " & Me.LagerplatzHandle & _
          " AND Mandant = " & _mandant.Id

    Using reader As IGenericReader = CType(_mandant.MainDevice, GenericDevice).GenericConnection.ExecuteReader(cmd, GenericReaderBehaviour.SingleRow)
      If reader.Read Then
        Me.Lagerplatzbestand = reader.GetDecimal("Bestand")
      End If
    End Using
  End Sub

End Class
