' Prepares, resets and clears MDE inventory count lists for one Mandant and one ZaehllisteID by
' building SQL and running it on the Mandant's main device connection. The usual opening path is
' PrepareInventurEroeffnung. It first writes the inventory method and pallet flag to the
' KHKIVBelege header. It then fills abaMdeIVLagerplaetze, either from the storage bounds given to
' InitLagerOrte or from the list's positions, and derives the header Standort from those rows.
' Last, it trims positions according to the inventory type. ResetMdeInventur,
' InventurVerarbeitenReset and ClearLagerplaetzeAfterInventur undo counting, booking or place
' assignment, while the shared methods test or add a single storage place. Only
' ClearLagerplaetzeAfterInventur records failures in Errors; the other methods let database
' exceptions propagate.
Imports System.Text
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Shared.Mde
Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.abaTools

''' <summary>
''' An instance is bound to the Mandant and ZaehllisteID given at construction, and every instance
''' statement filters on both, so one object never touches another count list except through the
''' orphan-cleanup methods.
''' </summary>
Public Class InventurHelper

#Region " Private Fields "

    Private _man As Mandant
    ''' <summary>
    ''' Selects the trimming branch in PrepareInventurEroeffnung and gates InventurVerarbeitenReset,
    ''' which only acts for the permanent type.
    ''' </summary>
    Private _inventurTyp As MdeEnum.aoMdeInventurTyp
    Private _zaehllisteID As Integer
    Private _deleteInvLP As Boolean
    ''' <summary>
    ''' Value threshold for deleteArtikelWert; zero switches that step off entirely.
    ''' </summary>
    Private _warenWert As Decimal
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' The four bound fields stay Nothing until InitLagerOrte sets them; Nothing or empty means
    ''' that side of the range is open.
    ''' </summary>
    Private _lagerKennungVon As String
    Private _lagerKennungBis As String
    Private _lagerPlatzVon As String
    Private _lagerPlatzBis As String
    ''' <summary>
    ''' Persisted by setInventurType as -1 for True and 0 for False in USER_OhneNVEBehandlung.
    ''' </summary>
    Private _ohnePaletten As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Takes method and pallet flag from the caller without reading the database;
    ''' PrepareInventurEroeffnung later writes these values into the KHKIVBelege header.
    ''' </summary>
    Public Sub New(man As Mandant, zaehllisteID As Integer, inventurTyp As MdeEnum.aoMdeInventurTyp, ohnePaletten As Boolean)
        _man = man
        _zaehllisteID = zaehllisteID
        _inventurTyp = inventurTyp
        _ohnePaletten = ohnePaletten
    End Sub

    ''' <summary>
    ''' Restores method and pallet flag from the header row that an earlier setInventurType wrote,
    ''' so an object built this way matches the stored opening.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal zaehllisteID As Integer)
        _man = man
        _zaehllisteID = zaehllisteID

        Dim filter As String = String.Format("Mandant = {0} AND ZaehllisteID = {1}", _man.Id, zaehllisteID)
        ' The method is stored as a 16-bit number and cast back to the enum, the reverse of the
        ' Int16 cast in setInventurType; the ReadUnCommitted hint lets the lookup see rows not yet
        ' committed by another session.
        _inventurTyp = CType(_man.MainDevice.GenericConnection.Lookup.GetInt16("USER_MDEInventurmethode", "KHKIVBelege WITH (ReadUnCommitted)", filter), MdeEnum.aoMdeInventurTyp)
        _ohnePaletten = _man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_OhneNVEBehandlung", "KHKIVBelege WITH (ReadUnCommitted)", filter)
    End Sub

#End Region

