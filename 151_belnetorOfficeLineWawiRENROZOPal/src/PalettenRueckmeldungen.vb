' Keeps a keyed list of pallet feedback records (PalettenRueckmeldung) for one production order
' and turns them into stock postings. Depending on the value in sDokuFertigung, the list is filled
' either from the PPS order positions, following child orders, or from the internal order's bill
' of materials. It is later posted through processRueckmeldungen, either as PPS Rueckmeldung
' objects or as LagerplatzBuchung entries. Split spreads every record over several pallets and
' saves through bSave, which first deletes the records queued in RueckmeldungenDeleted.
' Verarbeiten2 reads saved pallet records of scanned pallets from the database, posts them per
' article, variant, position and bin, and writes the resulting ID back, all in one transaction.
' The constructor must run first, because in internal-order mode it swaps the order ID that every
' later read uses.
Imports System.Text
Imports System.Collections.ObjectModel
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.OfficeLine.Integration
Imports abaEnum = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum

''' <summary>
''' Enumeration follows insertion order as in any KeyedCollection, and Split relies on this by
''' always taking the item at index 0.
''' </summary>
Public Class PalettenRueckmeldungen
    Inherits KeyedCollection(Of String, PalettenRueckmeldung)

    ''' <summary>
    ''' When True, every record created by oAddPalettenRueckmeldung, readInternIFaPositionen,
    ''' mReadIFaPositionenRecursive and mReadFaPositionenRecursive is stamped with sVersandeinheit
    ''' and nBelegJahr when it is created.
    ''' </summary>
    Public gbModeEinzelPalete As Boolean
    ''' <summary>
    ''' Pallet key used for stamping in single-pallet mode. bSave also copies it, together with
    ''' nBelegJahr, into any record whose own Versandeinheit is still empty.
    ''' </summary>
    Public sVersandeinheit As String
    Public nBelegJahr As Short

    ''' <summary>
    ''' Created lazily through RueckmeldungenDeleted. It holds the records removed by Split so that
    ''' bSave can delete them from the database before saving the rest.
    ''' </summary>
    Private _rueckMeldungenDeleted As PalettenRueckmeldungen
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' _fertigMengeLager feeds InitRueckmeldungenFromFA and _fertigMengeBasis feeds
    ''' InitFromInterneFA. Each is the finished quantity that the component quantities are
    ''' multiplied with.
    ''' </summary>
    Private _fertigMengeLager As Decimal
    Private _fertigMengeBasis As Decimal
    ''' <summary>
    ''' Production order ID. In internal-order mode the constructor replaces it with the matching
    ''' IFBelID, so the readers and new records use that ID.
    ''' </summary>
    Private _faBelID As Integer
    ''' <summary>
    ''' When True, sub-assemblies are not reported themselves; the readers expand them into their
    ''' components instead.
    ''' </summary>
    Private _mitUnterbauGruppen As Boolean
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
    ''' <summary>
    ''' Label job handle passed to every record this collection creates.
    ''' </summary>
    Private _etikettenJobId As Integer
    Private Const TBL_PALETTEN_RUECK As String = "abaPalettenRueckmeldungen"

    Public Property EtikettenJobId As Integer
        Get
            Return _etikettenJobId
        End Get
        Set(ByVal value As Integer)
            _etikettenJobId = value

            ' Setting a positive ID fills only records still at 0, and records that already carry
            ' a job ID keep it. Setting 0 or less changes no record. Example: records with 0 and
            ' 7, value 5 → they become 5 and 7.
            For Each rueckmeldung In Me
                If rueckmeldung.EtikettenJobId = 0 AndAlso _etikettenJobId > 0 Then
                    rueckmeldung.EtikettenJobId = _etikettenJobId
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Overridable handler that forwards to BasicFunctions. processIFAMaterialBuchung attaches it
    ''' to the booking's Message.MessageBox event.
    ''' </summary>
    Public Overridable Sub Message_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        BasicFunctions.Message_MessageBox(sender, e)
    End Sub


    Private ReadOnly Property RueckmeldungenDeleted() As PalettenRueckmeldungen
        Get
            ' Built on first access with the same client, order ID, quantities, sub-assembly flag
            ' and label job as this collection.
            If _rueckMeldungenDeleted Is Nothing Then
                _rueckMeldungenDeleted = New PalettenRueckmeldungen(_man, _faBelID, _fertigMengeLager, _fertigMengeBasis, _mitUnterbauGruppen, _etikettenJobId)
            End If

            Return _rueckMeldungenDeleted
        End Get
    End Property

    ''' <summary>
    ''' gibt die Fehlerinfos zurück.
    ''' </summary>
    Public ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created on first use, so callers and the booking methods get a non-null container to
            ' append to.
            If _errors Is Nothing Then
                _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo()
            End If

            Return _errors
        End Get
    End Property

    Public Function oAddPalettenRueckmeldung() As PalettenRueckmeldung


        ' Passes _faBelID both as order and as parent order, with position ID 0.
        Dim oPalettenRueckmeldung As New PalettenRueckmeldung(_man, _faBelID, _faBelID, 0, _etikettenJobId)

        If gbModeEinzelPalete Then
            oPalettenRueckmeldung.sVersandeinheit = sVersandeinheit
            oPalettenRueckmeldung.nBelegJahr = nBelegJahr
        End If

        ' Add goes through GetKeyForItem, so the record's CollectionKey must not already be in the
        ' list.
        Me.Add(oPalettenRueckmeldung)

        Return oPalettenRueckmeldung
    End Function

    Public Sub New(ByVal oMan As Renlarex.OfficeLine.Engine.Mandant, ByVal lFaBelId As Integer, ByVal cMengeLager As Decimal, ByVal cMengeBasis As Decimal, bMitUnterbaugruppen As Boolean, ByVal etikettenJobId As Integer)
        _man = oMan
        _fertigMengeLager = cMengeLager
        _fertigMengeBasis = cMengeBasis
        _faBelID = lFaBelId
        _mitUnterbauGruppen = bMitUnterbaugruppen
        _etikettenJobId = etikettenJobId


        ' Same property lookup as in InitDefault, processRueckmeldungen and processBuchung. The
        ' value selects between the PPS path and the internal-order path.
        Dim sDokuFertigung As String = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203919))
        If sDokuFertigung = abaEnum.VAR_PROD_INTERNE_FA Then
            ' Looks up IFBelID in abaPalettenFertigungsAuftraege for this client and the passed
            ' BelId, and stores it over _faBelID. readInternIFaPositionen then queries by that ID.
            _faBelID = _man.MainDevice.GenericConnection.Lookup.GetInt32("IFBelID", "abaPalettenFertigungsAuftraege",
                                                          String.Format("Mandant = {0} AND BelId = {1}", _man.Id, _faBelID))
        End If


    End Sub
    ''' <summary>
    ''' Übernimmt den JobHandle des Etikettenjobs
    ''' </summary>
    ''' <param name="etikettenJobId">Handle des Etikettenjobs</param>
    Public Sub SetRueckmeldungenEtikettenJobId(ByVal etikettenJobId As Integer)

        ' Unlike the EtikettenJobId setter, this overwrites every record's job ID with the given
        ' value, 0 included, and leaves the collection's own _etikettenJobId unchanged.
        For Each rueckmeldung In Me

            If rueckmeldung.EtikettenJobId = etikettenJobId Then
                Continue For
            End If

            rueckmeldung.EtikettenJobId = etikettenJobId
        Next


    End Sub

    Public Sub InitDefault()
        ' Chooses the reader by the configured value. If the value matches neither constant,
        ' nothing is loaded and the list stays as it is.
        Dim sDokuFertigung As String = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203919))
        If sDokuFertigung = abaEnum.VAR_PROD_BRARARIX Then
            InitRueckmeldungenFromFA()
        ElseIf sDokuFertigung = abaEnum.VAR_PROD_INTERNE_FA Then
            InitFromInterneFA()
        End If
    End Sub

    Public Sub InitRueckmeldungenFromFA()
        ' Starts the PPS recursion at the top order, with the finished quantity in stock units as
        ' the multiplier.
        mReadFaPositionenRecursive(_faBelID, _fertigMengeLager)
    End Sub

    Public Sub InitFromInterneFA()
        ' Starts the internal-order read with the finished quantity in base units as the
        ' multiplier.
        readInternIFaPositionen(_faBelID, _fertigMengeBasis)
    End Sub

    ''' <summary>
    ''' Liest interne Stückliste und erzeugt eine implizite Rückmeldung je Position
    ''' </summary>
    Private Sub readInternIFaPositionen(ByVal iFaBelId As Integer, ByVal mengeBasis As Decimal)


        ' Reads the internal order's bill-of-material rows together with article master data in
        ' Sortierung order, so records are added in the order's own line order.
        Dim sqlCmd As New StringBuilder
        sqlCmd.Append(" SELECT t1.BelPosStId, t1.Artikelnummer, t1.AuspraegungId ")
        sqlCmd.Append(" , t1.MengeBasis, t1.MengeFaktor, ELBELORArtikel.PlatzId")
        sqlCmd.Append(" , ELBELORArtikel.Bezeichnung1, ELBELORArtikel.Bezeichnung2, ELBELORArtikel.Lagermengeneinheit ")
        sqlCmd.Append(" , ELBELORArtikel.UmrechnungsFaktorLME, ELBELORArtikel.DezimalstellenBasis ")
        sqlCmd.Append(" , ELBELORArtikel.DezimalstellenLager, ELBELORArtikel.Stuecklistentyp")
        ' The ReadUnCommitted hints let the query read without waiting on row locks held by other
        ' transactions.
        sqlCmd.Append(" FROM KHKIFAuftraegeStuecklisten t1 WITH (ReadUnCommitted) ")
        sqlCmd.Append(" INNER JOIN ELBELORArtikel WITH (ReadUnCommitted)")
        sqlCmd.Append(" ON ELBELORArtikel.Mandant = t1.Mandant")
        sqlCmd.Append(" AND ELBELORArtikel.Artikelnummer = t1.Artikelnummer")
        sqlCmd.AppendFormat(" WHERE t1.Mandant = {0}", _man.Id.ToString())
        sqlCmd.AppendFormat("  AND t1.BelID = {0}", iFaBelId.ToString())
        sqlCmd.Append(" ORDER BY t1.Sortierung")

        ' Using disposes the reader even when a recursive call or Add throws.
        Using rs As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.ToString())
            Dim rumeldePosition As Boolean
            While rs.Read()
                rumeldePosition = True
                ' With sub-assembly expansion on, rows whose Stuecklistentyp is 1 go to the Else
                ' branch and are expanded. Every other row becomes a record, and so does every row
                ' when the flag is off.
                If _mitUnterbauGruppen Then
                    rumeldePosition = (ConversionHelper.ToInt32(rs("Stuecklistentyp")) <> 1)
                End If

                If rumeldePosition Then
                    ' The order ID is used both as order and as parent order, and the position ID
                    ' comes from BelPosStId.
                    Dim palRueckmeldung As New PalettenRueckmeldung(_man, iFaBelId, iFaBelId, ConversionHelper.ToInt32(rs("BelPosStId")), _etikettenJobId)

                    palRueckmeldung.sArtikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
                    palRueckmeldung.AuspraegungId = ConversionHelper.ToInt32(rs("AuspraegungId"))
                    palRueckmeldung.sBezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
                    palRueckmeldung.sBezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))
                    ' A zero factor counts as 1, so a component without a factor gets the full
                    ' multiplier quantity. Example: mengeBasis 10 with MengeFaktor 0 → 10; with
                    ' MengeFaktor 3 → 30.
                    Dim menge As Decimal = ConversionHelper.ToDecimal(rs("MengeFaktor"))

                    If menge = 0 Then
                        menge = 1
                    End If

                    palRueckmeldung.sLagermengeneinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
                    palRueckmeldung.cUmrechnungsFaktorLME = ConversionHelper.ToDecimal(rs("UmrechnungsFaktorLME"))
                    palRueckmeldung.nDezimalstellenBasis = ConversionHelper.ToInt16(rs("DezimalstellenBasis"))
                    palRueckmeldung.nDezimalstellenLager = ConversionHelper.ToInt16(rs("DezimalstellenLager"))
                    palRueckmeldung.LagerplatzID = ConversionHelper.ToInt32(rs("PlatzId"))

                    ' PosType 2 is set on every record created by the three readers.
                    palRueckmeldung.PosType = 2

                    palRueckmeldung.cMengeBasis = mengeBasis * menge

                    ' cMengeLager is read right after cMengeBasis is set. The record is added only
                    ' when that value is non-zero, so lines whose stock quantity comes out as 0
                    ' are dropped.
                    rumeldePosition = (palRueckmeldung.cMengeLager <> 0)

                    If Me.gbModeEinzelPalete Then
                        palRueckmeldung.sVersandeinheit = sVersandeinheit
                        palRueckmeldung.nBelegJahr = nBelegJahr
                    End If

                    If rumeldePosition Then Me.Add(palRueckmeldung)

                Else
                    Dim artikelnummer As String = ConversionHelper.ToString(rs("Artikelnummer"))
                    Dim auspraegungId As Integer = ConversionHelper.ToInt32(rs("AuspraegungId"))

                    ' Expands the sub-assembly's own bill of materials, with the multiplier scaled
                    ' by this row's factor. Here the factor is used as read, without the 0 → 1
                    ' substitution, so a zero factor passes 0 down. Example: mengeBasis 10, factor
                    ' 2, component Menge 3 → component record with 60.
                    mReadIFaPositionenRecursive(iFaBelId, artikelnummer, mengeBasis * ConversionHelper.ToDecimal(rs("MengeFaktor")))
                End If


            End While
        End Using

    End Sub

    ''' <summary>
    ''' Liest IFaPositionen
    ''' </summary>
    Private Sub mReadIFaPositionenRecursive(ByVal iFaBelId As Integer, ByVal artikelnummer As String, ByVal mengeBasis As Decimal)
        ' Selects the article bill of materials of the given assembly. BelPosStId is fixed at 0,
        ' so records created here carry position 0 and only the order ID.
        Dim sqlCmd As New StringBuilder
        sqlCmd.Append(" SELECT 0 BelPosStId, t1.Element, t1.AuspraegungId ")
        sqlCmd.Append(" , t1.Menge, ELBELORArtikel.PlatzId")
        sqlCmd.Append(" , ELBELORArtikel.Bezeichnung1, ELBELORArtikel.Bezeichnung2, ELBELORArtikel.Lagermengeneinheit ")
        sqlCmd.Append(" , ELBELORArtikel.UmrechnungsFaktorLME, ELBELORArtikel.DezimalstellenBasis ")
        sqlCmd.Append(" , ELBELORArtikel.DezimalstellenLager, ELBELORArtikel.Stuecklistentyp")
        sqlCmd.Append(" FROM ELBELORArtikelStueckliste t1 WITH (ReadUnCommitted) ")
        sqlCmd.Append(" INNER JOIN ELBELORArtikel WITH (ReadUnCommitted)")
        sqlCmd.Append(" ON ELBELORArtikel.Mandant = t1.Mandant")
        sqlCmd.Append(" AND ELBELORArtikel.Artikelnummer = t1.Element")
        sqlCmd.AppendFormat(" WHERE t1.Mandant = {0}", _man.Id.ToString())
        ' The article number is quoted through SqlStrings.ToSqlString because it is a string; the
        ' numeric IDs are inserted directly.
        sqlCmd.AppendFormat("  AND t1.Stueckliste = {0}", SqlStrings.ToSqlString(artikelnummer))
        sqlCmd.Append(" ORDER BY t1.Sortierung")

        Using rs As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.ToString())
            Dim rumeldePosition As Boolean
            ' Follows the same pattern as readInternIFaPositionen: a Stuecklistentyp 1 row with
            ' expansion on goes one level deeper, and every other row becomes a record. Recursion
            ' stops at lists with no such rows, or when the flag is off.
            While rs.Read()
                rumeldePosition = True
                If _mitUnterbauGruppen Then
                    rumeldePosition = (ConversionHelper.ToInt32(rs("Stuecklistentyp")) <> 1)
                End If

                If rumeldePosition Then
                    Dim palRueckmeldung As New PalettenRueckmeldung(_man, iFaBelId, iFaBelId, ConversionHelper.ToInt32(rs("BelPosStId")), _etikettenJobId)

                    palRueckmeldung.sArtikelnummer = ConversionHelper.ToString(rs("Element"))
                    palRueckmeldung.AuspraegungId = ConversionHelper.ToInt32(rs("AuspraegungId"))
                    palRueckmeldung.sBezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
                    palRueckmeldung.sBezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))
                    ' Menge 0 counts as 1 for the record, as in the calling method.
                    Dim menge As Decimal = ConversionHelper.ToDecimal(rs("Menge"))
                    If menge = 0 Then
                        menge = 1
                    End If
                    palRueckmeldung.sLagermengeneinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
                    palRueckmeldung.cUmrechnungsFaktorLME = ConversionHelper.ToDecimal(rs("UmrechnungsFaktorLME"))
                    palRueckmeldung.nDezimalstellenBasis = ConversionHelper.ToInt16(rs("DezimalstellenBasis"))
                    palRueckmeldung.nDezimalstellenLager = ConversionHelper.ToInt16(rs("DezimalstellenLager"))
                    palRueckmeldung.LagerplatzID = ConversionHelper.ToInt32(rs("PlatzId"))

                    palRueckmeldung.PosType = 2

                    palRueckmeldung.cMengeBasis = mengeBasis * menge

                    rumeldePosition = (palRueckmeldung.cMengeLager <> 0)

                    If Me.gbModeEinzelPalete Then
                        palRueckmeldung.sVersandeinheit = sVersandeinheit
                        palRueckmeldung.nBelegJahr = nBelegJahr
                    End If

                    If rumeldePosition Then Me.Add(palRueckmeldung)

                Else
                    Dim unterArtikelnummer As String = ConversionHelper.ToString(rs("Element"))
                    Dim auspraegungId As Integer = ConversionHelper.ToInt32(rs("AuspraegungId"))

                    ' Recurses on the component's article number. Each level multiplies its own
                    ' Menge into the running quantity.
                    mReadIFaPositionenRecursive(iFaBelId, unterArtikelnummer, mengeBasis * ConversionHelper.ToDecimal(rs("Menge")))
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' PPS counterpart of the internal-order reader. It reads the material positions of one order
    ''' (RessourceTyp 'MA', Materialteileart not 'IT') and, with expansion on, follows
    ''' BelIDNachfolger into child orders.
    ''' </summary>
    Private Sub mReadFaPositionenRecursive(ByVal lParentFaBelId As Integer, ByVal cMenge As Decimal)
        Dim sqlCmd As New StringBuilder
        Dim rs As IGenericReader = Nothing

        Try
            sqlCmd.Append("SELECT t1.BelPosId, t1.BelIDNachfolger, t1.RessourceNummer, t1.AuspraegungId ")
            sqlCmd.Append(", t1.Menge, t1.Umrechnungsfaktor, t1.PlatzId")
            sqlCmd.Append(" , ELBELORArtikel.Bezeichnung1, ELBELORArtikel.Bezeichnung2, ELBELORArtikel.Lagermengeneinheit ")
            sqlCmd.Append(" , ELBELORArtikel.UmrechnungsFaktorLME, ELBELORArtikel.DezimalstellenBasis ")
            sqlCmd.Append(" , ELBELORArtikel.DezimalstellenLager")
            sqlCmd.Append(" FROM ELBELORPpsFaBelegePositionen t1 WITH (ReadUnCommitted) ")

            sqlCmd.Append("  INNER JOIN ELBELORArtikel WITH (ReadUnCommitted)")
            sqlCmd.Append("   ON ELBELORArtikel.Mandant = t1.Mandant")
            sqlCmd.Append("   AND ELBELORArtikel.Artikelnummer = t1.RessourceNummer")

            sqlCmd.AppendFormat(" WHERE t1.Mandant = {0}", _man.Id.ToString())
            sqlCmd.AppendFormat("  AND t1.BelID = {0}", lParentFaBelId.ToString())
            sqlCmd.Append("  AND t1.RessourceTyp = 'MA'")
            sqlCmd.Append("  AND ISNULL(t1.Materialteileart, '') <> 'IT'")
            ' Rows are ordered by RessourceNummer, so records are added article by article, and
            ' records from child orders appear at the point of their parent row.
            sqlCmd.Append(" ORDER BY t1.RessourceNummer")

            rs = _man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.ToString())

            Dim oPalRueckmeldung As PalettenRueckmeldung
            Dim sUmrechnungsfaktor As Decimal
            Dim bDoRueckmeldung As Boolean

            While rs.Read()
                bDoRueckmeldung = True
                If _mitUnterbauGruppen Then
                    ' With expansion on, a row becomes a record only when it has no follower
                    ' order; otherwise its follower order is read recursively.
                    bDoRueckmeldung = (ConversionHelper.ToInt32(rs("BelIDNachfolger")) = 0)
                End If

                If bDoRueckmeldung Then
                    ' lFaBelId stays the top order (_faBelID) on every record, while
                    ' lParentFaBelId names the order the row was read from, which differs inside
                    ' child orders.
                    oPalRueckmeldung = New PalettenRueckmeldung(_man, _faBelID, lParentFaBelId, ConversionHelper.ToInt32(rs("BelPosId")), _etikettenJobId)
                    oPalRueckmeldung.sArtikelnummer = ConversionHelper.ToString(rs("RessourceNummer"))
                    oPalRueckmeldung.AuspraegungId = ConversionHelper.ToInt32(rs("AuspraegungId"))
                    oPalRueckmeldung.sBezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
                    oPalRueckmeldung.sBezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))
                    ' An Umrechnungsfaktor of 0 is replaced by 1, so the division below never
                    ' divides by zero for a record row.
                    sUmrechnungsfaktor = ConversionHelper.ToDecimal(rs("Umrechnungsfaktor"))
                    If (sUmrechnungsfaktor = 0) Then
                        sUmrechnungsfaktor = 1
                    End If
                    oPalRueckmeldung.sLagermengeneinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
                    oPalRueckmeldung.cUmrechnungsFaktorLME = ConversionHelper.ToDecimal(rs("UmrechnungsFaktorLME"))
                    oPalRueckmeldung.nDezimalstellenBasis = ConversionHelper.ToInt16(rs("DezimalstellenBasis"))
                    oPalRueckmeldung.nDezimalstellenLager = ConversionHelper.ToInt16(rs("DezimalstellenLager"))
                    oPalRueckmeldung.LagerplatzID = ConversionHelper.ToInt32(rs("PlatzId"))

                    oPalRueckmeldung.PosType = 2
                    ' Stock quantity = multiplier × Menge ÷ Umrechnungsfaktor. Example: cMenge 5,
                    ' Menge 4, factor 2 → 10.
                    oPalRueckmeldung.cMengeLager = (cMenge * ConversionHelper.ToDecimal(rs("Menge"))) / sUmrechnungsfaktor
                    bDoRueckmeldung = (oPalRueckmeldung.cMengeLager <> 0)
                    If Me.gbModeEinzelPalete Then
                        oPalRueckmeldung.sVersandeinheit = sVersandeinheit
                        oPalRueckmeldung.nBelegJahr = nBelegJahr
                    End If

                    If bDoRueckmeldung Then
                        Me.Add(oPalRueckmeldung)
                    End If
                Else
                    ' Recurses into the follower order, with cMenge × this row's Menge ÷
                    ' sUmrechnungsfaktor as the new multiplier.
                    mReadFaPositionenRecursive(ConversionHelper.ToInt32(rs("BelIDNachfolger")), (cMenge * ConversionHelper.ToDecimal(rs("Menge"))) / sUmrechnungsfaktor)
                End If
            End While

        Catch ex As Exception
            Throw
        Finally
            ' The Catch only rethrows. Finally disposes the reader on success and on failure,
            ' including failures inside the recursion.
            DisposeReader(rs)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the saved batch rows of one record, matched by client and lPalettenRueckmeldungID,
    ''' into its chargen collection. The record must already carry its database ID.
    ''' </summary>
    Private Sub mInitRMCharge(ByVal oPalRm As PalettenRueckmeldung)
        Dim sQuery As String
        Dim rsc As IGenericRecordset = Nothing

        Try
            sQuery = "SELECT Charge, Menge From abaPalettenRueckmeldungenCh WITH (ReadUncommitted)"
            sQuery = sQuery & " WHERE Mandant = " & _man.Id
            sQuery = sQuery & " AND PalettenRueckmeldungID = " & oPalRm.lPalettenRueckmeldungID

            rsc = _man.MainDevice.GenericConnection.OpenRecordset(sQuery)
            Dim oChargenEintrag As ChargenEintrag

            Do Until rsc.EOF
                oChargenEintrag = New ChargenEintrag()
                oChargenEintrag.Charge = ConversionHelper.ToString(rsc("Charge"))
                oChargenEintrag.Menge = ConversionHelper.ToDecimal(rsc("Menge"))
                oPalRm.chargen.Add(oChargenEintrag)
                rsc.MoveNext()
            Loop

            ' Closing and clearing the variable after a full read means the Finally cleanup only
            ' gets a recordset when an exception left it open.
            rsc.Close()
            rsc = Nothing
        Catch ex As Exception
            Throw
        Finally
            DisposeRecordset(rsc)
        End Try

    End Sub

    ''' <summary>
    ''' Works like mInitRMCharge, but for serial numbers: each abaPalettenRueckmeldungenSn row of
    ''' the record becomes one entry in SerienNr.
    ''' </summary>
    Private Sub mInitRMSerienNr(ByVal oPalRm As PalettenRueckmeldung)
        Dim sQuery As String
        Dim rsc As IGenericRecordset = Nothing
        Dim oSerienNrEintrag As SeriennummernEintrag

        Try
            sQuery = "SELECT Seriennummer From abaPalettenRueckmeldungenSn WITH (ReadUncommitted)"
            sQuery = sQuery & " WHERE Mandant = " & _man.Id
            sQuery = sQuery & " AND PalettenRueckmeldungID = " & oPalRm.lPalettenRueckmeldungID


            rsc = _man.MainDevice.GenericConnection.OpenRecordset(sQuery)

            Do Until rsc.EOF
                oSerienNrEintrag = New SeriennummernEintrag()
                oSerienNrEintrag.Seriennummer = ConversionHelper.ToString(rsc("Seriennummer"))
                oPalRm.SerienNr.Add(oSerienNrEintrag)
                rsc.MoveNext()
            Loop

            rsc.Close()
            rsc = Nothing
        Catch ex As Exception
            Throw
        Finally
            DisposeRecordset(rsc)
        End Try
    End Sub

    ''' <summary>
    ''' The parameters shadow the public fields of the same names, so this load does not change the
    ''' collection's own sVersandeinheit or nBelegJahr.
    ''' </summary>
    Public Sub InitRueckmeldungenForPalette(ByVal sVersandeinheit As String, ByVal nBelegJahr As Short)
        Dim sQuery As String
        Dim rsc As IGenericRecordset = Nothing

        Try
            ' Reads every saved record of the pallet identified by Versandeinheit and BelegJahr
            ' for this client.
            sQuery = "SELECT * FROM abaPalettenRueckmeldungen WITH (ReadUnCommitted)"
            sQuery = sQuery & " WHERE Mandant = " & _man.Id
            sQuery = sQuery & " AND Versandeinheit = " & SqlStrings.ToSqlString(sVersandeinheit)
            sQuery = sQuery & " AND BelegJahr = " & nBelegJahr

            rsc = _man.MainDevice.GenericConnection.OpenRecordset(sQuery)
            Dim oPalRm As PalettenRueckmeldung

            Do Until rsc.EOF
                ' Created with zero IDs because ReadFromRecordset fills it from the current row.
                ' Batches and serial numbers are then loaded by its ID before it is added.
                oPalRm = New PalettenRueckmeldung(_man, 0, 0, 0, 0)

                oPalRm.ReadFromRecordset(rsc)

                mInitRMCharge(oPalRm)
                mInitRMSerienNr(oPalRm)

                ' Add throws if two loaded rows produce the same CollectionKey.
                Me.Add(oPalRm)
                rsc.MoveNext()
            Loop

            rsc.Close()
            rsc = Nothing
        Catch ex As Exception
            Throw ex
        Finally
            DisposeRecordset(rsc)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the saved feedback of all scanned, not yet processed pallets of one production order.
    ''' Rows are grouped by article, variant, position and bin, and the returned booking ID is
    ''' written back to each record of the group. Everything runs in one transaction that is
    ''' committed only when every group posted successfully. Any failure or exception leaves it to
    ''' be rolled back in Finally, and exceptions end up in Errors instead of being thrown.
    ''' </summary>
    Public Sub Verarbeiten2(ByVal lFaBelId As Integer)
        Dim sQuery As StringBuilder = New StringBuilder
        Dim reader As IGenericReader = Nothing

        ' palRueckList holds the record IDs of the current group, palRueckKeys every pallet met,
        ' and chargenGesehen the record|batch pairs already counted over the whole run.
        Dim palRueckList As New List(Of Integer)
        Dim palRueckKeys As New PalettenKeys
        Dim chargenGesehen As New HashSet(Of String)

        Dim bGroupChange As Boolean

        Dim cMengeLager As Decimal
        Dim cMengeBasis As Decimal


        Dim sArtikelnummer As String = String.Empty
        Dim lAuspraegungId As Integer
        Dim lPlatzId As Integer
        Dim lFaBelPosId As Integer

        Dim chargen As ChargenEintragCollection = Nothing
        Dim serienNr As SeriennummernEintragCollection = Nothing

        Dim lRuckmeldeId As Integer

        Dim bChargenChanged As Boolean
        Dim bSerialChanged As Boolean
        Dim scCmdRueck As StringBuilder
        Dim z As Integer
        Dim muBuStatus As Boolean = True

        Dim sDokuFertigung As String = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203919))

        Dim bTransaction As Boolean = False
        Try
            sQuery.AppendFormat("SELECT {0}.* ", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(", {0}Ch.Charge", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(", {0}Ch.Menge as ChargeMenge", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(", {0}Sn.Seriennummer", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" FROM {0} WITH (Readuncommitted)", TBL_PALETTEN_RUECK)

            ' The left joins to the batch (Ch) and serial (Sn) tables return one row per record,
            ' batch and serial combination. A record with 2 batches and 3 serials appears 6 times,
            ' so the loop must count each quantity only once.
            sQuery.AppendFormat(" LEFT JOIN {0}Ch WITH (Readuncommitted)", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" ON {0}.Mandant = {1}Ch.Mandant", TBL_PALETTEN_RUECK, TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" AND {0}.PalettenRueckmeldungID = {1}Ch.PalettenRueckmeldungID", TBL_PALETTEN_RUECK, TBL_PALETTEN_RUECK)

            sQuery.AppendFormat(" LEFT JOIN {0}Sn WITH (Readuncommitted)", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" ON {0}.Mandant = {1}Sn.Mandant", TBL_PALETTEN_RUECK, TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" AND {0}.PalettenRueckmeldungID = {1}SN.PalettenRueckmeldungID", TBL_PALETTEN_RUECK, TBL_PALETTEN_RUECK)

            ' The inner join keeps only pallets of this order that are scanned (IstScanVerarbeitet
            ' -1), not yet processed (IstVerarbeitet2Fertigmeldung 0), and whose record has no
            ' RueckmeldungID yet.
            sQuery.AppendFormat(" INNER JOIN {0} WITH (Readuncommitted)", "abaPaletten")
            sQuery.AppendFormat(" ON {0}.Mandant = {1}.Mandant", "abaPaletten", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" AND {0}.Versandeinheit = {1}.Versandeinheit", "abaPaletten", TBL_PALETTEN_RUECK)
            sQuery.AppendFormat(" AND {0}.BelegJahr = {1}.BelegJahr", "abaPaletten", TBL_PALETTEN_RUECK)

            sQuery.AppendFormat(" WHERE {0}.Mandant = {1}", TBL_PALETTEN_RUECK, _man.Id.ToString)
            sQuery.AppendFormat(" AND ({0}.ProdAuftragNr = {1})", "abaPaletten", lFaBelId.ToString)
            sQuery.AppendFormat(" AND ({0}.IstScanVerarbeitet = -1)", "abaPaletten")
            sQuery.AppendFormat(" AND ({0}.IstVerarbeitet2Fertigmeldung = 0)", "abaPaletten")

            sQuery.AppendFormat(" AND (ISNULL({0}.RueckmeldungID, 0) = 0)", TBL_PALETTEN_RUECK)


            ' sort -> Artikelnummer, AuspraegungId
            sQuery.AppendFormat(" ORDER BY Artikelnummer, AuspraegungID, FaBelPosID, PlatzID", New Object() {})

            ' The sort order puts the rows of one group next to each other, which the change
            ' detection below depends on. The reader is opened before the transaction starts.
            reader = _man.MainDevice.GenericConnection.ExecuteReader(sQuery.ToString())
            _man.MainDevice.GenericConnection.BeginTransaction()
            bTransaction = True

            Do While reader.Read()
                ' Each row's pallet key is collected for the IstVerarbeitet2Fertigmeldung update
                ' after the loop.
                palRueckKeys.AddKey(ConversionHelper.ToString(reader("Versandeinheit")), ConversionHelper.ToInt16(reader("BelegJahr")))

                ' A group change is any difference in article, variant, bin or order position from
                ' the previous row. The first row also counts as a change, but sArtikelnummer is
                ' still empty then, so nothing is posted.
                bGroupChange = Not (sArtikelnummer = ConversionHelper.ToString(reader("Artikelnummer")) And lAuspraegungId = ConversionHelper.ToInt32(reader("AuspraegungId")) And lPlatzId = ConversionHelper.ToInt32(reader("PlatzId")) And lFaBelPosId = ConversionHelper.ToInt32(reader("FaBelPosId")))

                If bGroupChange And Not String.IsNullOrEmpty(sArtikelnummer) Then

                    ' Posts the finished group through the mode-specific path. A positive return
                    ' is the new feedback or booking handle, and 0 means it failed.
                    lRuckmeldeId = processBuchung(lFaBelId, lFaBelPosId, sArtikelnummer, lAuspraegungId, lPlatzId, cMengeLager, cMengeBasis, chargen, serienNr)

                    If lRuckmeldeId > 0 Then

                        scCmdRueck = New StringBuilder
                        For z = 0 To palRueckList.Count - 1
                            scCmdRueck.AppendFormat(", {0}", palRueckList(z))
                        Next

                        ' scCmdRueck puts ', ' before every ID, so Length > 1 means at least one
                        ' ID and Substring(2) drops the leading separator. Example: IDs 4 and 9 →
                        ' ', 4, 9' → 'IN (4, 9)'.
                        If scCmdRueck.Length > 1 Then
                            sQuery = New StringBuilder
                            sQuery.AppendFormat(" UPDATE {0} SET RueckmeldungID = {1}", TBL_PALETTEN_RUECK, lRuckmeldeId.ToString)
                            sQuery.AppendFormat(" WHERE PalettenRueckmeldungID IN ({0})", scCmdRueck.ToString.Substring(2))
                            sQuery.AppendFormat("  AND Mandant = {0}", _man.Id.ToString)

                            _man.MainDevice.GenericConnection.ExecuteNonQuery(sQuery.ToString)
                        End If
                    Else
                        ' A failed group does not stop the loop, but it blocks the final commit,
                        ' so the whole run is rolled back.
                        muBuStatus = False
                    End If

                    ' Resets for the next group. chargen and serienNr get fresh collections
                    ' because the previous ones were handed to the posting.
                    cMengeBasis = 0
                    cMengeLager = 0
                    chargen = New ChargenEintragCollection
                    serienNr = New SeriennummernEintragCollection

                    palRueckList = New List(Of Integer)
                End If

                sArtikelnummer = ConversionHelper.ToString(reader("Artikelnummer"))
                lAuspraegungId = ConversionHelper.ToInt32(reader("AuspraegungId"))
                lPlatzId = ConversionHelper.ToInt32(reader("PlatzId"))
                lFaBelPosId = ConversionHelper.ToInt32(reader("FaBelPosId"))


                Dim lPalRueckId As Integer = ConversionHelper.ToInt32(reader("PalettenRueckmeldungID"))
                ' Quantities are added once per record, since the joins repeat a record on several
                ' rows. Example: record 7 with MengeBasis 5 on two rows (one per serial number)
                ' adds 5, not 10.
                If Not palRueckList.Contains(lPalRueckId) Then
                    palRueckList.Add(lPalRueckId)

                    cMengeBasis += ConversionHelper.ToDecimal(reader("MengeBasis"))
                    cMengeLager += ConversionHelper.ToDecimal(reader("MengeLager"))
                End If

                bChargenChanged = False

                ' A batch is counted once per record: the key 'recordID|batch' is added only the
                ' first time, so its ChargeMenge is not repeated for each serial-number row.
                If Not String.IsNullOrEmpty(ConversionHelper.ToString(reader("Charge"))) AndAlso chargenGesehen.Add(lPalRueckId.ToString() & "|" & ConversionHelper.ToString(reader("Charge"))) Then



                    If chargen Is Nothing Then
                        chargen = New ChargenEintragCollection
                    End If

                    ' The same batch coming from several records of the group is merged into one
                    ' entry by adding up ChargeMenge. A new batch gets its own entry.
                    For Each oChargen As ChargenEintrag In chargen

                        If oChargen.Charge = ConversionHelper.ToString(reader("Charge")) Then

                            oChargen.Menge += ConversionHelper.ToDecimal(reader("ChargeMenge"))
                            bChargenChanged = True
                            Exit For
                        End If
                    Next
                    If Not bChargenChanged Then
                        Dim chrgen As New ChargenEintrag
                        chrgen.Charge = ConversionHelper.ToString(reader("Charge"))
                        chrgen.Menge = ConversionHelper.ToDecimal(reader("ChargeMenge"))

                        chargen.Add(chrgen)

                    End If
                End If
                bSerialChanged = False

                ' Serial numbers are collected once per group by linear search. A repeated number
                ' is skipped and adds nothing.
                If Not String.IsNullOrEmpty(ConversionHelper.ToString(reader("Seriennummer"))) Then


                    If serienNr Is Nothing Then
                        serienNr = New SeriennummernEintragCollection
                    End If

                    For Each oSerien As SeriennummernEintrag In serienNr
                        If oSerien.Seriennummer = ConversionHelper.ToString(reader("Seriennummer")) Then

                            bSerialChanged = True
                            Exit For
                        End If
                    Next

                    If Not bSerialChanged Then
                        Dim oSerien As New SeriennummernEintrag()
                        oSerien.Seriennummer = ConversionHelper.ToString(reader("Seriennummer"))


                        serienNr.Add(oSerien)

                    End If


                End If





            Loop


            ' The last group has no following change row, so it is posted here. It is skipped when
            ' its stock quantity is 0, which is also the case when no rows were read.
            If cMengeLager <> 0 Then

                lRuckmeldeId = processBuchung(lFaBelId, lFaBelPosId, sArtikelnummer, lAuspraegungId, lPlatzId, cMengeLager, cMengeBasis, chargen, serienNr)

                If lRuckmeldeId > 0 Then

                    scCmdRueck = New StringBuilder
                    For z = 0 To palRueckList.Count - 1
                        scCmdRueck.AppendFormat(", {0}", palRueckList(z))
                    Next
                    If scCmdRueck.Length > 1 Then
                        sQuery = New StringBuilder
                        sQuery.AppendFormat(" UPDATE {0} SET RueckmeldungID = {1}", TBL_PALETTEN_RUECK, lRuckmeldeId.ToString)
                        sQuery.AppendFormat(" WHERE PalettenRueckmeldungID IN ({0})", scCmdRueck.ToString.Substring(2))
                        sQuery.AppendFormat("  AND Mandant = {0}", _man.Id.ToString)

                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sQuery.ToString)
                    End If
                Else
                    muBuStatus = False

                End If

            End If

            ' Marks every pallet seen as processed, including pallets whose group failed. These
            ' updates last only if the transaction is committed.
            For Each rueckKey As PaletteKey In palRueckKeys

                sQuery = New StringBuilder

                sQuery.Append("UPDATE abaPaletten SET IstVerarbeitet2Fertigmeldung = -1")

                sQuery.AppendFormat(" WHERE Mandant = {0}", _man.Id.ToString)
                sQuery.AppendFormat(" AND Versandeinheit = {0}", SqlStrings.ToSqlString(rueckKey.Versandeinheit))
                sQuery.AppendFormat(" AND BelegJahr = {0}", rueckKey.BelegJahr)
                _man.MainDevice.GenericConnection.ExecuteNonQuery(sQuery.ToString)

            Next

            ' Commits only when all groups succeeded. Otherwise bTransaction stays True and
            ' Finally rolls back.
            If muBuStatus Then
                If bTransaction Then
                    _man.MainDevice.GenericConnection.CommitTransaction()
                    bTransaction = False
                End If

            End If

        Catch ex As Exception

            ' Exceptions are logged into Errors instead of propagating, and Finally still rolls
            ' back the open transaction.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        Finally
            If bTransaction Then

                _man.MainDevice.GenericConnection.RollbackTransaction()
                bTransaction = False
            End If


            Tools.DisposeReader(reader)

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the records queued by Split first, then saves all current records. A failing save
    ''' sets the result to False, but the remaining records are still saved.
    ''' </summary>
    Public Function bSave() As Boolean

        Dim oPalRm As PalettenRueckmeldung
        Dim bRet As Boolean = True

        For Each oPalRm In RueckmeldungenDeleted
            oPalRm.Delete()
        Next

        ' The RueckmeldungenDeleted access in the loop above has already created the field, so
        ' Clear never runs on Nothing.
        _rueckMeldungenDeleted.Clear()

        For Each oPalRm In Me
            ' A record without its own pallet gets the collection's Versandeinheit and BelegJahr,
            ' but only when the collection has a Versandeinheit.
            If String.IsNullOrEmpty(oPalRm.sVersandeinheit) And Not String.IsNullOrEmpty(sVersandeinheit) Then
                oPalRm.sVersandeinheit = sVersandeinheit
                oPalRm.nBelegJahr = nBelegJahr
            End If

            If Not oPalRm.bSave() Then
                bRet = False
            End If
        Next

        Return bRet
    End Function

    ''' <summary>
    ''' Replaces every record with nAnzahlPaletten new ones, one per pallet key, and saves at once.
    ''' palettenKeys needs at least nAnzahlPaletten entries, since new record i takes key i - 1.
    ''' With no keys, nothing happens.
    ''' </summary>
    Public Sub Split(ByVal nAnzahlPaletten As Short, ByVal cMengeProPaletteBasis As Decimal _
                     , ByVal cAnbrPalRestMengeBasis As Decimal, ByVal palettenKeys As PalettenKeys, ByVal nBelegJahr As Short)

        If palettenKeys.Count <= 0 Then
            Exit Sub
        End If

        Dim oPalRm As PalettenRueckmeldung
        Dim oPalBase As PalettenRueckmeldung
        Dim neueRueckmeldungen As New PalettenRueckmeldungen(_man, _faBelID, _fertigMengeLager, _fertigMengeBasis, _mitUnterbauGruppen, _etikettenJobId)
        Dim i As Integer
        Dim j As Integer
        Dim nDezimalstellenBasis As Short

        Dim cMengeBasis As Decimal
        Dim cGesamtMengeLagerSumme As Decimal
        Dim cAnbrPalMengeBasis As Decimal

        ' Share factor per pallet: the regular pallet amount minus the rest, divided by the pallet
        ' count minus one when there is a rest and more than one pallet, otherwise by the pallet
        ' count. Example: 100 per pallet, rest 40, 3 pallets → 60 / 2 = 30; rest 0, 3 pallets →
        ' 100 / 3.
        cAnbrPalMengeBasis = cMengeProPaletteBasis - cAnbrPalRestMengeBasis

        If cAnbrPalRestMengeBasis > 0 And nAnzahlPaletten > 1 Then
            cAnbrPalMengeBasis /= nAnzahlPaletten - 1
        Else
            cAnbrPalMengeBasis /= nAnzahlPaletten
        End If





        ' Runs once per original record. Each pass takes the first item and removes it at the end,
        ' so Me(0) is always the next original. New records go into a separate list so they are
        ' not split again.
        For j = 0 To Me.Count - 1
            oPalBase = Me(0)

            cGesamtMengeLagerSumme = 0

            For i = 1 To nAnzahlPaletten

                ' Copies order, parent order, position and label job from the base record.
                ' Quantities, batches, pallet and bin are set below.
                oPalRm = New PalettenRueckmeldung(_man, oPalBase.lFaBelId, oPalBase.lParentFaBelId, oPalBase.lFaBelPosId, oPalBase.EtikettenJobId)

                oPalRm.sArtikelnummer = oPalBase.sArtikelnummer
                oPalRm.sBezeichnung1 = oPalBase.sBezeichnung1
                oPalRm.sBezeichnung2 = oPalBase.sBezeichnung2
                oPalRm.sLagermengeneinheit = oPalBase.sLagermengeneinheit
                oPalRm.nDezimalstellenBasis = oPalBase.nDezimalstellenBasis
                oPalRm.nDezimalstellenLager = oPalBase.nDezimalstellenLager
                oPalRm.EtikettenJobId = oPalBase.EtikettenJobId



                ' The last pallet takes whatever the others did not, so the pallet quantities add
                ' up to the base quantity.
                If i = nAnzahlPaletten Then
                    oPalRm.cMengeBasis = oPalBase.cMengeBasis - cGesamtMengeLagerSumme
                Else
                    nDezimalstellenBasis = oPalBase.nDezimalstellenBasis
                    ' Share = base quantity ÷ amount per pallet, cut to nDezimalstellenBasis
                    ' decimals, × share factor. Example: base 300, 100 per pallet, rest 0, 3
                    ' pallets, 0 decimals: Fix(300 / 100) = 3, and 3 × 33.33… ≈ 100. The first two
                    ' pallets get about 100 each and the last gets the remainder of about 100.
                    oPalRm.cMengeBasis = ConversionHelper.ToDecimal(Fix(Convert.ToDouble(oPalBase.cMengeBasis) * Math.Pow(10, nDezimalstellenBasis) / Convert.ToDouble(cMengeProPaletteBasis)) / Math.Pow(10, nDezimalstellenBasis) * Convert.ToDouble(cAnbrPalMengeBasis))

                    cGesamtMengeLagerSumme = cGesamtMengeLagerSumme + oPalRm.cMengeBasis
                End If

                cMengeBasis = oPalRm.cMengeBasis

                ' Batches are handed out in order: each new pallet draws from the base record's
                ' batches until its quantity is covered, and the base batch amounts are reduced in
                ' place. Example: batches A 150 and B 150, pallets of 100 → pallet 1 gets A 100,
                ' pallet 2 gets A 50 + B 50, pallet 3 gets B 100.
                For Each oChargen As ChargenEintrag In oPalBase.chargen
                    If oChargen.Menge > 0 Then

                        Dim nChargen As New ChargenEintrag

                        nChargen.Charge = oChargen.Charge
                        If oChargen.Menge >= cMengeBasis Then
                            nChargen.Menge = cMengeBasis
                            oChargen.Menge = oChargen.Menge - cMengeBasis
                            cMengeBasis = 0
                        Else
                            nChargen.Menge = oChargen.Menge
                            oChargen.Menge = 0
                            cMengeBasis = cMengeBasis - nChargen.Menge
                        End If

                        oPalRm.chargen.Add(nChargen)
                    End If

                    If cMengeBasis = 0 Then Exit For
                Next


                oPalRm.nBelegJahr = nBelegJahr
                oPalRm.sVersandeinheit = palettenKeys(i - 1).Versandeinheit

                ' Each new record gets lStID 1, the base record's bin, and the pallet key of its
                ' own index.
                oPalRm.lStID = 1
                oPalRm.LagerplatzID = oPalBase.LagerplatzID

                neueRueckmeldungen.Add(oPalRm)

            Next


            ' The base record is queued for deletion and taken out of the list. bSave then deletes
            ' it before saving the new records.
            Me.RueckmeldungenDeleted.Add(oPalBase)
            Me.RemoveAt(0)

        Next


        For Each oPalRm In neueRueckmeldungen
            Me.Add(oPalRm)
        Next


        ' Saves right away; the Boolean result of bSave is discarded.
        Call bSave()
    End Sub

    ''' <summary>
    ''' Dispatches to the PPS or the internal-order posting by the configured value. For any other
    ''' value the function returns its default, False.
    ''' </summary>
    Public Function processRueckmeldungen(ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim sDokuFertigung As String = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203919))
        If sDokuFertigung = abaEnum.VAR_PROD_BRARARIX Then
            Return processRueckmeldungenPPS(errors)
        ElseIf sDokuFertigung = abaEnum.VAR_PROD_INTERNE_FA Then
            Return processRueckmeldungenIFA(errors)
        End If
    End Function

    ''' <summary>
    ''' Posts each record as a goods receipt ('EF') to its bin, each in its own transaction. A
    ''' failing record is rolled back and reported and sets the result to False, and the loop
    ''' continues with the next record.
    ''' </summary>
    Public Function processRueckmeldungenIFA(ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim bRet As Boolean

        Dim oLagerplatzVon As Lagerplatz
        Dim oLagerplatzNach As Lagerplatz
        Dim oRueckmeldung As LagerplatzBuchung
        Dim oLagerJob As LagerJob = Nothing
        Dim belegSemaphore As Renlarex.Core.MultiUser.Semaphore = Nothing
        Dim belegSemaphore2ndTry As Renlarex.Core.MultiUser.Semaphore = Nothing


        Dim cGesamtEkPreisBasis As Decimal
        Dim bTransaction As Boolean

        bRet = True

        Try

            ' With sequential saving enabled (-1), the method waits for its turn among concurrent
            ' saves using numbered semaphores.
            If _man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = -1 Then

                Dim semaphoreNummer As Integer

                semaphoreNummer = 0

                ' Takes the first free slot 'Beleg speichern N', counting N up from 1 until an
                ' acquire succeeds.
                Do

                    semaphoreNummer = semaphoreNummer + 1
                    belegSemaphore = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & semaphoreNummer, CType(2, Renlarex.Core.MultiUser.SemaphoreLockMode))

                Loop While belegSemaphore.Failed

                ' Then moves down one slot at a time, polling every 100 ms until slot N-1 is free
                ' and then releasing slot N. Example: slots 1 and 2 taken → it holds 3, waits for
                ' 2, drops 3, waits for 1, drops 2, and ends holding slot 1.
                Do While semaphoreNummer > 1

                    semaphoreNummer = semaphoreNummer - 1

                    Do
                        Threading.Thread.Sleep(100)
                        ' warten 
                        belegSemaphore2ndTry = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & semaphoreNummer, CType(2, Renlarex.Core.MultiUser.SemaphoreLockMode))
                    Loop While belegSemaphore2ndTry.Failed

                    ' The lower slot is held before the higher one is released, so the caller
                    ' holds a slot at every moment while it waits.
                    Tools.DisposeSemaphore(belegSemaphore)
                    belegSemaphore = belegSemaphore2ndTry
                    belegSemaphore2ndTry = Nothing

                Loop
            End If

            ' One LagerJob groups all bookings of this call, and its handle is stored in each
            ' booking's GarritixProperties.
            If oLagerJob Is Nothing Then
                oLagerJob = New LagerJob(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
            End If

            With oLagerJob
                .Erfassungsdatum = BasicFunctions.AppDate
                .Benutzer = _man.Benutzer.Name
                .Standardtext = "Buchungen für interne Fertigungsaufträge"
            End With

            For Each oPalRrm As PalettenRueckmeldung In Me

                oLagerplatzNach = New Lagerplatz(_man, BasicFunctions.AppDate)
                oLagerplatzVon = New Lagerplatz(_man, BasicFunctions.AppDate)

                ' The source bin handle is 0; only the target bin gets the record's LagerplatzID.
                oLagerplatzVon.PlatzHandle = 0

                oRueckmeldung = New LagerplatzBuchung(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)

                oRueckmeldung.Bewegungsart = "EF"
                oRueckmeldung.Artikelnummer = oPalRrm.sArtikelnummer
                oRueckmeldung.AuspraegungsHandle = oPalRrm.AuspraegungId
                ' Batch obligation is True only when the article's Chargenpflicht equals 3.
                ' Serial-number obligation simply follows whether the record carries serial
                ' numbers.
                oRueckmeldung.ChargenPflichtigkeit = _man.MainDevice.Lookup.GetInt16("Chargenpflicht", "ELBELORArtikel", String.Format("Mandant = {0} AND Artikelnummer = {1} ", _man.Id, SqlStrings.ToSqlString(oPalRrm.sArtikelnummer))) = 3
                oRueckmeldung.SerienNummernPflichtigkeit = oPalRrm.SerienNr.Count > 0
                If oRueckmeldung.SerienNummernPflichtigkeit Then
                    oRueckmeldung.SerienNummernCollection = oPalRrm.SerienNr
                End If
                If oRueckmeldung.ChargenPflichtigkeit Then
                    oRueckmeldung.ChargenCollection = oPalRrm.chargen
                End If

                oRueckmeldung.MengeLager = oPalRrm.cMengeLager
                oRueckmeldung.MengeBasis = oPalRrm.cMengeBasis
                oLagerplatzNach.PlatzHandle = oPalRrm.LagerplatzID

                'EkPreis
                oRueckmeldung.MittlererEKPreis = _man.MainDevice.Lookup.GetDecimal("MittlererEK", "ELBELORArtikelVarianten", String.Format("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", _man.Id, SqlStrings.ToSqlString(oPalRrm.sArtikelnummer), oPalRrm.AuspraegungId))
                cGesamtEkPreisBasis += (oRueckmeldung.MengeBasis * oRueckmeldung.MittlererEKPreis)

                oRueckmeldung.Eingangsdatum = BasicFunctions.AppDate
                oRueckmeldung.Bewegungsdatum = BasicFunctions.AppDate

                oRueckmeldung.CheckSchwebendeBuchung = True
                ' Records with a stock quantity of zero are skipped and open no transaction.
                If Not oRueckmeldung.MengeLager = 0 Then
                    _man.MainDevice.GenericConnection.BeginTransaction()
                    bTransaction = True

                    oRueckmeldung.GarritixProperties.IntegerValues("belnetorLagerJobID") = oLagerJob.JobHandle
                    ' If Save fails, any errors are copied and the transaction is rolled back. If
                    ' Save succeeds but reports errors, those are copied and it is rolled back as
                    ' well. Only an error-free save is committed.
                    If Not oRueckmeldung.Save(oLagerplatzNach, oLagerplatzVon, oLagerJob, True, False, True, True, False) Then
                        If oRueckmeldung.Errors.Count > 0 Then
                            For Each oApplicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In oRueckmeldung.Errors
                                errors.Add(oApplicationStateInfoItem)
                            Next
                        End If
                        If bTransaction Then
                            _man.MainDevice.GenericConnection.RollbackTransaction()
                            bTransaction = False
                        End If
                        bRet = False

                    Else

                        If oRueckmeldung.Errors.Count > 0 Then

                            For Each oApplicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In oRueckmeldung.Errors
                                errors.Add(oApplicationStateInfoItem)
                            Next

                            _man.MainDevice.GenericConnection.RollbackTransaction()
                            bTransaction = False
                            bRet = False
                        Else
                            _man.MainDevice.GenericConnection.CommitTransaction()
                            bTransaction = False
                        End If
                    End If


                End If
            Next

            Return bRet

        Catch ex As Exception

            ' An exception rolls back the record in progress and records error 25020 with the
            ' message, plus the stack trace in debug mode. The function then returns the default
            ' False. Records committed earlier stay committed.
            If bTransaction Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                bTransaction = False
            End If
            Dim message As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                message = ex.Message
            End If
            errors.AppendError(25020, message)

        Finally
            ' Semaphores are released on every path, including after an exception.
            Tools.DisposeSemaphore(belegSemaphore)
            Tools.DisposeSemaphore(belegSemaphore2ndTry)
        End Try

    End Function

    ''' <summary>
    ''' Creates one PPS feedback (RueckmeldungTyp 2) per record against its order and position, with
    ''' the full stock quantity as good quantity at its bin. It then stores the returned handle in
    ''' the record and saves the record.
    ''' </summary>
    Public Function processRueckmeldungenPPS(ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim oRueckmeldung As Rueckmeldung
        Dim oLagerPos As LagerPosition = Nothing

        Dim bOK As Boolean = True
        Dim sMeldung As String

        Try
            For Each oPalRrm As PalettenRueckmeldung In Me


                oRueckmeldung = New Rueckmeldung
                oRueckmeldung.Init(_man)
                oRueckmeldung.RueckmeldungsHandle = 0
                oRueckmeldung.RueckmeldungTyp = 2

                oRueckmeldung.BelegHandle = oPalRrm.lFaBelId
                oRueckmeldung.BelegPositionsHandle = oPalRrm.lFaBelPosId

                oRueckmeldung.Mitarbeiternummer = _man.Benutzer.Name
                oRueckmeldung.Artikelnummer = oPalRrm.sArtikelnummer
                oRueckmeldung.AuspraegungsHandle = oPalRrm.AuspraegungId
                oRueckmeldung.DatumZeitStart = Now
                oRueckmeldung.DatumZeitEnde = Now

                oRueckmeldung.LagerplatzHandle = oPalRrm.LagerplatzID

                oRueckmeldung.MengeGut = oPalRrm.cMengeLager
                oRueckmeldung.Menge = oPalRrm.cMengeLager

                ' The message text names the pallet as Versandeinheit:BelegJahr, and
                ' ReplaceBezRueckverfolgbarkeitPlatzhalter replaces the placeholder $PaletteLang$.
                sMeldung = String.Format("MA für $PaletteLang$ {0}:{1}", oPalRrm.sVersandeinheit, oPalRrm.nBelegJahr)
                sMeldung = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, sMeldung)

                If Not String.IsNullOrEmpty(oRueckmeldung.Meldung) Then
                    oRueckmeldung.Meldung += System.Environment.NewLine
                End If

                oRueckmeldung.Meldung += sMeldung

                If oRueckmeldung.Lagerplaetze Is Nothing Then
                    oRueckmeldung.Lagerplaetze = New LagerPositionCollection
                End If

                ' When the feedback has no bins yet, one LagerPosition for the full quantity is
                ' added, keyed by its short name; bin 0 uses '*'.
                If oRueckmeldung.Lagerplaetze.Count = 0 Then
                    oLagerPos = New LagerPosition
                    oLagerPos.PlatzHandle = oPalRrm.LagerplatzID

                    If oLagerPos.PlatzHandle = 0 Then
                        oLagerPos.Kurzbezeichnung = "*"
                    Else
                        oLagerPos.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(_man, oLagerPos.PlatzHandle)
                    End If

                    oLagerPos.Menge = oPalRrm.cMengeLager

                    oRueckmeldung.Lagerplaetze.Add(oLagerPos, oLagerPos.Kurzbezeichnung)


                ElseIf oRueckmeldung.Lagerplaetze.Count >= 1 Then
                    oLagerPos = oRueckmeldung.Lagerplaetze(0)
                End If

                ' Batches and serial numbers are attached to the bin position, not to the feedback
                ' itself.
                oLagerPos.ChargenCollection = oPalRrm.chargen
                oLagerPos.SeriennummernEintraege = oPalRrm.SerienNr

                oRueckmeldung.MandantenJahr = BasicFunctions.ManJahr
                oRueckmeldung.Save(False, True, False)

                ' The handle is stored back even when Save reported errors, and the record is
                ' saved afterwards in every case.
                oPalRrm.lRueckmeldungID = oRueckmeldung.RueckmeldungsHandle

                If oRueckmeldung.Errors.NumberOfErrors > 0 Then

                    oRueckmeldung.Errors.CopyTo(errors)

                    ' Errors alone do not fail the run; only a CancelSave bag value of -1 sets the
                    ' result to False. Either way the loop goes on with the remaining records.
                    If oRueckmeldung.Bag.ExistParameter("CancelSave") Then
                        If oRueckmeldung.Bag.ShortValues("CancelSave") = -1 Then
                            bOK = False
                        End If
                    End If
                End If

                oPalRrm.bSave()

            Next

        Catch ex As Exception
            ' An exception ends the loop, is logged into the passed errors, and makes the function
            ' return False.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
            bOK = False
        End Try

        Return bOK

    End Function
    ''' <summary>
    ''' Posts one grouped quantity from Verarbeiten2 as a goods receipt in its own transaction. It
    ''' returns the booking handle, or 0 when nothing was posted or anything failed.
    ''' </summary>
    Private Function processIFAMaterialBuchung(ByVal lFaBelId As Integer, ByVal sArtikelnummer As String, ByVal lAuspraegungId As Integer, ByVal lPlatzId As Integer, ByVal cMengeBasis As Decimal, ByVal colChargen As ChargenEintragCollection, ByVal colSerienNr As SeriennummernEintragCollection) As Integer

        Dim oLagerplatzVon As Lagerplatz
        Dim oLagerplatzNach As Lagerplatz
        Dim oRueckmeldung As LagerplatzBuchung
        Dim oLagerJob As LagerJob = Nothing
        Dim belegSemaphore As Renlarex.Core.MultiUser.Semaphore = Nothing
        Dim belegSemaphore2ndTry As Renlarex.Core.MultiUser.Semaphore = Nothing


        Dim cGesamtEkPreisBasis As Decimal
        Dim bTransaction As Boolean


        Try
            ' Null collections are replaced by empty ones, so the booking receives a collection in
            ' every case.
            If colChargen Is Nothing Then
                colChargen = New ChargenEintragCollection()
            End If

            If colSerienNr Is Nothing Then
                colSerienNr = New SeriennummernEintragCollection()
            End If


            ' Same slot queue as in processRueckmeldungenIFA; the method holds slot 1 before the
            ' booking starts.
            If _man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = -1 Then

                Dim semaphoreNummer As Integer

                semaphoreNummer = 0

                Do

                    semaphoreNummer = semaphoreNummer + 1
                    belegSemaphore = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & semaphoreNummer, CType(2, Renlarex.Core.MultiUser.SemaphoreLockMode))

                Loop While belegSemaphore.Failed

                Do While semaphoreNummer > 1

                    semaphoreNummer = semaphoreNummer - 1


                    Do
                        Threading.Thread.Sleep(100)
                        ' warten 
                        belegSemaphore2ndTry = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & semaphoreNummer, CType(2, Renlarex.Core.MultiUser.SemaphoreLockMode))
                    Loop While belegSemaphore2ndTry.Failed

                    Tools.DisposeSemaphore(belegSemaphore)
                    belegSemaphore = belegSemaphore2ndTry
                    belegSemaphore2ndTry = Nothing

                Loop
            End If

            If oLagerJob Is Nothing Then
                oLagerJob = New LagerJob(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
            End If

            With oLagerJob
                .Erfassungsdatum = BasicFunctions.AppDate
                .Benutzer = _man.Benutzer.Name
                .Standardtext = "Buchungen für interne Fertigungsaufträge"
            End With

            ' The transaction opens before the booking is built. Every exit path except the
            ' successful commit rolls it back.
            _man.MainDevice.GenericConnection.BeginTransaction()
            bTransaction = True

            oLagerplatzNach = New Lagerplatz(_man, BasicFunctions.AppDate)
            oLagerplatzVon = New Lagerplatz(_man, BasicFunctions.AppDate)

            oLagerplatzVon.PlatzHandle = 0

            oRueckmeldung = New LagerplatzBuchung(_man, BasicFunctions.AppDate, BasicFunctions.ManJahr)

            oRueckmeldung.Bewegungsart = "EF"
            oRueckmeldung.Artikelnummer = sArtikelnummer
            oRueckmeldung.AuspraegungsHandle = lAuspraegungId
            Dim artikelHelper As New ArtikelHelperOL(_man, sArtikelnummer, lAuspraegungId, Errors)
            ' Obligations come from bit 2 of Chargenpflicht and Nachweispflicht on the article
            ' helper, not from the passed collections.
            oRueckmeldung.ChargenPflichtigkeit = ConversionHelper.ToBoolean(artikelHelper.Chargenpflicht And 2)

            oRueckmeldung.SerienNummernPflichtigkeit = ConversionHelper.ToBoolean(artikelHelper.Nachweispflicht And 2)
            If oRueckmeldung.SerienNummernPflichtigkeit Then
                oRueckmeldung.SerienNummernCollection = colSerienNr
            End If
            If oRueckmeldung.ChargenPflichtigkeit Then
                oRueckmeldung.ChargenCollection = colChargen
            End If

            ' The stock quantity is derived from the base quantity using the article's
            ' UmrechnungsfaktorLME and stock decimals. If it comes out as 0, nothing is posted and
            ' 0 is returned.
            oRueckmeldung.MengeLager = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(cMengeBasis, artikelHelper.UmrechnungsfaktorLME, False, artikelHelper.DezimalstellenLager, 0)
            oRueckmeldung.MengeBasis = cMengeBasis
            oLagerplatzNach.PlatzHandle = lPlatzId

            'EkPreis
            oRueckmeldung.MittlererEKPreis = _man.MainDevice.Lookup.GetDecimal("MittlererEK", "ELBELORArtikelVarianten", String.Format("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", _man.Id, SqlStrings.ToSqlString(sArtikelnummer), lAuspraegungId))
            cGesamtEkPreisBasis += (oRueckmeldung.MengeBasis * oRueckmeldung.MittlererEKPreis)

            oRueckmeldung.Eingangsdatum = BasicFunctions.AppDate
            oRueckmeldung.Bewegungsdatum = BasicFunctions.AppDate

            oRueckmeldung.CheckSchwebendeBuchung = True
            If Not oRueckmeldung.MengeLager = 0 Then
                oRueckmeldung.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
                AddHandler oRueckmeldung.Message.MessageBox, AddressOf Message_MessageBox

                oRueckmeldung.GarritixProperties.IntegerValues("belnetorLagerJobID") = oLagerJob.JobHandle
                ' When Save fails without any errors, nothing is copied, and the rollback further
                ' down closes the transaction.
                If Not oRueckmeldung.Save(oLagerplatzNach, oLagerplatzVon, oLagerJob, True, False, True, True, False) Then
                    If oRueckmeldung.Errors.Count > 0 Then
                        For Each oApplicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In oRueckmeldung.Errors
                            Errors.Add(oApplicationStateInfoItem)
                        Next
                        If bTransaction Then
                            _man.MainDevice.GenericConnection.RollbackTransaction()
                            bTransaction = False
                        End If
                    End If
                Else
                    If oRueckmeldung.Errors.Count > 0 Then

                        For Each oApplicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In oRueckmeldung.Errors
                            Errors.Add(oApplicationStateInfoItem)
                        Next

                    Else
                        _man.MainDevice.GenericConnection.CommitTransaction()
                        bTransaction = False
                        ' This is the only path that returns a non-zero handle: Save succeeded and
                        ' reported no errors.
                        Return oRueckmeldung.BuchungsHandle

                    End If
                End If


            End If

            If bTransaction Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                bTransaction = False
            End If

            Return 0

        Catch ex As Exception

            If bTransaction Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                bTransaction = False
            End If
            Dim message As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                message = ex.Message
            End If
            ' On an exception, error 25020 goes into the collection's own Errors and the function
            ' returns the default 0.
            Errors.AppendError(25020, message)

        Finally
            Tools.DisposeSemaphore(belegSemaphore)
            Tools.DisposeSemaphore(belegSemaphore2ndTry)
        End Try

    End Function

    ''' <summary>
    ''' Chooses the posting by the configured value: PPS feedback uses the stock quantity and the
    ''' internal order uses the base quantity. Any other value returns 0.
    ''' </summary>
    Private Function processBuchung(ByVal faBelId As Integer, ByVal faBelPosId As Integer, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal platzId As Integer, ByVal mengeLager As Decimal, ByVal mengeBasis As Decimal, ByVal chargen As ChargenEintragCollection, ByVal serienNr As SeriennummernEintragCollection) As Integer
        Dim sDokuFertigung As String = ConversionHelper.ToString(_man.PropertyManager.GetValue(250203919))
        If sDokuFertigung = abaEnum.VAR_PROD_BRARARIX Then
            'Rückmeldung erstellen
            Return processRueckmeldung(faBelId, faBelPosId, artikelnummer, auspraegungId, platzId, mengeLager, chargen, serienNr)
        ElseIf sDokuFertigung = abaEnum.VAR_PROD_INTERNE_FA Then
            'Auf interne Fertigung buchen
            Return processIFAMaterialBuchung(faBelId, artikelnummer, auspraegungId, platzId, mengeBasis, chargen, serienNr)
        End If
    End Function

    ''' <summary>
    ''' Creates and saves one PPS feedback of type 2 for a group from Verarbeiten2 and returns its
    ''' handle, or 0 if Save fails. Errors are copied into Errors in both cases.
    ''' </summary>
    Private Function processRueckmeldung(ByVal lFaBelId As Integer, ByVal lFaBelPosId As Integer, ByVal sArtikelnummer As String, ByVal lAuspraegungId As Integer, ByVal lPlatzId As Integer, ByVal cMenge As Decimal, ByVal colChargen As ChargenEintragCollection, ByVal colSerienNr As SeriennummernEintragCollection) As Integer

        Dim oRueckmeldung As New Rueckmeldung
        Dim oLagerPos As LagerPosition = Nothing

        Dim sMeldung As String

        oRueckmeldung = New Rueckmeldung
        oRueckmeldung.Init(_man)
        oRueckmeldung.RueckmeldungsHandle = 0
        oRueckmeldung.RueckmeldungTyp = 2

        oRueckmeldung.BelegHandle = lFaBelId
        oRueckmeldung.BelegPositionsHandle = lFaBelPosId
        oRueckmeldung.Mitarbeiternummer = _man.Benutzer.Name
        oRueckmeldung.Artikelnummer = sArtikelnummer
        oRueckmeldung.AuspraegungsHandle = lAuspraegungId
        oRueckmeldung.DatumZeitStart = Now
        oRueckmeldung.DatumZeitEnde = Now

        oRueckmeldung.LagerplatzHandle = lPlatzId

        oRueckmeldung.MengeGut = cMenge
        oRueckmeldung.Menge = cMenge

        sMeldung = "MA für PalettenVerarbeiten2 manuelle Erfassung"

        oRueckmeldung.Meldung = sMeldung

        If oRueckmeldung.Lagerplaetze Is Nothing Then
            oRueckmeldung.Lagerplaetze = New LagerPositionCollection
        End If

        If oRueckmeldung.Lagerplaetze.Count = 0 Then
            oLagerPos = New LagerPosition
            oLagerPos.PlatzHandle = lPlatzId

            If oLagerPos.PlatzHandle = 0 Then
                oLagerPos.Kurzbezeichnung = "*"
            Else
                oLagerPos.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(_man, oLagerPos.PlatzHandle)
            End If

            oLagerPos.Menge = cMenge

            oRueckmeldung.Lagerplaetze.Add(oLagerPos, oLagerPos.Kurzbezeichnung)


        ElseIf oRueckmeldung.Lagerplaetze.Count >= 1 Then
            oLagerPos = oRueckmeldung.Lagerplaetze(1)
        End If

        ' Batch and serial obligations are set only when the matching collection is present and
        ' non-empty, and the collections are attached to the bin position.
        If Not colChargen Is Nothing Then
            oRueckmeldung.IstChargenPflichtig = (colChargen.Count > 0)
            oLagerPos.ChargenCollection = colChargen
        Else
            oRueckmeldung.IstChargenPflichtig = False
        End If

        If Not colSerienNr Is Nothing Then
            oRueckmeldung.IstNachweisPflichtig = (colSerienNr.Count > 0)
            oLagerPos.SeriennummernEintraege = colSerienNr
        Else
            oRueckmeldung.IstNachweisPflichtig = False
        End If

        oRueckmeldung.MandantenJahr = BasicFunctions.ManJahr

        If oRueckmeldung.Save(True, True, False) Then

            processRueckmeldung = oRueckmeldung.RueckmeldungsHandle
            If oRueckmeldung.Errors.NumberOfErrors > 0 Then
                oRueckmeldung.Errors.CopyTo(Errors)
            End If
        Else
            oRueckmeldung.Errors.CopyTo(Errors)
            processRueckmeldung = 0
        End If
    End Function

    ''' <summary>
    ''' Each item's key is its CollectionKey, which KeyedCollection uses for Add and for the string
    ''' indexer; a duplicate key makes Add throw.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As PalettenRueckmeldung) As String

        Return item.CollectionKey

    End Function

End Class
