' Models one pallet feedback row for a production document (document, parent document and position
' IDs), with its article, its quantity in base and stock units, its batch and serial entries, and
' reservation totals for one storage location. bSetArtikel loads article master data from
' ELBELORArtikel, and ReadFromRecordset loads a stored row; both then assign LagerplatzID, whose
' setter reads the location stock and calls RefreshReservierung. Because of that, the article
' number and variant must be set before the location. bSave writes the main row to
' abaPalettenRueckmeldungen by insert or update, then replaces the rows in the batch (Ch) and
' serial (Sn) child tables. The ID for a new row is fetched once in the constructor and used on
' the first save.
Option Explicit On
Option Strict On

Imports Renlarex.OfficeLine.Wawi.Tools

Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.Sage100.Integration.Reservierung.Data

Public Class PalettenRueckmeldung
    ''' <summary>
    ''' Filled with a new GUID string on the first read of CollectionKey and kept afterwards, so the
    ''' key stays the same for the whole lifetime of the instance.
    ''' </summary>
    Private _collectionKey As String

    ''' <summary>
    ''' Defaults to 1, and bSetArtikel sets it to 1 again whenever an article is loaded.
    ''' </summary>
    Public PosType As Integer = 1

    ''' <summary>
    ''' Zero means the row has not been stored yet: bSave then inserts under the pre-fetched ID,
    ''' otherwise it updates. It also keys the child rows and Delete.
    ''' </summary>
    Public lPalettenRueckmeldungID As Integer
    ''' <summary>
    ''' Fetched in the constructor and copied into lPalettenRueckmeldungID only when bSave runs
    ''' while that ID is still 0.
    ''' </summary>
    Private lPalettenRueckmeldungIDTan As Integer
    Public lRueckmeldungID As Integer
    Public sVersandeinheit As String
    Public nBelegJahr As Short
    Public lStID As Integer

    Public sArtikelnummer As String
    Private mlAuspraegungId As Integer

    Public sBezeichnung1 As String
    Public sBezeichnung2 As String

    ''' <summary>
    ''' Kept in step with mcMengeLager by the cMengeBasis and cMengeLager setters. ReadFromRecordset
    ''' writes both fields directly, so loaded values are not rounded or converted again.
    ''' </summary>
    Private mcMengeBasis As Decimal 'MengeBasis
    Public nDezimalstellenBasis As Short
    Private mcMengeLager As Decimal 'MengeLager
    ''' <summary>
    ''' The conversion factor and the two decimal counts below are read by the quantity setters at
    ''' assignment time. Changing them later does not recompute quantities already stored.
    ''' </summary>
    Public cUmrechnungsFaktorLME As Decimal
    Public nDezimalstellenLager As Short
    ''' <summary>
    ''' Only set by bSetArtikel and ReadFromRecordset. It is written unchanged by Insert and Update.
    ''' </summary>
    Private sBasismengeneinheit As String

    Public sLagermengeneinheit As String
    ''' <summary>
    ''' Refreshed by the LagerplatzID setter for the current article, variant and location. It is
    ''' the base figure for cVerfuegbar.
    ''' </summary>
    Public cLagerbestand As Decimal

    Private mlFaBelID As Integer
    Private mlParentFaBelId As Integer, mlFaBelPosId As Integer
    ''' <summary>
    ''' msVariante is cleared when the extended-conversion license option is missing, which also
    ''' leaves mbHatVarianten False.
    ''' </summary>
    Private mbHatVarianten As Boolean, msVariante As String

    ''' <summary>
    ''' Tenant context for every database call here. Its Id is written as the Mandant column and
    ''' used in every WHERE clause.
    ''' </summary>
    Private moMan As Renlarex.OfficeLine.Engine.Mandant

    Private mcolChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection

    Private mcolSerienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection

    Private Const TBL_PALETTEN_RUECK As String = "abaPalettenRueckmeldungen"

    Private _etikettenJobId As Integer

    ''' <summary>
    ''' The three reservation totals are reset to zero and recomputed by RefreshReservierung. They
    ''' are exposed read-only.
    ''' </summary>
    Private _cReserviert As Decimal
    Private _cReserviertAndereProdAuftraege As Decimal
    Private _cReserviertUrsprung As Decimal

    Private _lagerplatzID As Integer

    Public Property EtikettenJobId As Integer
        Get
            Return _etikettenJobId
        End Get
        Set(value As Integer)
            _etikettenJobId = value
        End Set
    End Property

    ''' <summary>
    ''' Generates the key lazily, so an instance that never reads this property never creates a
    ''' GUID.
    ''' </summary>
    Public ReadOnly Property CollectionKey As String
        Get
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = Guid.NewGuid().ToString()
            End If

            Return _collectionKey
        End Get
    End Property

    Public ReadOnly Property lFaBelId As Integer
        Get
            Return mlFaBelID
        End Get
    End Property

    Public ReadOnly Property lParentFaBelId As Integer
        Get
            Return mlParentFaBelId
        End Get
    End Property

    Public ReadOnly Property lFaBelPosId As Integer
        Get
            Return mlFaBelPosId
        End Get
    End Property

    ''' <summary>
    ''' The setter rounds to nDezimalstellenBasis, then derives the stock quantity from the rounded
    ''' value. Decimal Math.Round rounds half to even: with 2 decimals, 1.235 becomes 1.24 and 1.225
    ''' becomes 1.22.
    ''' </summary>
    Public Property cMengeBasis() As Decimal
        Get
            Return mcMengeBasis
        End Get
        Set(ByVal Value As Decimal)
            mcMengeBasis = Math.Round(Value, nDezimalstellenBasis)
            mcMengeLager = ArtikelMengen.Transform(mcMengeBasis _
                                                   , cUmrechnungsFaktorLME _
                                                   , False _
                                                   , nDezimalstellenLager)
        End Set
    End Property

    ''' <summary>
    ''' The setter converts the stock value to the base unit first, then converts that base value
    ''' back to stock units. The stored stock quantity is therefore the round-tripped value, not the
    ''' raw input, so both quantities always match the base rounding.
    ''' </summary>
    Public Property cMengeLager() As Decimal
        Get
            Return mcMengeLager
        End Get
        Set(ByVal Value As Decimal)
            mcMengeBasis = ArtikelMengen.Transform(Value _
                                                   , cUmrechnungsFaktorLME _
                                                   , True _
                                                   , nDezimalstellenBasis)

            mcMengeLager = ArtikelMengen.Transform(mcMengeBasis _
                                                   , cUmrechnungsFaktorLME _
                                                   , False _
                                                   , nDezimalstellenLager)
        End Set
    End Property


    ''' <summary>
    ''' Subtracts only reservations of other production documents, not this document's own
    ''' cReserviert. Example: stock 100 with 30 reserved elsewhere gives 70 available.
    ''' </summary>
    Public ReadOnly Property cVerfuegbar() As Decimal
        Get
            Return (cLagerbestand - cReserviertAndereProdAuftraege)
        End Get
    End Property

    Public ReadOnly Property cReserviert() As Decimal
        Get
            Return _cReserviert
        End Get
    End Property

    Public ReadOnly Property cReserviertAndereProdAuftraege() As Decimal
        Get
            Return _cReserviertAndereProdAuftraege
        End Get
    End Property

    Public ReadOnly Property cReserviertUrsprung() As Decimal
        Get
            Return _cReserviertUrsprung
        End Get
    End Property

    ''' <summary>
    ''' The getter creates an empty collection when none is set, so reads never return Nothing.
    ''' Assigning Nothing makes the next read start a fresh empty collection.
    ''' </summary>
    Public Property SerienNr() As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
        Get
            If IsNothing(mcolSerienNr) Then mcolSerienNr = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection

            Return mcolSerienNr
        End Get
        Set(ByVal Value As SeriennummernEintragCollection)
            mcolSerienNr = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy creation as SerienNr. mSaveChargen iterates this property, so a batch list that
    ''' was never touched saves as zero rows.
    ''' </summary>
    Public Property chargen() As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
        Get
            If IsNothing(mcolChargen) Then mcolChargen = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection

            Return mcolChargen
        End Get
        Set(ByVal Value As ChargenEintragCollection)
            mcolChargen = Value
        End Set
    End Property

    Public ReadOnly Property HatVarianten() As Boolean
        Get
            Return mbHatVarianten
        End Get
    End Property

    Public Property AuspraegungId As Integer
        Get
            Return mlAuspraegungId
        End Get
        Set(value As Integer)
            mlAuspraegungId = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from the current location ID through the tenant context. Nothing is
    ''' cached.
    ''' </summary>
    Public ReadOnly Property Kurzbezeichnung As String
        Get
            Return Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(moMan, _lagerplatzID)
        End Get
    End Property

    ''' <summary>
    ''' Assigning a location reloads cLagerbestand and all reservation totals from the database.
    ''' Those lookups use sArtikelnummer and mlAuspraegungId, so both must already hold the intended
    ''' article.
    ''' </summary>
    Public Property LagerplatzID As Integer
        Get
            Return _lagerplatzID
        End Get
        Set(value As Integer)
            _lagerplatzID = value
            Me.cLagerbestand = Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.GetArtikelLagerplatzBestand(moMan, Me.sArtikelnummer, mlAuspraegungId, _lagerplatzID)
            Me.RefreshReservierung()
        End Set
    End Property

    ''' <summary>
    ''' Stores the tenant and the production document identifiers, which only ReadFromRecordset can
    ''' change later. It also fetches the candidate row ID for abaPalettenRueckmeldungen at once,
    ''' even if the instance is never saved.
    ''' </summary>
    Public Sub New(ByVal oMan As Renlarex.OfficeLine.Engine.Mandant _
                   , ByVal lFaBelId As Integer _
                   , ByVal lParentFaBelId As Integer _
                   , ByVal lFaBelPosId As Integer _
                   , ByVal lEtikettenJobId As Integer)

        Me.moMan = oMan

        mlFaBelID = lFaBelId
        mlParentFaBelId = lParentFaBelId
        mlFaBelPosId = lFaBelPosId
        _etikettenJobId = lEtikettenJobId

        Me.lPalettenRueckmeldungIDTan = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(moMan, PalettenRueckmeldung.TBL_PALETTEN_RUECK, 1)
    End Sub

    ''' <summary>
    ''' Chooses Insert or Update by whether the ID is still 0. After the first save the ID is
    ''' non-zero, so later calls update. Child tables are rewritten only after the main row is
    ''' written. The result is always True, and database errors surface as exceptions.
    ''' </summary>
    Public Function bSave() As Boolean
        If Me.lPalettenRueckmeldungID = 0 Then
            Me.lPalettenRueckmeldungID = Me.lPalettenRueckmeldungIDTan
            Me.Insert()
        Else
            Me.Update()
        End If

        mSaveChargen()
        mSaveSerienNr()

        Return True
    End Function

    ''' <summary>
    ''' Looks up the article by number only. lAuspraegungId is not part of the query and is stored
    ''' as passed. Returns False and leaves all fields unchanged when no article row exists.
    ''' </summary>
    Public Function bSetArtikel(ByVal sArtikel As String, ByVal lAuspraegungId As Integer) As Boolean
        Dim sSQL As String
        Dim rs As IGenericRecordset = Nothing

        Try
            sSQL = " SELECT Artikelnummer, Platzid "
            sSQL += " , ELBELORArtikel.Bezeichnung1, ELBELORArtikel.Bezeichnung2, ELBELORArtikel.Lagermengeneinheit "
            sSQL += " , ELBELORArtikel.Basismengeneinheit "
            sSQL += " , ELBELORArtikel.UmrechnungsFaktorLME, ELBELORArtikel.DezimalstellenBasis "
            sSQL += " , ELBELORArtikel.DezimalstellenLager, ELBELORArtikel.Variante  "
            sSQL += " FROM ELBELORArtikel  WITH (Readuncommitted)"
            sSQL += " WHERE Artikelnummer = " & SqlStrings.ToSqlString(sArtikel)

            rs = moMan.MainDevice.GenericConnection.OpenRecordset(sSQL)

            ' Not (EOF And BOF) is true when the recordset holds at least one row. Only the first
            ' row is read.
            If Not (rs.EOF And rs.BOF) Then
                Me.sArtikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
                ' The variant ID is set before LagerplatzID below, so the stock and reservation
                ' lookups run for the new article and variant.
                Me.mlAuspraegungId = lAuspraegungId

                Me.sBezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
                Me.sBezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))

                Me.sLagermengeneinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
                Me.sBasismengeneinheit = ConversionHelper.ToString(rs("Basismengeneinheit"))
                Me.cUmrechnungsFaktorLME = ConversionHelper.ToDecimal(rs("UmrechnungsFaktorLME"))
                Me.nDezimalstellenBasis = ConversionHelper.ToInt16(rs("DezimalstellenBasis"))
                Me.nDezimalstellenLager = ConversionHelper.ToInt16(rs("DezimalstellenLager"))

                Me.msVariante = ConversionHelper.ToString(rs("Variante"))

                ' The article master's PlatzId becomes the location, which triggers the stock read
                ' and RefreshReservierung. Any location set earlier is replaced.
                Me.LagerplatzID = ConversionHelper.ToInt32(rs("PlatzId"))

                ' Without the extended-conversion license option, variants are ignored even when
                ' the article master defines one.
                If Not Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.ErweiterteKonversionen) Then
                    Me.msVariante = ""
                End If
                Me.mbHatVarianten = Not String.IsNullOrEmpty(Me.msVariante)

                Me.PosType = 1

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Runs on both the found and not-found paths and when an exception is rethrown, so the
            ' recordset is always released.
            DisposeRecordset(rs)
        End Try

    End Function


    ''' <summary>
    ''' Writes all columns, including Mandant and the pre-fetched ID. Quantities go through Str,
    ''' which always uses a period as the decimal separator and adds a leading space for positive
    ''' values: 12.5 becomes " 12.5".
    ''' </summary>
    Private Sub Insert()
        Dim sSQL As String

        sSQL = "INSERT INTO abaPalettenRueckmeldungen"
        sSQL += "("
        sSQL += " Mandant"
        sSQL += ", PalettenRueckmeldungID"
        sSQL += ", FaBelID"
        sSQL += ", ParentFaBelID"
        sSQL += ", FaBelPosId"
        sSQL += ", RueckmeldungID"
        sSQL += ", Versandeinheit"
        sSQL += ", Belegjahr"
        sSQL += ", StID"
        sSQL += ", PlatzId"
        sSQL += ", Artikelnummer"
        sSQL += ", AuspraegungId"
        sSQL += ", MengeLager"
        sSQL += ", MengeBasis"
        sSQL += ", Basismengeneinheit"
        sSQL += ", Lagermengeneinheit"
        sSQL += ", EtikettenJob"
        sSQL += ") VALUES ("
        sSQL += " " & CStr(moMan.Id)
        sSQL += ", " & lPalettenRueckmeldungID
        sSQL += ", " & mlFaBelID
        sSQL += ", " & mlParentFaBelId
        sSQL += ", " & mlFaBelPosId
        sSQL += ", " & lRueckmeldungID
        sSQL += ", " & SqlStrings.ToSqlString(sVersandeinheit)
        sSQL += ", " & CStr(nBelegJahr)
        sSQL += ", " & lStID

        sSQL += ", " & LagerplatzID
        sSQL += ", " & SqlStrings.ToSqlString(sArtikelnummer)
        sSQL += ", " & CStr(mlAuspraegungId)
        sSQL += ", " & Str(cMengeLager)
        sSQL += ", " & Str(cMengeBasis)
        sSQL += ", " & SqlStrings.ToSqlString(sBasismengeneinheit)
        sSQL += ", " & SqlStrings.ToSqlString(sLagermengeneinheit)
        sSQL += ", " & _etikettenJobId

        sSQL += ")"

        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Matches the row by ID and Mandant and rewrites every other column from the current fields.
    ''' The ID and tenant themselves are never changed here.
    ''' </summary>
    Private Sub Update()
        Dim sSQL As String

        sSQL = "UPDATE  abaPalettenRueckmeldungen"
        sSQL += " SET "
        sSQL += " RueckmeldungID = " & lRueckmeldungID
        sSQL += ", FaBelID = " & mlFaBelID
        sSQL += ", ParentFaBelID = " & mlParentFaBelId
        sSQL += ", FaBelPosId = " & mlFaBelPosId
        sSQL += ", Versandeinheit = " & SqlStrings.ToSqlString(sVersandeinheit)
        sSQL += ", Belegjahr = " & CStr(nBelegJahr)
        sSQL += ", StID = " & lStID

        sSQL += ", PlatzId = " & LagerplatzID
        sSQL += ", Artikelnummer = " & SqlStrings.ToSqlString(sArtikelnummer)
        sSQL += ", AuspraegungId = " & ConversionHelper.ToInt32(mlAuspraegungId)
        sSQL += ", MengeLager = " & Str(cMengeLager)
        sSQL += ", MengeBasis = " & Str(cMengeBasis)
        sSQL += ", Basismengeneinheit = " & SqlStrings.ToSqlString(sBasismengeneinheit)
        sSQL += ", Lagermengeneinheit = " & SqlStrings.ToSqlString(sLagermengeneinheit)
        sSQL += ", EtikettenJob = " & _etikettenJobId
        sSQL += " WHERE PalettenRueckmeldungID = " & lPalettenRueckmeldungID
        sSQL += " AND Mandant = " & CStr(moMan.Id)

        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Deletes all stored batch rows for this ID, then inserts one row per entry, so the table ends
    ''' up mirroring the collection. An empty collection removes every batch row.
    ''' </summary>
    Private Sub mSaveChargen()
        Dim sSQL As String
        Dim c As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag

        ' The delete has to run before the inserts. Without it, rows from earlier saves would stay
        ' next to the new ones.
        sSQL = "Delete from abaPalettenRueckmeldungenCh WHERE Mandant = " & CStr(moMan.Id) & " AND PalettenRueckmeldungID =" & Me.lPalettenRueckmeldungID

        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)

        For Each c In Me.chargen
            sSQL = "INSERT INTO abaPalettenRueckmeldungenCh"
            sSQL += " (Mandant"
            sSQL += ", PalettenRueckmeldungID"
            sSQL += ", Charge"
            sSQL += ", Menge"
            sSQL += ") VALUES ("

            sSQL += " " & CStr(moMan.Id)
            sSQL += ", " & Me.lPalettenRueckmeldungID
            sSQL += ", " & SqlStrings.ToSqlString(c.Charge)
            sSQL += ", " & Str(c.Menge)

            sSQL += ")"

            moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
        Next

    End Sub

    ''' <summary>
    ''' Same delete-then-insert replacement as mSaveChargen, storing only the serial number text of
    ''' each entry.
    ''' </summary>
    Private Sub mSaveSerienNr()
        Dim sSQL As String
        Dim sn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag

        sSQL = "Delete from abaPalettenRueckmeldungenSn WHERE Mandant = " & CStr(moMan.Id) & " AND PalettenRueckmeldungID =" & Me.lPalettenRueckmeldungID

        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)

        For Each sn In Me.SerienNr
            sSQL = "INSERT INTO abaPalettenRueckmeldungenSn"
            sSQL += " (Mandant"
            sSQL += ", PalettenRueckmeldungID"
            sSQL += ", Seriennummer"
            sSQL += ") VALUES ("

            sSQL += " " & CStr(moMan.Id)
            sSQL += ", " & Me.lPalettenRueckmeldungID
            sSQL += ", " & SqlStrings.ToSqlString(ConversionHelper.ToString(sn.Seriennummer))

            sSQL += ")"

            moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
        Next
    End Sub

    ''' <summary>
    ''' Resets all three totals to zero before querying, so an empty result list leaves its total at
    ''' 0. If a later query throws, totals computed before it keep their values.
    ''' </summary>
    Public Sub RefreshReservierung()
        Me._cReserviert = 0
        Me._cReserviertAndereProdAuftraege = 0
        Me._cReserviertUrsprung = 0

        Try
            ' Reservations for this article, variant and location taken from the AndereFa query,
            ' which receives this instance's lFaBelId.
            Dim reservierungsListeForMenge = ReservierungData.GetVersandeinheitReservierungenForFertigungAndereFa(Me.moMan, Me.sArtikelnummer, Me.AuspraegungId, Nothing, Me.LagerplatzID, lFaBelId)

            If reservierungsListeForMenge.Any Then
                ' One entry per distinct document ID, with a null BelId mapped to 0.
                Dim beginnenderBelIds = reservierungsListeForMenge.
                                            Select(Function(r) r.BelId.GetValueOrDefault()).
                                            Distinct().ToList()

                ' For each document, looks up IstBeendet in ELBELORPpsFaBelege and drops that
                ' document's reservations when it is finished. Removal changes the reservation
                ' list, not the ID list being iterated. Example: 10 reserved by a finished
                ' document and 20 by an open one gives 20.
                beginnenderBelIds.ForEach(Sub(beleg)
                                              Dim ppsIstBeendet As Boolean = Me.moMan.MainDevice.GenericConnection.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", $"Mandant={Me.moMan.Id} AND BelID={beleg}")
                                              If ppsIstBeendet Then reservierungsListeForMenge.RemoveAll(Function(r) r.BelId.GetValueOrDefault = beleg)
                                          End Sub)

                ' Null MengeLager values count as 0 in the sum.
                Me._cReserviertAndereProdAuftraege = reservierungsListeForMenge.Sum(Function(r) r.MengeLager.GetValueOrDefault)
            End If

            ' Reservations of this production document at the current location, using the
            ' MitBestand query. Their stock-unit sum becomes cReserviert.
            Dim reservierungsListeReserviertForFaMitBestand = ReservierungData.GetVersandeinheitReservierungenForFertigungMitBestand(Me.moMan, Me.lFaBelId, Me.sArtikelnummer, Me.AuspraegungId, Nothing, Me.LagerplatzID)

            If reservierungsListeReserviertForFaMitBestand.Any Then
                Me._cReserviert = reservierungsListeReserviertForFaMitBestand.Sum(Function(r) r.MengeLager.GetValueOrDefault)
            End If

            ' Same document, article and variant but with no location argument. This total becomes
            ' cReserviertUrsprung.
            Dim reservierungsListeUrsprungForFa = ReservierungData.GetVersandeinheitReservierungenForFertigung(Me.moMan, Me.lFaBelId, Me.sArtikelnummer, Me.AuspraegungId, Nothing)

            If reservierungsListeUrsprungForFa.Any Then
                Me._cReserviertUrsprung = reservierungsListeUrsprungForFa.Sum(Function(r) r.MengeLager.GetValueOrDefault)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub RefreshReservierungOld()
        Me._cReserviert = 0
        Me._cReserviertAndereProdAuftraege = 0
        Me._cReserviertUrsprung = 0

        Dim sSQL As New System.Text.StringBuilder

        sSQL.Append("SELECT SUM(abaPalettenPos.MengeBasis) AS MengeReserviertAndereFA")
        sSQL.Append(", (SELECT SUM(abaPalettenRueckmeldungenSource.Menge)")
        sSQL.Append("   FROM abaPalettenRueckmeldungenSource WITH (ReadUnCommitted)")
        sSQL.Append("   WHERE abaPalettenRueckmeldungenSource.FaBelID = @FaBelID")
        sSQL.Append("    AND abaPalettenRueckmeldungenSource.Mandant = @Mandant")
        sSQL.Append("    AND abaPalettenRueckmeldungenSource.Artikelnummer = @Artikelnummer")
        sSQL.Append("    AND ISNULL(abaPalettenRueckmeldungenSource.IstGeloescht, 0) = 0")
        sSQL.Append(" ) AS MengeReserviertUrsprung")
        sSQL.Append(", (SELECT SUM(abaPalettenPos.MengeBasis)")
        sSQL.Append("   FROM abaPalettenRueckmeldungenSource WITH (ReadUnCommitted)")
        sSQL.Append("    INNER JOIN abaPaletten  WITH (ReadUnCommitted)")
        sSQL.Append("     ON abaPalettenRueckmeldungenSource.Mandant = abaPaletten.Mandant")
        sSQL.Append("     AND abaPalettenRueckmeldungenSource.Versandeinheit = abaPaletten.Versandeinheit")
        sSQL.Append("     AND abaPalettenRueckmeldungenSource.Belegjahr = abaPaletten.Belegjahr")
        sSQL.Append("    INNER JOIN abaPalettenPos WITH (ReadUnCommitted)")
        sSQL.Append("     ON abaPaletten.Mandant = abaPalettenPos.Mandant")
        sSQL.Append("     AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit")
        sSQL.Append("     AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr")
        sSQL.Append("   WHERE abaPalettenRueckmeldungenSource.FaBelID = @FaBelID")
        sSQL.Append("    AND abaPalettenRueckmeldungenSource.Mandant = @Mandant")
        sSQL.Append("    AND abaPaletten.LagerplatzID = @LagerplatzID")
        sSQL.Append("    AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sSQL.Append("    AND abaPaletten.IstInBestand = -1")
        sSQL.Append("    AND ISNULL(abaPalettenRueckmeldungenSource.IstGeloescht, 0) = 0")
        sSQL.Append(" ) AS MengeReserviert")
        sSQL.Append(" FROM abaPalettenRueckmeldungenSource WITH (ReadUnCommitted)")
        sSQL.Append("  INNER JOIN abaPaletten  WITH (ReadUnCommitted)")
        sSQL.Append("   ON abaPalettenRueckmeldungenSource.Mandant = abaPaletten.Mandant")
        sSQL.Append("   AND abaPalettenRueckmeldungenSource.Versandeinheit = abaPaletten.Versandeinheit")
        sSQL.Append("   AND abaPalettenRueckmeldungenSource.Belegjahr = abaPaletten.Belegjahr")
        sSQL.Append("  INNER JOIN ELBELORPpsFaBelege WITH (ReadUnCommitted)")
        sSQL.Append("   ON ELBELORPpsFaBelege.Mandant = abaPalettenRueckmeldungenSource.Mandant")
        sSQL.Append("   AND ELBELORPpsFaBelege.BelID = abaPalettenRueckmeldungenSource.FaBelID")
        sSQL.Append("  INNER JOIN abaPalettenPos WITH (ReadUnCommitted)")
        sSQL.Append("   ON abaPaletten.Mandant = abaPalettenPos.Mandant")
        sSQL.Append("   AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit")
        sSQL.Append("   AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr")
        sSQL.Append(" WHERE abaPalettenRueckmeldungenSource.FaBelID <> @FaBelID")
        sSQL.Append("  AND abaPalettenRueckmeldungenSource.Mandant = @Mandant")
        sSQL.Append("  AND abaPaletten.LagerplatzID = @LagerplatzID")
        sSQL.Append("  AND abaPalettenPos.Artikelnummer = @Artikelnummer")
        sSQL.Append("  AND ISNULL(abaPalettenRueckmeldungenSource.IstGeloescht, 0) = 0")
        sSQL.Append("  AND abaPaletten.IstInBestand = -1")
        sSQL.Append("  AND ELBELORPpsFaBelege.IstBeendet = 0")

        Dim cmd As IGenericCommand = moMan.MainDevice.GenericConnection.CreateSqlStringCommand(sSQL.ToString)

        cmd.AppendInParameter("Mandant", GetType(Short), moMan.Id)
        cmd.AppendInParameter("FaBelID", GetType(Integer), lFaBelId)
        cmd.AppendInParameter("Artikelnummer", GetType(String), sArtikelnummer)
        cmd.AppendInParameter("LagerplatzID", GetType(Integer), LagerplatzID)

        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                Do While reader.Read()
                    Me._cReserviertAndereProdAuftraege = reader.GetDecimal("MengeReserviertAndereFA")
                    Me._cReserviert = reader.GetDecimal("MengeReserviert")
                    Me._cReserviertUrsprung = reader.GetDecimal("MengeReserviertUrsprung")
                Loop
            End Using
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the batch and serial child rows first, then the main row, all filtered by tenant and
    ''' ID. The in-memory collections and ID are left as they are.
    ''' </summary>
    Public Sub Delete()
        Dim sSQL As String

        sSQL = " DELETE FROM abaPalettenRueckmeldungenCh"
        sSQL += " WHERE Mandant = " & CStr(moMan.Id)
        sSQL += " AND PalettenRueckmeldungID = " & lPalettenRueckmeldungID
        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)

        sSQL = " DELETE FROM abaPalettenRueckmeldungenSn"
        sSQL += " WHERE Mandant = " & CStr(moMan.Id)
        sSQL += " AND PalettenRueckmeldungID = " & lPalettenRueckmeldungID
        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)

        sSQL = " DELETE FROM abaPalettenRueckmeldungen"
        sSQL += " WHERE Mandant = " & CStr(moMan.Id)
        sSQL += " AND PalettenRueckmeldungID = " & lPalettenRueckmeldungID
        moMan.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Expects a recordset row with every column named below. Quantities are written to the private
    ''' fields, so they skip the rounding and conversion in the property setters. Article texts,
    ''' conversion factor, decimal counts and variant flag are not loaded here, and neither are the
    ''' batch and serial collections.
    ''' </summary>
    Public Sub ReadFromRecordset(ByVal rs As IGenericRecordset)
        Me.lPalettenRueckmeldungID = ConversionHelper.ToInt32(rs("PalettenRueckmeldungID"))
        Me.mlFaBelID = ConversionHelper.ToInt32(rs("FaBelId"))
        Me.mlParentFaBelId = ConversionHelper.ToInt32(rs("ParentFaBelId"))
        Me.mlFaBelPosId = ConversionHelper.ToInt32(rs("FaBelPosId"))
        Me.lRueckmeldungID = ConversionHelper.ToInt32(rs("RueckmeldungID"))
        Me.sVersandeinheit = ConversionHelper.ToString(rs("Versandeinheit"))
        Me.nBelegJahr = ConversionHelper.ToInt16(rs("Belegjahr"))
        Me.lStID = ConversionHelper.ToInt32(rs("StID"))
        Me.sArtikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
        Me.mlAuspraegungId = ConversionHelper.ToInt32(rs("AuspraegungId"))
        Me.sBasismengeneinheit = ConversionHelper.ToString(rs("Basismengeneinheit"))
        Me.sLagermengeneinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
        Me.mcMengeLager = ConversionHelper.ToDecimal(rs("MengeLager"))
        Me.mcMengeBasis = ConversionHelper.ToDecimal(rs("MengeBasis"))
        ' Assigned after the article and variant fields so the setter's stock and reservation
        ' reload uses the loaded values. This runs database queries on every read of a record.
        Me.LagerplatzID = ConversionHelper.ToInt32(rs("PlatzId"))
        _etikettenJobId = rs.GetInt32("EtikettenJob")
    End Sub
End Class