#Region " Public Properties "

    Public Property DeleteInventorizierteLP As Boolean
        Get
            Return _deleteInvLP
        End Get
        Set(Value As Boolean)
            _deleteInvLP = Value
        End Set
    End Property

    ''' <summary>
    ''' Set before PrepareInventurEroeffnung for article-type lists; articles whose valued stock
    ''' falls below this amount lose their positions.
    ''' </summary>
    Public Property WarenWert As Decimal
        Get
            Return _warenWert
        End Get
        Set(Value As Decimal)
            _warenWert = Value
        End Set
    End Property

    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            ' Created lazily on first access, so reading Errors never returns Nothing.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Public ReadOnly Property InventurTyp As MdeEnum.aoMdeInventurTyp
        Get
            Return _inventurTyp
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Sub DeleteWert(wert As Decimal)

    End Sub

    ''' <summary>
    ''' Removes every place assignment of this count list, which makes IsLagerPlatzInInventur return
    ''' False for those places again.
    ''' </summary>
    Public Sub ClearLagerplaetzeAfterInventur()
        Dim sqlBuilder As New StringBuilder
        sqlBuilder.Append("DELETE FROM abaMdeIVLagerplaetze")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        Try
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
        Catch ex As Exception
            ' Failures are logged into Errors instead of being rethrown, so callers must inspect
            ' Errors to detect them.
            belnetor.OfficeLine.Integration.BasicFunctions.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Setzt die MDE Inventurmethode in KHKIVBelege
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setInventurType()
        ' Besides method and pallet flag, this also stamps Erfassungsdatum and Buchungsdatum with
        ' the database server's current time.
        Dim sqlBuilder As New Text.StringBuilder
        sqlBuilder.Append(" UPDATE KHKIVBelege")
        sqlBuilder.AppendFormat(" SET USER_MDEInventurmethode = {0}", CType(_inventurTyp, Int16))
        ' Uses the -1/0 flag convention also seen in IstVerbucht != -1 and IstInventur = -1
        ' elsewhere in this class.
        sqlBuilder.AppendFormat(", USER_OhneNVEBehandlung = {0}", IIf(_ohnePaletten, -1, 0))
        sqlBuilder.Append(", Erfassungsdatum = GetDate()")
        sqlBuilder.Append(", Buchungsdatum = GetDate()")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Updated Standort in IVBelege
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub updateInventurStandort()
        ' Reads abaMdeIVLagerplaetze, so it only gives a result after copyLagerPlaetze has filled
        ' the place rows for this list.
        Dim lagerorteDic As List(Of String) = New List(Of String)

        Dim sqlBuilder As New Text.StringBuilder
        ' Walks from each assigned place to its storage location (Lagerkennung) to collect that
        ' location's Standort.
        sqlBuilder.Append("select distinct lo.USER_Standort as Standort from ELBELORLagerorte lo with (readuncommitted)")
        sqlBuilder.Append(" inner join ELBELORLagerplaetze l with (readuncommitted) on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung")
        sqlBuilder.Append(" inner join abaMdeIVLagerplaetze ml with (readuncommitted) on ml.Mandant = l.Mandant and ml.PlatzID = l.PlatzID")
        sqlBuilder.Append(" where ml.Mandant = @Mandant and ml.ZaehllisteID = @ZaehllisteID")

        Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlBuilder.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                While reader.Read
                    Dim value As String = ConversionHelper.ToString(reader.GetValue("Standort"))
                    If Not lagerorteDic.Contains(value) Then lagerorteDic.Add(value)
                End While
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        ' With no assigned places, nothing is written and the header keeps its previous Standort.
        If Not lagerorteDic.Any Then Return
        ' A Standort is written only when all places share one; for example, places under Standort
        ' A and B leave USER_Standort unchanged.
        If lagerorteDic.Count > 1 Then Return

        Dim sqlIv As New Text.StringBuilder
        sqlIv.Append(" UPDATE KHKIVBelege")
        sqlIv.AppendFormat(" SET USER_Standort = {0}", SqlStrings.ToSqlString(lagerorteDic.FirstOrDefault))
        sqlIv.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlIv.ToString())
    End Sub

    ''' <summary>
    ''' Kopiert alle Lagerplätze in die Inventur
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub copyLagerPlaetze()

        ' Orphaned place rows of deleted lists are purged before new rows are inserted.
        ClearNotExistingLagerplaetze()
        ' Only a Lagerkennung bound selects the master-data copy. Place bounds alone, such as
        ' InitLagerOrte("", "", "A", "B"), fall through to copying places from the list's
        ' positions and are ignored there.
        If Not String.IsNullOrEmpty(_lagerKennungVon) Or Not String.IsNullOrEmpty(_lagerKennungBis) Then
            copyAllLagerplaetze()
        Else
            copyInventurLagerPlaetze()
        End If
    End Sub

    ''' <summary>
    ''' Has no Mandant filter, so it deletes place rows of every Mandant whose header no longer
    ''' exists in KHKIVBelege.
    ''' </summary>
    Public Sub ClearNotExistingLagerplaetze()

        Dim sqlBuilder As New Text.StringBuilder
        sqlBuilder.Append("DELETE FROM abaMdeIVLagerplaetze")
        sqlBuilder.Append(" WHERE NOT EXISTS(")
        sqlBuilder.Append(" SELECT 1 FROM KHKIVBelege WHERE KHKIVBelege.Mandant = abaMdeIVLagerplaetze.Mandant AND KHKIVBelege.ZaehllisteID = abaMdeIVLagerplaetze.ZaehllisteID")
        sqlBuilder.Append(" )")

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Finds count lists of this Mandant that still have rows in any of the three pallet tables but
    ''' no KHKIVBelege header, and has the pallet provider delete their pallet data.
    ''' </summary>
    Public Sub ClearNotExistingPaletten()

        Dim dataProvider As IPalettenDataProvider = Nothing

        Try
            ' A failure to create the provider is swallowed and treated like a missing provider.
            dataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
        Catch ex As Exception
        End Try

        ' Without a provider, the method returns silently and no pallet data is touched.
        If dataProvider Is Nothing Then Return

        Try
            Dim sqlBuilder As New Text.StringBuilder
            'abaIVPaletten
            sqlBuilder.Append(" SELECT DISTINCT ZaehllisteID FROM abaIVPaletten ip")
            sqlBuilder.Append(" WHERE ip.Mandant = @Mandant")
            sqlBuilder.Append(" AND NOT EXISTS ( SELECT 1 FROM KHKIVBelege WHERE KHKIVBelege.Mandant = ip.Mandant AND KHKIVBelege.ZaehllisteID = ip.ZaehllisteID )")
            ' abaIVPalettenPos
            sqlBuilder.Append(" UNION ")
            sqlBuilder.Append(" SELECT DISTINCT ZaehllisteID FROM abaIVPalettenPos ip")
            sqlBuilder.Append(" WHERE ip.Mandant = @Mandant")
            sqlBuilder.Append(" AND NOT EXISTS ( SELECT 1 FROM KHKIVBelege WHERE KHKIVBelege.Mandant = ip.Mandant AND KHKIVBelege.ZaehllisteID = ip.ZaehllisteID )")
            ' abaIVPalettenLadungstraeger
            sqlBuilder.Append(" UNION ")
            sqlBuilder.Append(" SELECT DISTINCT ZaehllisteID FROM abaIVPalettenLadungstraeger ip")
            sqlBuilder.Append(" WHERE ip.Mandant = @Mandant")
            sqlBuilder.Append(" AND NOT EXISTS ( SELECT 1 FROM KHKIVBelege WHERE KHKIVBelege.Mandant = ip.Mandant AND KHKIVBelege.ZaehllisteID = ip.ZaehllisteID )")
            Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlBuilder.ToString)
            cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)

            Using reader As IGenericReader = cmd.ExecuteReader
                While reader.Read
                    Dim zaehllisteID As Integer = reader.GetInt32("ZaehllisteID")
                    dataProvider.DeleteInventurPaletten(_man, zaehllisteID)
                End While
            End Using

            dataProvider = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Ending a permanent inventory here only releases the place assignments; positions and the
    ''' header are left as they are.
    ''' </summary>
    Public Sub PermanenteInventurBeenden()
        ClearLagerplaetzeAfterInventur()
    End Sub

    ''' <summary>
    ''' Clears the counted positions into history and reopens the list; any other inventory type
    ''' returns without changes.
    ''' </summary>
    Public Sub InventurVerarbeitenReset()

        ' Nur für permanente Inventur
        If _inventurTyp <> MdeEnum.aoMdeInventurTyp.MdeInventurTypPermanent Then Return

        ' Must run before IstVerbucht is reset, because PositionenToHistorie both archives and
        ' deletes the current positions.
        PositionenToHistorie()

        Dim sqlBuilder As New Text.StringBuilder
        ' With IstVerbucht 0 the list again counts as active in IsLagerPlatzInInventur, which
        ' skips only lists at -1.
        sqlBuilder.Append("UPDATE KHKIVBelege SET IstVerbucht = 0 ")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Passing 0 as ZaehllisteID drops the list filter, so the place is checked against every
    ''' active list of the Mandant.
    ''' </summary>
    Public Shared Function IsLagerPlatzInInventur(ByVal man As Mandant, ByVal platzId As Integer) As Boolean
        Return IsLagerPlatzInInventur(man, 0, platzId)
    End Function

    ''' <summary>
    ''' Returns True when the place is assigned to any count list whose header is not booked
    ''' (IstVerbucht other than -1). A ZaehllisteID of zero or less means any list.
    ''' </summary>
    Public Shared Function IsLagerPlatzInInventur(ByVal man As Mandant, ByVal zaehllisteId As Integer, ByVal platzId As Integer) As Boolean

        Dim sqlBuilder As New Text.StringBuilder
        sqlBuilder.Append("select 1 from khkivbelege with (readuncommitted) ")
        sqlBuilder.Append(" inner join abaMdeIVLagerplaetze with (readuncommitted)")
        sqlBuilder.Append(" ON khkivbelege.Mandant = abaMdeIVLagerplaetze.Mandant ")
        sqlBuilder.Append(" and khkivbelege.ZaehllisteID = abaMdeIVLagerplaetze.ZaehllisteID ")
        sqlBuilder.AppendFormat(" WHERE abaMdeIVLagerplaetze.PlatzID = {0}", platzId)
        sqlBuilder.AppendFormat(" AND abaMdeIVLagerplaetze.Mandant = {0}", man.Id)
        If zaehllisteId > 0 Then sqlBuilder.AppendFormat(" AND abaMdeIVLagerplaetze.ZaehllisteID = {0}", zaehllisteId)
        sqlBuilder.Append(" AND khkivbelege.istVerbucht != -1")

        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlBuilder.ToString())
            ' Returning inside the Using block still disposes the reader.
            If reader.Read Then Return True
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Adds the place to the list only if the list has at least one position on that place. GROUP
    ''' BY folds several positions on the same place into one row, and no check for an existing row
    ''' is made here.
    ''' </summary>
    Public Shared Sub InsertInventurLagerplatz(ByVal man As Mandant, ByVal zaehllisteId As Integer, ByVal platzId As Integer)
        Dim sqlBuilder As New StringBuilder

        sqlBuilder.Length = 0

        sqlBuilder.Append("INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste)")
        sqlBuilder.Append(" SELECT KHKIVBelege.Mandant, KHKIVBelegePositionen.ZaehllisteID, KHKIVBelege.Jahr, KHKIVBelegePositionen.PlatzID ")
        sqlBuilder.Append(" , KHKIVBelege.Zaehlliste ")
        sqlBuilder.Append(" FROM KHKIVBelegePositionen INNER JOIN KHKIVBelege ON ")
        sqlBuilder.Append(" KHKIVBelegePositionen.Mandant = KHKIVBelege.Mandant AND KHKIVBelegePositionen.ZaehllisteID = KHKIVBelege.ZaehllisteID ")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelegePositionen.Mandant = {0} AND KHKIVBelegePositionen.ZaehllisteID = {1}", man.Id, zaehllisteId)
        sqlBuilder.AppendFormat(" AND KHKIVBelegePositionen.PlatzID = {0}", platzId)
        sqlBuilder.Append(" GROUP BY KHKIVBelege.Mandant, KHKIVBelegePositionen.ZaehllisteID, KHKIVBelege.Zaehlliste, KHKIVBelege.Jahr, KHKIVBelegePositionen.PlatzID ")

        man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Assigns every place that appears in the list's positions; for example, five positions spread
    ''' over two places insert two rows.
    ''' </summary>
    Private Sub copyInventurLagerPlaetze()

        Dim sqlBuilder As New Text.StringBuilder

        sqlBuilder.Length = 0

        sqlBuilder.Append("INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste)")
        sqlBuilder.Append(" SELECT KHKIVBelege.Mandant, KHKIVBelegePositionen.ZaehllisteID, KHKIVBelege.Jahr, KHKIVBelegePositionen.PlatzID ")
        sqlBuilder.Append(" , KHKIVBelege.Zaehlliste ")
        sqlBuilder.Append(" FROM KHKIVBelegePositionen INNER JOIN KHKIVBelege ON ")
        sqlBuilder.Append(" KHKIVBelegePositionen.Mandant = KHKIVBelege.Mandant AND KHKIVBelegePositionen.ZaehllisteID = KHKIVBelege.ZaehllisteID ")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelegePositionen.Mandant = {0} AND KHKIVBelegePositionen.ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        sqlBuilder.Append(" GROUP BY KHKIVBelege.Mandant, KHKIVBelegePositionen.ZaehllisteID, KHKIVBelege.Zaehlliste, KHKIVBelege.Jahr, KHKIVBelegePositionen.PlatzID ")

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Assigns places from the place master within the bounds set by InitLagerOrte, copying the
    ''' list's Jahr and Zaehlliste into each row.
    ''' </summary>
    Private Sub copyAllLagerplaetze()

        Dim sqlBuilder As New Text.StringBuilder
        Dim jahr As Integer = 0
        Dim zaehlliste As String = ""
        Dim lagerkennung As Integer = 0
        Dim platzid As Integer = 0

        ' Geschäftsjahr aus _ZaehllisteID ermitteln
        sqlBuilder.Append("SELECT Zaehlliste, Jahr FROM KHKIVBelege with (readuncommitted)")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlBuilder.ToString())
            ' If the header row is missing, jahr stays 0 and zaehlliste stays empty, and the
            ' insert below still runs with these values.
            If reader.Read Then
                jahr = reader.GetInt16("Jahr")
                zaehlliste = reader.GetString("Zaehlliste")
            End If
        End Using

        ' The builder is reused after the header query, so its length is reset before the insert
        ' is assembled.
        sqlBuilder.Length = 0
        sqlBuilder.Append("INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste)")
        sqlBuilder.AppendFormat(" SELECT {0}, {1}, {2}, PlatzId, {3} from ELBELORLagerplaetze", _man.Id, _zaehllisteID, jahr, SqlStrings.ToSqlString(zaehlliste))
        sqlBuilder.AppendFormat(" WHERE Mandant = {0}", _man.Id)
        ' Both Lagerkennung bounds are inclusive text comparisons in the database collation.
        If Not String.IsNullOrEmpty(_lagerKennungVon) Then sqlBuilder.AppendFormat(" AND Lagerkennung >= {0} ", SqlStrings.ToSqlString(_lagerKennungVon))
        If Not String.IsNullOrEmpty(_lagerKennungBis) Then sqlBuilder.AppendFormat(" AND Lagerkennung <= {0} ", SqlStrings.ToSqlString(_lagerKennungBis))
        If Not String.IsNullOrEmpty(_lagerPlatzVon) Then
            ' A value containing ";" is turned into a condition by LagerHelper.LagerplatzClause,
            ' with this value as the first argument and an empty second argument; at 337 the roles
            ' are swapped.
            If _lagerPlatzVon.Contains(";") Then
                sqlBuilder.AppendFormat(" AND {0}", LagerHelper.LagerplatzClause(_lagerPlatzVon, ""))
            Else
                ' Kurzbezeichnung is compared as text, so under a typical collation '9' sorts
                ' after '10'.
                sqlBuilder.AppendFormat(" AND Kurzbezeichnung >= {0}", SqlStrings.ToSqlString(_lagerPlatzVon))
            End If
        End If
        If Not String.IsNullOrEmpty(_lagerPlatzBis) Then
            If _lagerPlatzBis.Contains(";") Then
                sqlBuilder.AppendFormat(" AND {0}", LagerHelper.LagerplatzClause("", _lagerPlatzBis))
            Else
                sqlBuilder.AppendFormat(" AND Kurzbezeichnung <= {0}", SqlStrings.ToSqlString(_lagerPlatzBis))
            End If
        End If

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Must be called before PrepareInventurEroeffnung for range-based copying; the values stay in
    ''' effect for later calls until replaced.
    ''' </summary>
    Public Sub InitLagerOrte(lagerkennungVon As String, lagerkennungBis As String, lagerplatzVon As String, lagerplatzBis As String)
        _lagerKennungVon = lagerkennungVon
        _lagerKennungBis = lagerkennungBis
        _lagerPlatzVon = lagerplatzVon
        _lagerPlatzBis = lagerplatzBis
    End Sub

    ''' <summary>
    ''' Runs for the permanent type after places were copied, which matters because the
    ''' position-based copy reads the positions this method deletes.
    ''' </summary>
    Private Sub preparePermanenteInventurEroeffnung()

        Dim sqlBuilder As New Text.StringBuilder
        Dim sqlPlatzIDBuilder As New Text.StringBuilder

        ' zuerst Subselect
        sqlPlatzIDBuilder.AppendFormat("SELECT PlatzId FROM KHKIVBelegePositionen WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        ' inventurgesperrte Lagerplätze werden freigegeben
        sqlBuilder.Append("UPDATE ELBELORLagerplaetze SET IstGesperrtInventur= 0 ")
        sqlBuilder.AppendFormat("WHERE Mandant = {0} ", _man.Id)
        sqlBuilder.AppendFormat(" AND PlatzID IN ({0})", sqlPlatzIDBuilder.ToString)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        sqlBuilder.Append("UPDATE KHKIVBelege")
        ' The list is flagged as printed (-1) and both dates are stamped in the same statement.
        sqlBuilder.Append(" SET IstZaehllisteGedruckt = -1 ")
        sqlBuilder.Append(", Erfassungsdatum = GetDate()")
        sqlBuilder.Append(", Buchungsdatum = GetDate()")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelege.Mandant = {0}", _man.Id)
        sqlBuilder.AppendFormat(" AND KHKIVBelege.ZaehllisteID = {0}", _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        ' Positionen löschen
        sqlBuilder.Length = 0
        sqlBuilder.Append("DELETE FROM KHKIVBelegePositionen ")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelegePositionen.Mandant = {0}", _man.Id)
        sqlBuilder.AppendFormat(" AND KHKIVBelegePositionen.ZaehllisteID = {0}", _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Löscht alle Artikel aus der Positionstabelle der Zählliste, deren Wert
    ''' geringer als der Grenzwert ist
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteArtikelWert()

        ' A threshold of zero skips the whole step, and no article is removed.
        If _warenWert = 0 Then Return
        ' Artikel eliminieren, deren Wert geringer ist als der übergebene Wert
        Dim sqlBuilder As New Text.StringBuilder
        Dim sqlArtikelBuilder As New Text.StringBuilder

        ' Value per article = SUM(Bestand × MittlererEK × UmrechnungsFaktorLME, default 1) ×
        ' Prozentsatz / 100. For example, 10 units × 2.50 × 1 × 100 / 100 = 25, so with WarenWert
        ' 30 the article is removed. A missing Bewertungssatz gives 0 % and value 0.
        sqlBuilder.Append("SELECT lb.Artikelnummer, SUM(lb.Bestand * av.MittlererEK * isnull(a.UmrechnungsFaktorLME, 1)) *  isnull(bs.Prozentsatz,0) / 100 Wert from ELBELORLagerplatzbestaende lb")
        sqlBuilder.Append(" INNER JOIN ELBELORArtikelVarianten av")
        sqlBuilder.Append("    ON lb.Mandant = av.Mandant")
        sqlBuilder.Append("	AND lb.Artikelnummer = av.Artikelnummer")
        sqlBuilder.Append(" INNER JOIN ELBELORArtikel a")
        sqlBuilder.Append("    ON a.Mandant = av.Mandant")
        sqlBuilder.Append("	AND a.Artikelnummer = av.Artikelnummer")
        sqlBuilder.Append(" left join ELBELORBewertungssaetze bs on bs.Mandant =  a.Mandant and bs.Kennung = a.Bewertungssatz ")
        ' Stock is summed over all places of the Mandant, not just the places assigned to this
        ' list.
        sqlBuilder.AppendFormat(" WHERE lb.Mandant = {0}", _man.Id)
        ' Because MittlererEK is in the GROUP BY, each distinct average price of an article forms
        ' its own group; any group under the threshold puts the article on the delete list.
        sqlBuilder.Append(" GROUP BY lb.Artikelnummer,av.MittlererEK,a.UmrechnungsFaktorLME,bs.Prozentsatz ")
        ' Str formats the decimal with a period whatever the current culture, which keeps the SQL
        ' literal parseable.
        sqlBuilder.AppendFormat(" Having(SUM(lb.Bestand * av.MittlererEK * isnull(a.UmrechnungsFaktorLME, 1)) *  isnull(bs.Prozentsatz,0) / 100) < {0}", Str(_warenWert))

        Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlBuilder.ToString())
            Do While reader.Read
                ' Builds a comma-separated list of quoted article numbers for the IN clause below.
                If sqlArtikelBuilder.Length > 0 Then sqlArtikelBuilder.Append(", ")
                sqlArtikelBuilder.AppendFormat("{0}", SqlStrings.ToSqlString(ConversionHelper.ToString(reader("Artikelnummer"))))
            Loop
        End Using

        ' When no article falls below the threshold, the delete is skipped, which also avoids an
        ' empty IN list.
        If sqlArtikelBuilder.Length = 0 Then Return

        sqlBuilder.Length = 0
        sqlBuilder.Append("DELETE FROM KHKIVBelegePositionen ")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelegePositionen.Mandant = {0}", _man.Id)
        sqlBuilder.AppendFormat(" AND KHKIVBelegePositionen.ZaehllisteID = {0}", _zaehllisteID)
        sqlBuilder.AppendFormat(" AND KHKIVBelegePositionen.Artikelnummer IN ({0})", sqlArtikelBuilder.ToString)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Artikel werden eliminiert, deren Lagerplätze inventorisiert worden sind
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteInventorizierteLagerPlaetze()

        ' Used for the remainder deadline inventory: places whose LetztesInventurjahr equals
        ' BasicFunctions.ManJahr are unlocked and their positions removed from this list.
        Dim sqlBuilder As New Text.StringBuilder
        Dim sqlPlatzIDBuilder As New Text.StringBuilder

        ' zuerst Subselect
        sqlPlatzIDBuilder.AppendFormat("SELECT PlatzId FROM KHKIVBelegePositionen WHERE Mandant = {0} AND ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        ' inventurgesperrte Lagerplätze werden freigegeben
        sqlBuilder.Append("UPDATE ELBELORLagerplaetze SET IstGesperrtInventur= 0 ")
        sqlBuilder.AppendFormat("WHERE Mandant = {0} AND LetztesInventurjahr = {1}", _man.Id, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
        sqlBuilder.AppendFormat(" AND PlatzID IN ({0})", sqlPlatzIDBuilder.ToString)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        ' Positionen löschen
        sqlBuilder.Length = 0

        ' The join limits deletion to positions on places marked with the current ManJahr;
        ' positions on other places stay.
        sqlBuilder.Append("DELETE KHKIVBelegePositionen FROM KHKIVBelegePositionen ")
        sqlBuilder.Append(" INNER JOIN ELBELORLagerplaetze  ")
        sqlBuilder.Append(" ON KHKIVBelegePositionen.Mandant = ELBELORLagerplaetze.Mandant ")
        sqlBuilder.Append(" AND KHKIVBelegePositionen.PlatzId = ELBELORLagerplaetze.PlatzID ")
        sqlBuilder.AppendFormat(" WHERE KHKIVBelegePositionen.Mandant = {0}", _man.Id)
        sqlBuilder.AppendFormat(" AND KHKIVBelegePositionen.ZaehllisteID = {0}", _zaehllisteID)
        sqlBuilder.AppendFormat(" AND ELBELORLagerplaetze.LetztesInventurjahr = {0}", belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

    End Sub

    ''' <summary>
    ''' Archives the list's positions, batches and serial numbers into the history tables, then
    ''' deletes the child rows before the positions themselves.
    ''' </summary>
    Private Sub PositionenToHistorie()
        Dim AuftragsbezogenePositionsnummerierung = "select max(position) = position + max(Position)"

        Dim sqlBuilder As New Text.StringBuilder

        ' The inner joins copy only positions with a matching place, article and variant text row,
        ' while the delete at 519 removes all positions of the list.
        sqlBuilder.Append(" INSERT INTO dbo.KHKIVBelegePositionenHistorie ")
        sqlBuilder.Append(" (ZaehllisteID,Position,Mandant,Artikelnummer,AuspraegungID ")
        sqlBuilder.Append(" ,Matchcode,Istbestand,Buchbestand,Differenz,Lagermengeneinheit ")
        sqlBuilder.Append(" ,LetzterEK,MittlererEK,KalkulatorischerEK,Artikelgruppe,Hauptartikelgruppe ")
        sqlBuilder.Append(" ,Vaterartikelgruppe,EANNummer,PlatzID,Platzbezeichnung,Lagerkennung ")
        sqlBuilder.Append(" ,Dimension1,Dimension2,Dimension3,Bewertungssatz,BewertungGeaendert ")
        sqlBuilder.Append(" ,Ladenhueter,Chargenpflichtig,Seriennrpflichtig,Sperrstatus,InventurmethodePos ")
        sqlBuilder.Append(" ,Basismengeneinheit,UmrechnungsFaktorLME,Variantenbezeichnung,Entnahmeverfahren,USER_MDEZeit ")
        sqlBuilder.Append(" ,USER_MDEBearbeiter,USER_MDEGeraetName) ")
        sqlBuilder.Append(" Select ibp.ZaehllisteID, ibp.Position, ibp.Mandant, ibp.Artikelnummer, ibp.AuspraegungID ")
        sqlBuilder.Append(" , ibp.Matchcode, ibp.Istbestand, ibp.Buchbestand, ibp.Differenz, ibp.Lagermengeneinheit ")
        sqlBuilder.Append(" , ibp.LetzterEK, ibp.MittlererEK, ibp.KalkulatorischerEK, ibp.Artikelgruppe, ibp.Hauptartikelgruppe ")
        ' Platzbezeichnung and Lagerkennung come from the current place master, not from the
        ' position row.
        sqlBuilder.Append(" , ibp.Vaterartikelgruppe, ibp.EANNummer, ibp.PlatzID, lp.Platzbezeichnung, lp.Lagerkennung  ")
        sqlBuilder.Append(" , ibp.Dimension1, ibp.Dimension2, ibp.Dimension3, ibp.Bewertungssatz, ibp.BewertungGeaendert ")
        sqlBuilder.Append(" , ibp.Ladenhueter, ibp.Chargenpflichtig, ibp.Seriennrpflichtig, ibp.Sperrstatus, ibp.InventurmethodePos ")
        sqlBuilder.Append(" , a.Basismengeneinheit, a.UmrechnungsFaktorLME, av.ArtikelVariantenText, ibp.Entnahmeverfahren, ibp.USER_MDEZeit ")
        sqlBuilder.Append(" , ibp.USER_MDEBearbeiter, ibp.USER_MDEGeraetName ")
        sqlBuilder.Append(" From KHKIVBelegePositionen ibp ")
        sqlBuilder.Append(" inner Join ELBELORLagerPlaetze lp ")
        sqlBuilder.Append("     On ibp.Mandant = lp.Mandant ")
        sqlBuilder.Append(" 	And ibp.PlatzID = lp.PlatzId ")
        sqlBuilder.Append(" inner Join ELBELORArtikel a ")
        sqlBuilder.Append("     On ibp.Mandant = a.Mandant ")
        sqlBuilder.Append(" 	And ibp.Artikelnummer = a.Artikelnummer ")
        sqlBuilder.Append(" inner Join abavwArtikelVariantenTexte av ")
        sqlBuilder.Append("     On a.Mandant = av.Mandant ")
        sqlBuilder.Append(" 	And a.Artikelnummer = av.Artikelnummer ")
        sqlBuilder.Append(" 	And ibp.AuspraegungID = av.AuspraegungID ")
        sqlBuilder.AppendFormat(" WHERE ibp.Mandant = {0} and ibp.ZaehllisteID = {1}", _man.Id, _zaehllisteID)

        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        ' Batch and serial rows are copied without joins, so every child row of the list is
        ' archived.
        sqlBuilder.Append(" insert into dbo.KHKIVBelegePosChargenHistorie (ZaehllisteID, Position, Mandant, Charge, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand, USER_Chargenpreis) ")
        sqlBuilder.Append(" Select ZaehllisteID,Position,Mandant,Charge,BestandsID,IVBestandsID,Gezaehlt,Lagerbestand,USER_Chargenpreis from KHKIVBelegePositionenChargen ")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        sqlBuilder.Append(" insert into dbo.KHKIVBelegePosSerienNrHistorie (ZaehllisteID, Position, Mandant, Seriennummer, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand) ")
        sqlBuilder.Append(" Select ZaehllisteID,Position,Mandant,Seriennummer,BestandsID,IVBestandsID,Gezaehlt,Lagerbestand from KHKIVBelegePositionenSerienNr ")
        sqlBuilder.AppendFormat(" WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        ' Child rows are removed before their parent positions.
        sqlBuilder.AppendFormat(" delete from KHKIVBelegePositionenChargen WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        sqlBuilder.AppendFormat(" delete from KHKIVBelegePositionenSerienNr WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())

        sqlBuilder.Length = 0
        sqlBuilder.AppendFormat(" delete from KHKIVBelegePositionen WHERE Mandant = {0} and ZaehllisteID = {1}", _man.Id, _zaehllisteID)
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlBuilder.ToString())
    End Sub

    ''' <summary>
    ''' Setzt die EditFlags auf -1, der Istbestand auf 0 sowie die Differenz
    ''' auf -100, wenn Buchbestand ungleich 0 und Istbestand = 0 und auf 0, wenn keiner
    ''' von beiden belegt ist
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetInventurEditFlag()

        ' Edit Flags setzen
        Dim b As New System.Text.StringBuilder
        ' Affects only untouched positions (EditFlag 0). Differenz is evaluated from the old
        ' Istbestand in the same UPDATE, so Istbestand 8 with Buchbestand 10 yields (8 − 10) / 10
        ' × 100 = −20 even though Istbestand becomes 0.
        b.Append("UPDATE KHKIVBelegePositionen")
        b.Append(" SET EditFlag = -1")
        b.Append(", Istbestand = 0")
        b.Append(", Differenz = CASE WHEN ISNULL(Istbestand, 0) = 0 AND ISNULL(Buchbestand, 0) = 0 THEN 0")
        b.Append("				   WHEN ISNULL(Istbestand, 0) = 0 AND ISNULL(Buchbestand, 0) <> 0 THEN -100")
        ' A non-zero Istbestand with a zero Buchbestand gives +100 rather than a division by zero.
        b.Append("				   WHEN ISNULL(Istbestand, 0) <> 0 AND ISNULL(Buchbestand, 0) = 0 THEN 100")
        b.Append("				   ELSE (ISNULL(Istbestand, 0) - ISNULL(Buchbestand, 0)) / ISNULL(Buchbestand, 0) * 100")
        b.Append("			  END")
        b.Append(" WHERE Mandant = @Mandant")
        b.Append("  AND ZaehllisteID = @ZaehllisteID")
        b.Append("  AND EditFlag = 0")

        Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Setzt die EditFlags auf 0, der Istbestand auf 0 sowie die Differenz
    ''' auf -100, wenn Buchbestand ungleich 0 und auf 0, wenn keiner
    ''' von beiden belegt ist
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetMdeInventur()

        ' Position updaten
        Dim b As New System.Text.StringBuilder
        ' Unlike SetInventurEditFlag, this updates every position of the list regardless of
        ' EditFlag; for example, Buchbestand 10 gives Differenz −100 and Buchbestand 0 gives 0.
        b.Append("UPDATE KHKIVBelegePositionen")
        b.Append(" SET EditFlag = 0")
        b.Append(", Istbestand = 0")
        b.Append(", Differenz = CASE WHEN ISNULL(Buchbestand, 0) = 0 THEN 0")
        b.Append("				   WHEN ISNULL(Buchbestand, 0) <> 0 THEN -100")
        b.Append("			  END")
        b.Append(" WHERE Mandant = @Mandant")
        b.Append("  AND ZaehllisteID = @ZaehllisteID")

        Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

        ' Chargen updaten
        b = New System.Text.StringBuilder
        b.Append("UPDATE KHKIVBelegePositionenChargen")
        ' Batch and serial counts are zeroed so that recounting starts from nothing.
        b.Append(" SET Gezaehlt = 0")
        b.Append(" WHERE Mandant = @Mandant")
        b.Append("  AND ZaehllisteID = @ZaehllisteID")

        cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

        ' Seriennummern updaten
        b = New System.Text.StringBuilder
        b.Append("UPDATE KHKIVBelegePositionenSerienNr")
        b.Append(" SET Gezaehlt = 0")
        b.Append(" WHERE Mandant = @Mandant")
        b.Append("  AND ZaehllisteID = @ZaehllisteID")

        cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

        ' IV-Paletten löschen
        Dim dataProvider As IPalettenDataProvider = Nothing
        Try
            ' A missing or failing pallet provider is ignored, and the reset continues without
            ' deleting pallet data.
            dataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
        Catch ex As Exception
        End Try
        If dataProvider IsNot Nothing Then
            ' Alte Paletten löschen
            dataProvider.DeleteInventurPaletten(_man, _zaehllisteID)
        End If


        ' MDE Belegpositionen-Referenzen updaten
        b = New System.Text.StringBuilder
        ' Reopens the MDE reference rows that belong to inventory documents addressed to this
        ' list, so their quantities can be processed again.
        b.Append("UPDATE abaMdeBelegePositionenReferenz")
        b.Append(" SET IstVerarbeitet = 0")
        b.Append(", MengeVerarbeitet = 0")
        b.Append(" FROM abaMdeBelegePositionenReferenz")
        ' Joins from reference to position on the five-part key, then to the document and its
        ' type, to select only inventory documents.
        b.Append("  INNER JOIN abaMdeBelegePositionen WITH (ReadUnCommitted)")
        b.Append("   ON abaMdeBelegePositionen.Mandant = abaMdeBelegePositionenReferenz.Mandant")
        b.Append("   AND abaMdeBelegePositionen.MachineID = abaMdeBelegePositionenReferenz.MachineID")
        b.Append("   AND abaMdeBelegePositionen.SessionID = abaMdeBelegePositionenReferenz.SessionID")
        b.Append("   AND abaMdeBelegePositionen.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID")
        b.Append("   AND abaMdeBelegePositionen.MdeBelPosID = abaMdeBelegePositionenReferenz.MdeBelPosID")
        b.Append("  INNER JOIN abaMdeBelege WITH (ReadUnCommitted)")
        b.Append("   ON abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant")
        b.Append("   AND abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID")
        b.Append("   AND abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID")
        b.Append("   AND abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID")
        b.Append("  INNER JOIN abaMdeBelegarten WITH (ReadUnCommitted)")
        b.Append("   ON abaMdeBelegarten.Kennzeichen = abaMdeBelege.MdeBelegkennzeichen")
        b.Append(" WHERE abaMdeBelege.Mandant = @Mandant")
        ' Inventory MDE documents are linked to the list by matching Empfaenger against the
        ' ZaehllisteID.
        b.Append("  AND abaMdeBelege.Empfaenger = @ZaehllisteID")
        ' A NULL IstInventur counts as 0, so documents of types without the flag are left
        ' unchanged.
        b.Append("  AND ISNULL(abaMdeBelegarten.IstInventur, 0) = -1")

        cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

        ' MDE Belege updaten
        b = New System.Text.StringBuilder
        ' After their references are reopened, the inventory documents themselves are marked
        ' unprocessed and unedited.
        b.Append("UPDATE abaMdeBelege")
        b.Append(" SET IstVerarbeitet = 0")
        b.Append(", IstBearbeitet = 0")
        b.Append(" FROM abaMdeBelege")
        b.Append("  INNER JOIN abaMdeBelegarten WITH (ReadUnCommitted)")
        b.Append("   ON abaMdeBelegarten.Kennzeichen = abaMdeBelege.MdeBelegkennzeichen")
        b.Append(" WHERE abaMdeBelege.Mandant = @Mandant")
        b.Append("  AND abaMdeBelege.Empfaenger = @ZaehllisteID")
        b.Append("  AND ISNULL(abaMdeBelegarten.IstInventur, 0) = -1")

        cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(b.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), _zaehllisteID)

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Vorbereitungen zur MDE-Inventur-Eröffnung in WAWI treffen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrepareInventurEroeffnung()

        ' MDE Inventurmethode in KHKIVBelege aktualisieren
        setInventurType()

        ' Lagerplätze kopieren
        copyLagerPlaetze()

        ' Standort Deckblatt aktualisieren
        updateInventurStandort()

        ' Löschen der Artikel aus Positionen, die nach dem Schwellwert der Wareneinsatzwertgrenzen liegen und
        ' Löschen der bereits inventorisierten Artikel
        If _inventurTyp = MdeEnum.aoMdeInventurTyp.MdeInventurTypArtikel Then
            ' Artikelwertgrenze -> Löschen zuviel gezählter Artikel
            deleteArtikelWert()
        ElseIf _inventurTyp = MdeEnum.aoMdeInventurTyp.MdeInventurTypPermanent Then
            ' Permanente Inventur -> löschen der vorhandenen Inventurdaten
            preparePermanenteInventurEroeffnung()
        ElseIf _inventurTyp = MdeEnum.aoMdeInventurTyp.MdeInventurTypStichtags Then
            ' Eröffnung kompletter Stichtag

        ElseIf _inventurTyp = MdeEnum.aoMdeInventurTyp.MdeInventurTypStichtagsRest Then
            '  Eröffnung bereits gezählte LP löschen
            deleteInventorizierteLagerPlaetze()
        End If

    End Sub

#End Region

End Class
