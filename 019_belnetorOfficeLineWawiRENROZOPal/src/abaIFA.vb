' Posts production completions and component withdrawals for an internal production order that is
' linked to a pallet production order. Initialize stores the client and the error list, and Init
' must follow it: Init resolves the internal order, locks stock entry, prepares a receipt position
' for the finished article and can load the component list. Fertigmeldung books one pallet into
' stock, raises the pallet order's actual quantity and lowers the order's remaining quantity.
' MaterialEntnahme reloads the components for a pallet and withdraws them in one transaction,
' while AddMenge and MaterialEntnahme2 grow the loaded component quantities and post them without
' reloading. Exceptions inside the posting methods are caught and recorded in Errors.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

''' <summary>
''' An instance carries one order's state across calls: the order id, the finished article, its
''' remaining quantity, the receipt position and the component list.
''' </summary>
Public Class abaIFA

    Private Const _modulname = "abaInterneFertigungsAuftraege"

    Public WithEvents Msg As Renlarex.OfficeLine.Wawi.Basic.Message
    Private _lagerfunctions As LagerEngine.LagerFunctions
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo

    Private _silentMode As Boolean = True

    ''' <summary>
    ''' Components of the order, kept until the next MaterialEntnahme call reloads them.
    ''' </summary>
    Private _stuecklisten As Collection = New Collection

    ''' <summary>
    ''' Taken by Init through Tools.LockSemaphore under the name "Buchungserfassung Lager". If it
    ''' cannot be taken, Init stops before any document is built.
    ''' </summary>
    Private _semaphoreErfassungLager As Renlarex.Core.MultiUser.Semaphore

    ''' <summary>
    ''' Finished article of the order. FillStueckliste uses it to filter component rows, and
    ''' SaveLagerEntnahme writes it as Referenz on every withdrawal.
    ''' </summary>
    Private _hauptArtikelnummer As String = String.Empty
    ''' <summary>
    ''' Internal order id, resolved in Init from the pallet order's IFBelID. It is the key for every
    ''' query and update on KHKIFAuftraege and KHKIFAuftraegeStuecklisten.
    ''' </summary>
    Private _belID As Int32
    Private _ekBeleg As Beleg
    ''' <summary>
    ''' Receipt position for the finished article. Its MengeBasis holds the current pallet quantity,
    ''' and the component factors are multiplied by it.
    ''' </summary>
    Private _pos As BelegPosition
    Private _vkbEleg As Beleg
    ''' <summary>
    ''' Position on the goods-issue document. It is used only to create component elements through
    ''' InitializeStuecklistenelement.
    ''' </summary>
    Private _vkpOs As BelegPosition

    ''' <summary>
    ''' Remaining base quantity of the order, read in Init and lowered by each completion.
    ''' </summary>
    Private _hauptMenge As Decimal
    Private _ausfuerMenge As Decimal
    Private _hauptLagerfuehrung As Boolean
    Private _hatLagerplatz As Boolean

    Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created on first access, so Errors is never Nothing, even when Initialize was given
            ' Nothing.
            If _errors Is Nothing Then _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo()
            Return _errors
        End Get
    End Property

    Public Property SilentMode As Boolean
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            If Object.Equals(value, _silentMode) Then Return
            _silentMode = value
        End Set
    End Property

    ''' <summary>
    ''' Message.MessageBox nach außen reichen
    ''' </summary>
    Public Overridable Sub Message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        ' Handler that AddHandler attaches to each posting's Message.MessageBox in Fertigmeldung
        ' and SaveLagerEntnahme, so dialogs raised while saving reach the shared handler.
        Integration.BasicFunctions.Message_MessageBox(sender, e)
    End Sub

    ''' <summary>
    ''' Returns False only when no client is given, and then leaves earlier state untouched.
    ''' Otherwise the errors object passed in replaces any earlier one.
    ''' </summary>
    Public Function Initialize(man As Renlarex.OfficeLine.Engine.Mandant, errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, silentMode As Boolean) As Boolean

        If man Is Nothing Then
            Exit Function
        End If

        _man = man
        _silentMode = silentMode
        _errors = errors

        Return True
    End Function

    Public Function Init(faBelID As Integer, mitStuecklisten As Boolean, mitUnterbaugruppen As Boolean) As Boolean
        Dim rs As IGenericRecordset = Nothing
        Try
            ' An id of 0 skips all setup, and Init returns its default False without recording an
            ' error.
            If faBelID <> 0 Then
                Dim sb As New System.Text.StringBuilder
                sb.AppendFormat(" Mandant = {0}", _man.Id)
                sb.AppendFormat(" AND BelID = {0}", faBelID)
                ' The id passed in belongs to the pallet production order. Its IFBelID column
                ' names the internal order that the rest of the class works on.
                _belID = ConversionHelper.ToInt32(_man.MainDevice.Lookup.GetValue("IFBelID", "abaPalettenFertigungsAuftraege", sb.ToString()))
                _hatLagerplatz = Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.AbaceutsPaletten)

                ' When the stock-entry lock fails, Init records error 5006 and returns False
                ' before any document or position exists.
                If Not Tools.LockSemaphore(_man, _semaphoreErfassungLager, "Buchungserfassung Lager", "") Then
                    Init = False
                    Errors.AppendError(5006, StringHelper.ReplaceParameters("$1 '$2' konnte nicht initialisiert werden.", "Object", "abaInterneFA"))
                    Init = False
                    Exit Function
                End If

                Msg = New Renlarex.OfficeLine.Wawi.Basic.Message()

                ' Receipt document for the finished article. Its document type comes from the
                ' goods-receipt type list filtered by Gleichgewichtsstatistik=2.
                _ekBeleg = New Beleg(_man, Erfassungsart.Wareneingangsbuch)
                Dim faList As New Belegarten
                _ekBeleg.SetHandles = False

                Dim JoinedBelegarten As String = Expression.Parse(Belegarten.BelegartenList(_man, Erfassungsart.Wareneingangsbuch, "Gleichgewichtsstatistik=2", False, False, "XXX"), 1)
                _ekBeleg.Initialize(JoinedBelegarten, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                _ekBeleg.A0Konto = "XXX"

                Dim sqlHaupt As New System.Text.StringBuilder

                ' Reads the order header with its article master and variant rows, joined on
                ' client, article and variant. Only the first row is used, and MittlererEK becomes
                ' the position's unit price.
                sqlHaupt.Append("SELECT KHKIFAuftraege.Artikelnummer, KHKIFAuftraege.AuspraegungID, MittlererEK, MengeBasis")
                sqlHaupt.Append(", MengeBasisEinheit, KHKIFAuftraege.Bezeichnung1, Lagerfuehrung")
                sqlHaupt.Append(" FROM KHKIFAuftraege WITH(Readuncommitted)")
                sqlHaupt.Append(" INNER JOIN ELBELORArtikel WITH(Readuncommitted)")
                sqlHaupt.Append(" ON (KHKIFAuftraege.Mandant = ELBELORArtikel.Mandant AND KHKIFAuftraege.Artikelnummer = ELBELORArtikel.Artikelnummer)")
                sqlHaupt.Append(" INNER JOIN ELBELORArtikelVarianten WITH(Readuncommitted)")
                sqlHaupt.Append(" ON (KHKIFAuftraege.Mandant = ELBELORArtikelVarianten.Mandant AND KHKIFAuftraege.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer AND KHKIFAuftraege.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID)")
                sqlHaupt.AppendFormat(" WHERE(BelId = {0} And KHKIFAuftraege.Mandant = {1})", _belID, _man.Id)

                rs = _man.MainDevice.GenericConnection.OpenRecordset(sqlHaupt.ToString, True)
                If Not rs.EOF Then
                    _hauptArtikelnummer = ConversionHelper.ToString(rs.Item("Artikelnummer"))
                    _hauptMenge = ConversionHelper.ToDecimal(rs.Item("MengeBasis"))
                    _hauptLagerfuehrung = ConversionHelper.ToBoolean(rs.Item("Lagerfuehrung"))

                    _pos = New BelegPosition(_ekBeleg)
                    _pos.SetArtikel(ConversionHelper.ToString(rs.Item("Artikelnummer")), ConversionHelper.ToInt32(rs.Item("AuspraegungID")))
                    ' Quantities start at 0 and are set per pallet later. Components that Init
                    ' loads therefore get MengeBasis 0, because their factor is multiplied by this
                    ' 0.
                    _pos.Menge = 0
                    _pos.MengeBasis = 0
                    _pos.Einzelpreis = ConversionHelper.ToDecimal(rs.Item("MittlererEK"))

                    _pos.SetLagerplatzzuordnung(True)
                    If Not _pos.Lagerplatz Is Nothing Then
                        If _pos.Lagerplatz.Count >= 1 Then
                            ' A single location entry takes the position's quantity, which is
                            ' still 0 at this point.
                            If _pos.Lagerplatz.Count = 1 Then
                                With _pos.Lagerplatz(0)

                                    .Menge = _pos.Menge
                                    .MengeBasis = _pos.MengeBasis
                                End With
                            End If

                            ' For each entry with a real location handle, the stored stock is
                            ' fetched and converted with the position's stock-unit factor into
                            ' Bestand. Entries with handle 0 are left as they are.
                            For Each lagerPos As LagerPosition In _pos.Lagerplatz
                                If lagerPos.PlatzHandle > 0 Then
                                    Dim platzBestand As Decimal = LagerEngine.BasicFunctions.GetArtikelLagerplatzBestand(_man, ConversionHelper.ToString(rs.Item("Artikelnummer")), ConversionHelper.ToInt32(rs.Item("AuspraegungID")), lagerPos.PlatzHandle)
                                    lagerPos.Bestand = ArtikelMengen.Transform(platzBestand, _pos.UmrechnungsfaktorLagerME, True, _pos.MengeBasisNks, 0)
                                End If
                            Next
                        End If

                        If _pos.Lagerplatz.Count < 1 Then
                        ElseIf _pos.Lagerplatz.Count = 1 Then
                            ' LagerPos-Collection besteht nur aus einen Lagerplatz mit der Menge 0. Es wird keine Zuordnung zu einem Lagerplatz vorgenommen
                            If _pos.Lagerplatz(0).PlatzHandle = 0 Then
                            Else
                                ' LagerPos-Collection besteht aus mindestens 2 Lagerplätzen
                            End If
                        Else
                        End If
                    End If

                    ' Sets the trade unit to the base unit with factor 1, so Menge and MengeBasis
                    ' hold the same number. Fertigmeldung and MaterialEntnahme rely on this when
                    ' they write the pallet's base quantity into both.
                    _pos.Mengenart = ArtikelMengenart.Handelsmengen
                    _pos.Mengeneinheit = _pos.BasisMengeneinheit
                    _pos.MengeHandelNks = _pos.MengeBasisNks
                    _pos.UmrechnungsfaktorHandelME = 1
                    Init = True
                Else
                    ' When the order has no row, Init records error 5006, closes the recordset and
                    ' returns False. The component list is then not loaded.
                    Errors.AppendError(5006, StringHelper.ReplaceParameters("$1 '$2' konnte nicht initialisiert werden.", "Object", "abaInterneFA"))
                    rs.Close()
                    rs.Dispose()
                    Exit Function
                End If
                rs.Close()
                rs.Dispose()

                If mitStuecklisten Then
                    ' The goods-issue document and position serve only to build component
                    ' elements. FillStueckliste receives an empty workstation here, so
                    ' AddStckToColl assigns no batch at this stage.
                    _vkbEleg = New Beleg(_man, Erfassungsart.Warenausgangsbuch)
                    _vkbEleg.SetHandles = False

                    JoinedBelegarten = Expression.Parse(Belegarten.BelegartenList(_man, Erfassungsart.Warenausgangsbuch, "Gleichgewichtsstatistik=2", False, False, "XXX"), 1)
                    _vkbEleg.Initialize(JoinedBelegarten, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

                    _vkpOs = New BelegPosition(_vkbEleg)

                    FillStueckliste(String.Empty, Date.FromOADate(0), mitUnterbaugruppen)
                End If

            End If
        Catch ex As Exception
            Dim errorText As String

            ' In debug mode the stack trace is appended to the message. Every caught exception is
            ' recorded under code 25020.
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Books one pallet of the finished article into stock. It needs a successful Init, because it
    ''' uses _pos, _belID and _hauptMenge.
    ''' </summary>
    Public Function Fertigmeldung(pal As Palette) As Boolean
        Try
            ' Only pallets with exactly one position are accepted. Any other count records error
            ' 5210 and returns False before anything is posted.
            If pal.Positionen.Count <> 1 Then
                Errors.AppendError(5210, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, Constants.LoadResString(1210)))
                Exit Function
            End If

            Dim palPos As PalettePosition = pal.Positionen(0)

            ' Both quantities take the pallet's base quantity, which is valid because Init set the
            ' conversion factor to 1.
            _pos.MengeBasis = palPos.MengeBasis
            _pos.Menge = palPos.MengeBasis

            ' Makes sure the position has a location entry. The first entry is reused and pointed
            ' at the pallet's location, so the receipt lands where the pallet stands.
            If _pos.Lagerplatz Is Nothing Then
                _pos.Lagerplatz = New LagerPositionCollection
            End If

            Dim lagerPos As LagerPosition

            If _pos.Lagerplatz.Count >= 1 Then
                lagerPos = _pos.Lagerplatz(0)
            Else
                lagerPos = New LagerPosition
                _pos.Lagerplatz.Add(lagerPos, lagerPos.Kurzbezeichnung)
            End If

            lagerPos.Menge = _pos.Menge
            lagerPos.MengeBasis = _pos.MengeBasis
            lagerPos.PlatzHandle = pal.LagerplatzID

            _ausfuerMenge = _hauptMenge

            ' Lagerzugangsbuchung vorbereiten
            ' ------------------------------------------------------------------
            Dim lagerzugang As LagerplatzBuchung
            Dim lagerPlatzAbgang As New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
            Dim lagerplatzZugang As New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
            lagerPlatzAbgang.PlatzHandle = 0

            Dim interneFaBelID As Integer
            Dim memo As String = "Lagerzugang aus Fertigungsauftrag (Fertigmeldung)" & vbNewLine
            memo = Expression.SetParameter(memo, "Interner Fertigungsauftrag", CStr(_belID))
            memo = Expression.SetParameter(memo, "Versandeinheit", pal.Versandeinheit)
            Dim job As LagerJob = Nothing

            Dim lastJobId As Int32

            ' Lagerzugang anlegen
            ' ------------------------------------------------------------------
            job = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
            ' The job is created and saved before the posting, so its JobHandle already exists
            ' when the posting stores it.
            With job
                ' A new job has both handles 0, so a number is drawn from the counter for
                ' ELBELORLagerplatzbuchungenJobs before it is saved.
                If .JobHandle = 0 And .JobHandleNew = 0 Then
                    .JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id)
                End If
                .Erfassungsdatum = Today
                .Benutzer = _man.Benutzer.Name
                .Standardtext = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
                .Memo = memo
                .SaveJob()
                lastJobId = .JobHandle
            End With

            Dim lagerbuchungen As LagerplatzBuchungCollection = Nothing
            If lagerbuchungen Is Nothing Then
                lagerbuchungen = New LagerplatzBuchungCollection
            End If

            ' Converts the pallet into location postings with movement type "ZF" for the pallet's
            ' location. Only the first resulting posting is saved. When the conversion fails, the
            ' method returns False without updating any quantity.
            Dim result As Boolean = PalettenConvertor.ToLagerPlatzBuchungen(_man, lagerbuchungen, pal, "ZF", String.Empty, pal.LagerplatzID,
                                                                            Nothing)

            If result Then
                lagerzugang = lagerbuchungen(0)
                lagerplatzZugang = New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
                ' The target is the pallet's location and the source handle is 0, so the save is a
                ' pure receipt.
                lagerplatzZugang.PlatzHandle = pal.LagerplatzID

                ' Fertigungsauftrag ist nicht lagerplatzbestandrelevant, d.h. es wird keine 
                ' Lagerplatzumbuchung durchgeführt
                lagerPlatzAbgang = New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
                lagerPlatzAbgang.PlatzHandle = 0

                lagerzugang.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
                AddHandler lagerzugang.Message.MessageBox, AddressOf Message_MessageBox

                ' The job handle is stored in a GARRITIX property so the receipt can be traced to its
                ' job.
                lagerzugang.GarritixProperties.IntegerValues("belnetorLagerJobID") = job.JobHandle

                ' When the save fails, its errors are copied into Errors and neither the actual
                ' quantity nor the remaining quantity is changed.
                If Not lagerzugang.Save(lagerPlatzAbgang, lagerplatzZugang, job, False, False, True, True, False) Then
                    If lagerzugang.Errors.Count > 0 Then
                        For Each applicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In lagerzugang.Errors
                            Errors.Add(applicationStateInfoItem)
                        Next
                    End If
                Else
                    Fertigmeldung = True

                    Dim wemenge As Decimal = 0
                    Dim bezug As Decimal = 0
                    Dim sqlfap As New System.Text.StringBuilder

                    sqlfap.AppendFormat("Mandant={0} AND Artikelnummer={1}", _man.Id, SqlStrings.ToSqlString(_pos.Artikelnummer))
                    ' Reads the article's stock-unit factor and decimals. A missing or zero factor
                    ' is replaced by 1, so the conversion of the pallet quantity into the stock
                    ' unit never uses a zero factor.
                    bezug = ConversionHelper.ToDecimal(_man.MainDevice.Lookup.GetValue("UmrechnungsFaktorLME", "ELBELORArtikel", sqlfap.ToString, 0))
                    Dim nks As Int16 = ConversionHelper.ToInt16(_man.MainDevice.Lookup.GetValue("DezimalstellenLager", "ELBELORArtikel", sqlfap.ToString, 0))
                    If bezug = 0 Then bezug = 1
                    wemenge = ArtikelMengen.Transform(_pos.MengeBasis, bezug, False, nks, 0)

                    ' Interner Fertigungsauftrag umgerechnet in ganzzahlig Palettenfertigungsauftrag-ID
                    interneFaBelID = InternerFA2PalettenFAID(_belID)

                    Dim sql As New Text.StringBuilder
                    ' Adds the converted quantity to Istmenge of the pallet order row matched by
                    ' both BelID and IFBelID. ISNULL makes the first completion start from 0.
                    sql.AppendFormat("UPDATE {0}", abaEnum.TABLE_FA_BELEGE_PPS_KEINE)
                    sql.AppendFormat(" SET Istmenge = ISNULL(Istmenge, 0) + {0}", Str(wemenge))
                    sql.AppendFormat(" WHERE Mandant={0} AND BelID={1}", _man.Id, CStr(interneFaBelID))
                    sql.AppendFormat(" AND IFBelID={0}", CStr(_belID))
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                End If

                lagerzugang = Nothing
            End If

            ' The remaining quantities are changed only after the stock receipt has been saved.
            If Fertigmeldung Then
            ' InternerFA anpassen
            Dim sqLagerzugangeuerfassung As New System.Text.StringBuilder
            sqLagerzugangeuerfassung.Append("UPDATE KHKIFAuftraegeStuecklisten SET ")
            ' Str formats the number with a point as decimal separator whatever the culture, so
            ' the SQL literal stays valid. Remaining components are recomputed from the remaining
            ' quantity: order 100, pallet 40, MengeFaktor 2.5 gives (100 - 40) * 2.5 = 150.
            sqLagerzugangeuerfassung.AppendFormat("MengeBasis= ({0} * (KHKIFAuftraegeStuecklisten.MengeFaktor))", Str((_hauptMenge - _pos.MengeBasis)))
            sqLagerzugangeuerfassung.AppendFormat(" WHERE Mandant={0} And BelId={1}", _man.Id, _belID)
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sqLagerzugangeuerfassung.ToString)

            sqLagerzugangeuerfassung = New System.Text.StringBuilder
            sqLagerzugangeuerfassung.Append("UPDATE KHKIFAuftraege SET ")
            ' _hauptMenge is read in Init and lowered after each completion, so each call
            ' computes the remainder from the quantity left by earlier calls.
            sqLagerzugangeuerfassung.AppendFormat("MengeBasis= ({0})", Str((_hauptMenge - _pos.MengeBasis)))
            sqLagerzugangeuerfassung.AppendFormat(" WHERE Mandant={0} And BelId={1}", _man.Id, _belID)
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sqLagerzugangeuerfassung.ToString)
            ' Keeps the in-memory remainder in step with the stored one. An order of 100 with
            ' pallets of 30 gives 70 after the first call and 40 after the second.
            _hauptMenge = _hauptMenge - _pos.MengeBasis
            End If
        Catch ex As Exception
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Withdraws the components needed for one pallet. The pallet quantity must be in _pos before
    ''' FillStueckliste runs, because every component quantity is its factor times _pos.MengeBasis.
    ''' </summary>
    Public Function MaterialEntnahme(pal As Palette, mitUnterbaugruppen As Boolean) As Boolean
        Try
            If pal.Positionen.Count <> 1 Then
                Errors.AppendError(5210, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, Constants.LoadResString(1210)))
                Exit Function
            End If

            Dim palPos As PalettePosition = pal.Positionen(0)

            ' Because the component factors are multiplied by this value, a factor of 0.5 with a
            ' pallet of 40 gives a withdrawal of 20.
            _pos.MengeBasis = palPos.MengeBasis
            _pos.Menge = palPos.MengeBasis

            If _pos.Lagerplatz Is Nothing Then
                _pos.Lagerplatz = New LagerPositionCollection
            End If

            Dim lagerPos As LagerPosition

            If _pos.Lagerplatz.Count >= 1 Then
                lagerPos = _pos.Lagerplatz(0)
            Else
                lagerPos = New LagerPosition
                _pos.Lagerplatz.Add(lagerPos, lagerPos.Kurzbezeichnung)
            End If

            lagerPos.Menge = _pos.Menge
            lagerPos.MengeBasis = _pos.MengeBasis
            lagerPos.PlatzHandle = pal.LagerplatzID

            ' A new issue document and position are built on each call, so component elements
            ' never carry state over from an earlier pallet.
            _vkbEleg = New Beleg(_man, Erfassungsart.Warenausgangsbuch)
            Dim faList As New Belegarten

            Dim JoinedBelegarten As String = Expression.Parse(Belegarten.BelegartenList(_man, Erfassungsart.Warenausgangsbuch, "Gleichgewichtsstatistik=2", False, False, "XXX"), 1)
            _vkbEleg.Initialize(JoinedBelegarten, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

            _vkpOs = New BelegPosition(_vkbEleg)

            ' _stuecklisten is cleared, so each call loads only this pallet's components.
            _stuecklisten = New Collection
            ' The pallet's machine number is passed as the workstation and its production date as
            ' the date. Both are used to find the active batch of batch-managed components.
            FillStueckliste(pal.MaschinenNummer, pal.Herstellungsdatum, mitUnterbaugruppen)

            ' MaterialEntnahme returns True only when SaveLagerEntnahme committed all withdrawals.
            If Not SaveLagerEntnahme() Then Exit Function

            MaterialEntnahme = True
        Catch ex As Exception
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Posts the components already in _stuecklisten without reloading them. It needs a list loaded
    ''' by Init with mitStuecklisten or by an earlier MaterialEntnahme, and it posts whatever
    ''' quantities AddMenge has accumulated.
    ''' </summary>
    Public Function MaterialEntnahme2() As Boolean
        Try
            If Not SaveLagerEntnahme() Then Exit Function

            MaterialEntnahme2 = True
        Catch ex As Exception
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Fertigmeldung lowers _hauptMenge first, but MaterialEntnahme sizes the components from the
    ''' pallet quantity, so each withdrawal matches one pallet, not the remaining quantity.
    ''' </summary>
    Public Function Gesamtfertigmeldung(pal As Palette, mitUnterbaugruppen As Boolean, useOwnStatus As Boolean) As Boolean
        Dim result As Boolean = Fertigmeldung(pal)
        ' AndAlso short-circuits, so the material withdrawal runs only when the completion
        ' posting succeeded; the result is True only if both succeed.
        result = result AndAlso MaterialEntnahme(pal, mitUnterbaugruppen)
        Return result
    End Function

    ''' <summary>
    ''' Fills _stuecklisten from the order's stored component rows. Components of sub-assemblies are
    ''' expanded when mitUnterbaugruppen is set.
    ''' </summary>
    Private Sub FillStueckliste(arbeitsplatz As String, herstellungsdatum As Date, mitUnterbaugruppen As Boolean)
        Dim ifaListestu As New System.Text.StringBuilder

        Dim rs As IGenericRecordset = Nothing
        Dim strsql As New System.Text.StringBuilder

        ifaListestu.AppendFormat(" KHKIFAuftraege.Artikelnummer = {0}", SqlStrings.ToSqlString(_hauptArtikelnummer))
        ifaListestu.AppendFormat("  AND KHKIFAuftraegeStuecklisten.BelId = {0}", _belID)
        ifaListestu.AppendFormat(" AND KHKIFAuftraegeStuecklisten.Mandant = {0}", _man.Id)
        ifaListestu.AppendFormat("  AND ELBELORArtikelVarianten.Mandant = {0}", _man.Id)
        ' The variant row is fixed to AuspraegungID 0, so Lagerbestand and Wiederbeschaffungszeit
        ' come from each component's base variant row.
        ifaListestu.AppendFormat(" AND ELBELORArtikelVarianten.AuspraegungID = 0 AND ELBELORArtikel.Mandant = {0}", _man.Id)

        strsql.Append("SELECT KHKIFAuftraegeStuecklisten.Artikelnummer, KHKIFAuftraegeStuecklisten.AuspraegungID, KHKIFAuftraegeStuecklisten.MengeBasis, KHKIFAuftraegeStuecklisten.MengeBasisEinheit")
        strsql.Append(", KHKIFAuftraegeStuecklisten.MengeFaktor, KHKIFAuftraegeStuecklisten.BelID, ELBELORArtikelVarianten.Lagerbestand, ELBELORArtikelVarianten.Wiederbeschaffungszeit, ELBELORArtikel.Bezeichnung1")
        strsql.Append(", ELBELORArtikel.StuecklistenTyp, ELBELORArtikel.Lagerfuehrung ")
        strsql.Append(" FROM KHKIFAuftraege WITH(ReadUncommitted) ")
        strsql.Append(" INNER JOIN (KHKIFAuftraegeStuecklisten WITH(ReadUncommitted) ")
        strsql.Append(" INNER JOIN ELBELORArtikel WITH(ReadUncommitted) ")
        strsql.Append(" ON KHKIFAuftraegeStuecklisten.Artikelnummer = ELBELORArtikel.Artikelnummer) ")
        strsql.Append(" ON (KHKIFAuftraege.BelID = KHKIFAuftraegeStuecklisten.BelID) AND (KHKIFAuftraege.Mandant = ELBELORArtikel.Mandant) ")
        strsql.Append(" INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) ON (KHKIFAuftraegeStuecklisten.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer) ")
        ' Rows come in Sortierung order, so the collection, and with it the posting order, follows
        ' that order.
        strsql.AppendFormat(" WHERE {0} ORDER BY KHKIFAuftraegeStuecklisten.Sortierung ", ifaListestu.ToString)

        rs = _man.MainDevice.GenericConnection.OpenRecordset(strsql.ToString, True)
        While Not rs.EOF
            ' Assemblies of type 2 are expanded from the article master's parts list using the
            ' order row's MengeFaktor, and the assembly itself is not added. Without
            ' mitUnterbaugruppen a type-2 row is treated like any other component.
            If ConversionHelper.ToInt32(rs.Item("Stuecklistentyp")) = 2 And mitUnterbaugruppen Then
                Stueckliste(ConversionHelper.ToString(rs.Item("Artikelnummer")), ConversionHelper.ToDecimal(rs.Item("MengeFaktor")), arbeitsplatz, herstellungsdatum)
            Else
                ' Only stock-kept components are collected. Components without stock keeping are
                ' skipped and never withdrawn.
                If ConversionHelper.ToBoolean(rs.Item("Lagerfuehrung")) Then
                    AddStckToColl(rs, ConversionHelper.ToString(rs.Item("Artikelnummer")), ConversionHelper.ToInt32(rs.Item("AuspraegungID")), ConversionHelper.ToDecimal(rs.Item("MengeFaktor")), arbeitsplatz, herstellungsdatum)
                Else
                    ' Keine Lagerführung
                End If
            End If

            rs.MoveNext()
        End While
        rs.Close()
        rs.Dispose()
    End Sub

    ''' <summary>
    ''' Merges components by article and variant, so an article used in several places is posted
    ''' once. Factors 1.5 and 0.5 add up to 2, which with a pallet of 40 gives 80.
    ''' </summary>
    Private Sub AddStckToColl(rs As IGenericRecordset, artikel As String, auspr As Int32, mengeFaktor As Decimal, arbeitsplatz As String, herstellungsdatum As Date)
        Dim stck As New BelegStueckliste()

        Dim found As Boolean

        ' The loop reuses stck, so after a match stck is the existing element. Its quantity is
        ' recomputed from the summed factor, not added on.
        For Each stck In _stuecklisten
            If stck.Artikelnummer = artikel And stck.AuspraegungsHandle = auspr Then
                stck.MengeFaktor = Decimal.Add(stck.MengeFaktor, mengeFaktor)
                stck.MengeBasis = Decimal.Multiply(stck.MengeFaktor, _pos.MengeBasis)
                found = True
                Exit For
            End If
        Next

        If found = False Then
            ' A new element is created through the issue position. Its unit price is the variant's
            ' MittlererEK, and the lookup returns 0 when there is no row.
            stck = _vkpOs.InitializeStuecklistenelement(artikel, auspr, mengeFaktor)

            stck.MengeBasis = Decimal.Multiply(mengeFaktor, _pos.MengeBasis)
            stck.Einzelpreis = ConversionHelper.ToDecimal(_man.MainDevice.Lookup.GetValue("MittlererEK", "ELBELORArtikelVarianten WITH(ReadUncommitted)", "Mandant = " & _man.Id & " AND Artikelnummer = " & SqlStrings.ToSqlString(artikel) & " AND AuspraegungID = " & auspr, 0))
            ' Unit, stock and replenishment time are read from the current row of rs, so rs must
            ' still stand on this component's row. In Stueckliste the unit column is the article's
            ' Basismengeneinheit under the alias MengeBasisEinheit.
            stck.MengeneinheitBasis = ConversionHelper.ToString(rs.Item("MengeBasisEinheit"))
            stck.Roherloes = ConversionHelper.ToDecimal(rs.Item("LagerBestand"))
            stck.Kontocode = ConversionHelper.ToInt16(rs.Item("Wiederbeschaffungszeit"))

            _stuecklisten.Add(stck)
        End If

        ' Elements with location assignment get their locations from SetLagerplatzzuordnung.
        ' Otherwise a single location entry takes the element's quantity, which includes any
        ' merged total.
        If stck.HatLagerplatzzuordnung Then
            stck.SetLagerplatzzuordnung()
        Else
            If stck.Lagerplatz.Count = 1 Then
                stck.Lagerplatz(0).MengeBasis = stck.MengeBasis
                stck.Lagerplatz(0).Menge = stck.MengeBasis
            End If
        End If

        'Charge reservieren und Menge eintragen
        If BitOperations.IsTrue(stck.ChargenPflicht, ChargenPflicht.ChargenPflichtig) And Not Info.IsNullOrEmpty(arbeitsplatz) Then
            Dim charge As String
            ' Errors from the reserved-batch lookup are ignored here, so a failed lookup leaves
            ' charge empty and the active batch is used instead.
            On Error Resume Next
            Dim expr As String = " Mandant = " & _man.Id
            expr &= " AND BelId = " & _belID
            expr &= " AND Artikelnummer = " & SqlStrings.ToSqlString(stck.Artikelnummer)
            expr &= " AND AuspraegungID = " & SqlStrings.ToSqlString(stck.AuspraegungsHandle)
            charge = ConversionHelper.ToString(_man.MainDevice.Lookup.GetValue("USER_ReservierteCharge", "KHKIFAuftraegeStuecklisten", expr))
            On Error GoTo 0

            If Info.IsNullOrEmpty(charge) Then
                charge = GetAktiveCharge(stck.Artikelnummer, arbeitsplatz, herstellungsdatum)
            End If

            If Info.IsNullOrEmpty(charge) Then
                ' Fehler
            End If

            ' Replaces the first location's batch list with a single entry for the full
            ' MengeBasis. A merged component therefore ends with one entry holding the merged
            ' total.
            With stck.Lagerplatz(0)
                .ChargenCollection = New ChargenEintragCollection
                Dim newcharge As New ChargenEintrag
                .ChargenCollection.Add(newcharge)

                newcharge.Charge = charge
                newcharge.Menge = stck.MengeBasis
            End With
        End If
    End Sub

    ''' <summary>
    ''' Walks an article's parts list from the article master. Each element gets the factor of its
    ''' parent multiplied by its own Menge.
    ''' </summary>
    Private Sub Stueckliste(artikel As String, mengeFakHaupt As Decimal, arbeitsplatz As String, herstellungsdatum As Date)
        Dim rs As IGenericRecordset = Nothing
        Dim sql As String

        ' Joins each parts-list element to its article and variant on client, element and variant.
        ' This supplies the columns that AddStckToColl reads from rs.
        sql = "SELECT ELBELORArtikelStueckliste.Menge,Element,ELBELORArtikelStueckliste.AuspraegungID AS Auspr, Stuecklistentyp,Lagerbestand, " &
            "ELBELORArtikel.Bezeichnung1, Stueckliste, ELBELORArtikel.Basismengeneinheit AS MengeBasisEinheit," &
            "ELBELORArtikelVarianten.Wiederbeschaffungszeit ," &
            "ELBELORArtikel.Lagerfuehrung " &
            " FROM " &
            "ELBELORArtikelStueckliste WITH(ReadUncommitted) INNER JOIN ELBELORArtikel WITH(ReadUncommitted) ON " &
            "    (ELBELORArtikelStueckliste.Mandant=ELBELORArtikel.Mandant AND " &
            "     ELBELORArtikelStueckliste.Element=ELBELORArtikel.Artikelnummer) " &
            " INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) ON " &
            "    (ELBELORArtikelStueckliste.Mandant=ELBELORArtikelVarianten.Mandant AND " &
            "     ELBELORArtikelStueckliste.AuspraegungID=ELBELORArtikelVarianten.AuspraegungID AND " &
            "     ELBELORArtikelStueckliste.Element=ELBELORArtikelVarianten.Artikelnummer)" &
            " WHERE ELBELORArtikel.Mandant=" & _man.Id & "   AND Stueckliste=" & SqlStrings.ToSqlString(artikel) &
            " ORDER BY Sortierung "

        rs = _man.MainDevice.GenericConnection.OpenRecordset(sql, True)
        While Not rs.EOF
            If ConversionHelper.ToInt16(rs.Item("Stuecklistentyp")) = 2 Then
                ' Sub-assemblies are expanded recursively with multiplied factors: assembly factor
                ' 2 and element Menge 3 give 6. The assembly itself is not added.
                Stueckliste(ConversionHelper.ToString(rs.Item("Element")), Decimal.Multiply(mengeFakHaupt, ConversionHelper.ToDecimal(rs.Item("Menge"))), arbeitsplatz, herstellungsdatum)
            ElseIf ConversionHelper.ToBoolean(rs.Item("Lagerfuehrung")) Then
                AddStckToColl(rs, ConversionHelper.ToString(rs.Item("Element")), ConversionHelper.ToInt32(rs.Item("Auspr")), Decimal.Multiply(mengeFakHaupt, ConversionHelper.ToDecimal(rs.Item("Menge"))), arbeitsplatz, herstellungsdatum)
            Else
                ' Keine Lagerführung
            End If

            rs.MoveNext()
        End While

        rs.Close()
        rs.Dispose()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Withdraws all collected components inside one database transaction. It returns True only
    ''' after the commit.
    ''' </summary>
    Private Function SaveLagerEntnahme() As Boolean
        Dim tranactionActive As Boolean

        Try
            Dim gesamtEk As Decimal
            ' Speichern
            ' **************************************************************
            Dim job As LagerJob = Nothing


            ' With sequential saving enabled, saves are queued through numbered exclusive
            ' semaphores named "Beleg speichern n".
            If _man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = -1 Then
                Dim anz As Int32
                Dim seman As Renlarex.Core.MultiUser.Semaphore
                Dim seman1 As Renlarex.Core.MultiUser.Semaphore
                ' Tries slots 1, 2, 3 and so on until one can be taken. With slots 1 and 2 held,
                ' this caller takes slot 3.
                Do
                    anz += 1
                    seman = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & anz, Renlarex.Core.MultiUser.SemaphoreLockMode.Exclusive)
                Loop While seman.Failed

                ' Then it walks down through the lower slots, retrying every 100 ms until each can
                ' be taken. This caller proceeds only after it has taken slot 1, so earlier
                ' callers go first.
                Do While anz > 1
                    anz -= 1
                    Do
                        Threading.Thread.Sleep(100)
                        seman1 = _man.MultiUserServiceMain.AquireSemaphore("Beleg", "Beleg speichern " & anz, Renlarex.Core.MultiUser.SemaphoreLockMode.Exclusive)
                    Loop While seman1.Failed
                    seman = seman1
                    seman1 = Nothing
                Loop
            End If

            If job Is Nothing Then
                job = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
            End If

            With job
                .Erfassungsdatum = Integration.BasicFunctions.AppDate
                .Benutzer = _man.Benutzer.Name
                .Standardtext = "Buchungen für interne Fertigungsaufträge"
            End With

            ' One transaction spans every withdrawal, so a failing component undoes the components
            ' posted before it.
            _man.MainDevice.GenericConnection.BeginTransaction()
            tranactionActive = True


            ' Lagerabgang anlegen
            Dim lagerplatzAbgang As New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
            Dim lagerplatzZugang As Lagerplatz
            lagerplatzZugang = New Lagerplatz(_man, Integration.BasicFunctions.AppDate)
            ' The target handle is 0, so each save is a pure withdrawal from the component's
            ' location.
            lagerplatzZugang.PlatzHandle = 0

            For Each element As BelegStueckliste In _stuecklisten
                ' Lagerabgang durchführen
                ' ------------------------------------------------------------------
                If Not element.Lagerplatz Is Nothing Then
                    For Each lagerPos As LagerPosition In element.Lagerplatz
                        ' Only entries with a real location handle are posted. Entries with handle
                        ' 0 are skipped.
                        If lagerPos.PlatzHandle > 0 Then
                            Dim lagerabgang As LagerplatzBuchung = New LagerplatzBuchung(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
                            lagerabgang.Bewegungsart = "EF"
                            lagerabgang.Artikelnummer = element.Artikelnummer
                            lagerabgang.AuspraegungsHandle = element.AuspraegungsHandle
                            lagerabgang.ChargenPflichtigkeit = ConversionHelper.ToBoolean(element.ChargenPflicht And ChargenPflicht.ChargenPflichtig)
                            lagerabgang.SerienNummernPflichtigkeit = ConversionHelper.ToBoolean(element.SeriennummernPflicht And ChargenPflicht.ChargenPflichtig)
                            If lagerabgang.SerienNummernPflichtigkeit Then
                                lagerabgang.SerienNummernCollection = lagerPos.SeriennummernEintraege
                            End If
                            If lagerabgang.ChargenPflichtigkeit Then
                                lagerabgang.ChargenCollection = lagerPos.ChargenCollection
                            End If
                            ' Converts the base quantity into the stock unit with the element's
                            ' conversion factor and stock decimals.
                            lagerabgang.MengeLager = ArtikelMengen.Transform(lagerPos.MengeBasis, element.UmrechnungsfaktorLagerME, False, element.MengeLagerNks, 0)
                            lagerabgang.MengeBasis = lagerPos.MengeBasis
                            lagerplatzAbgang.PlatzHandle = lagerPos.PlatzHandle
                            lagerabgang.MittlererEKPreis = element.Einzelpreis

                            gesamtEk += Decimal.Multiply(lagerabgang.MengeBasis, lagerabgang.MittlererEKPreis)

                            lagerabgang.Eingangsdatum = Integration.BasicFunctions.AppDate
                            lagerabgang.Bewegungsdatum = Integration.BasicFunctions.AppDate
                            lagerabgang.Referenz = _hauptArtikelnummer

                            lagerabgang.CheckSchwebendeBuchung = True

                            ' Entries whose stock quantity is 0 are not saved at all.
                            If lagerabgang.MengeLager <> 0 Then
                                lagerabgang.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
                                AddHandler lagerabgang.Message.MessageBox, AddressOf Message_MessageBox
                                ' The job handle is stored in a GARRITIX property so each posting can
                                ' be traced to its job.
                                lagerabgang.GarritixProperties.IntegerValues("belnetorLagerJobID") = job.JobHandle
                                ' When a save fails and reports errors, they are copied into
                                ' Errors, the whole transaction is rolled back and False is
                                ' returned.
                                If Not lagerabgang.Save(lagerplatzAbgang, lagerplatzZugang, job, True, False, True, True, False) Then
                                    If lagerabgang.Errors.Count > 0 Then
                                        For Each applicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In lagerabgang.Errors
                                            Errors.Add(applicationStateInfoItem)
                                        Next
                                        SaveLagerEntnahme = False
                                        If tranactionActive Then
                                            _man.MainDevice.GenericConnection.RollbackTransaction()
                                            tranactionActive = False
                                        End If
                                        Exit Function
                                    End If
                                Else
                                    ' Messages reported by a successful save are also copied into
                                    ' Errors.
                                    If lagerabgang.Errors.Count > 0 Then
                                        For Each applicationStateInfoItem As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem In lagerabgang.Errors
                                            Errors.Add(applicationStateInfoItem)
                                        Next
                                    End If
                                End If
                            End If
                            lagerabgang = Nothing
                        End If
                    Next
                End If
            Next

            ' lagerplatzAbgang is reused for every entry, its handle overwritten each time, and it
            ' is reset here after the last one.
            lagerplatzAbgang.PlatzHandle = 0

            ' Speicherroutine
            _man.MainDevice.GenericConnection.CommitTransaction()
            tranactionActive = False

            SaveLagerEntnahme = True
        Catch ex As Exception
            ' Any exception rolls back an open transaction, so no withdrawal from this call is
            ' kept, and is then recorded as error 25020.
            SaveLagerEntnahme = False
            If tranactionActive Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                tranactionActive = False
            End If
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Increases every loaded component by its factor times mengeBasis. Nothing is posted until
    ''' MaterialEntnahme2 or SaveLagerEntnahme runs.
    ''' </summary>
    Public Sub AddMenge(mengeBasis As Decimal, mitUnterbaugruppen As Boolean, arbeitsplatz As String, herstellungsdatum As Date)
        Try

            Dim stck As BelegStueckliste

            For Each stck In _stuecklisten
                AddMengeStck(stck, mengeBasis, mitUnterbaugruppen, arbeitsplatz, herstellungsdatum)
            Next
        Catch ex As Exception
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally
        End Try
    End Sub

    Public Sub AddMengeStck(stck As BelegStueckliste, mengeBasis As Decimal, mitUnterbaugruppen As Boolean, arbeitsplatz As String, herstellungsdatum As Date)
        Dim charge As String = String.Empty
        Try

            ' A type-2 element with mitUnterbaugruppen passes the quantity on to its own
            ' sub-elements, multiplied by its factor.
            If stck.Stuecklistentyp = 2 And mitUnterbaugruppen Then
                For i As Int32 = 0 To stck.Stuecklisten.Count - 1
                    Dim unterstueckliste As BelegStueckliste = stck.Stuecklisten.ItemByIndex(i)
                    AddMengeStck(unterstueckliste, Decimal.Multiply(stck.MengeFaktor, mengeBasis), mitUnterbaugruppen, arbeitsplatz, herstellungsdatum)
                Next
            Else
                ' The quantity is added, not replaced. A factor of 2.5 with 40 added to an
                ' existing 100 gives 200.
                stck.MengeBasis = Decimal.Add(Decimal.Multiply(stck.MengeFaktor, mengeBasis), stck.MengeBasis)
                ' Expects a location entry at index 0 and keeps it equal to the element's total.
                With stck.Lagerplatz(0)
                    .MengeBasis = stck.MengeBasis
                    .Menge = stck.MengeBasis
                End With

                ' Chargenpflichtige Artikelpositionen müssen eine Charge aufweisen
                If BitOperations.IsTrue(stck.ChargenPflicht, ChargenPflicht.ChargenPflichtig) Then
                    Dim isFound As Boolean = False

                    If stck.Lagerplatz.Item(0).ChargenCollection Is Nothing Then
                        stck.Lagerplatz.Item(0).ChargenCollection = New ChargenEintragCollection()
                    End If

                    ' Errors from the reserved-batch lookup are swallowed, so the method falls
                    ' back to the active batch for the workstation and date.
                    Try
                        Dim expr As String = " Mandant = " & _man.Id
                        expr &= " AND BelId = " & _belID
                        expr &= " AND Artikelnummer = " & SqlStrings.ToSqlString(stck.Artikelnummer)
                        expr &= " AND AuspraegungID = " & SqlStrings.ToSqlString(stck.AuspraegungsHandle)
                        charge = ConversionHelper.ToString(_man.MainDevice.Lookup.GetValue("USER_ReservierteCharge", "KHKIFAuftraegeStuecklisten", expr))
                    Catch ex As Exception
                    End Try

                    If String.IsNullOrEmpty(charge) Then
                        charge = GetAktiveCharge(stck.Artikelnummer, arbeitsplatz, herstellungsdatum)
                    End If

                    If Not Info.IsNullOrEmpty(charge) And Not stck.Lagerplatz.Item(0).ChargenCollection Is Nothing Then
                        ' When a batch entry with the same batch already exists, only this call's
                        ' share is added to it. A factor of 2 with 10 added turns 40 into 60.
                        For Each eintrag As ChargenEintrag In stck.Lagerplatz.Item(0).ChargenCollection
                            If eintrag.Charge = charge Then
                                isFound = True
                                eintrag.Menge = Decimal.Add(eintrag.Menge, Decimal.Multiply(mengeBasis, stck.MengeFaktor))
                                Exit For
                            End If
                        Next

                        If Not isFound Then
                            ' An unmatched batch gets a new entry beside the earlier ones,
                            ' holding this call's quantity.
                            Dim eintrag As ChargenEintrag = New ChargenEintrag()
                            stck.Lagerplatz.Item(0).ChargenCollection.Add(eintrag)
                            eintrag.Charge = charge
                            eintrag.Menge = Decimal.Multiply(mengeBasis, stck.MengeFaktor)
                        End If
                    Else
                        ' When no batch is found, warning 1216 names the article. The quantity has
                        ' already been added, but no batch entry is recorded for this call.
                        Errors.AppendWarning(1216, StringHelper.ReplaceString(Constants.LoadResString(1216), stck.Artikelnummer))
                    End If
                End If
            End If
        Catch ex As Exception
            Dim errorText As String

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorText = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errorText = ex.Message
            End If

            Errors.AppendError(25020, errorText)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Findet die aktive Charge in der Historie
    ''' </summary>
    ''' <param name="artikelnummer">Artikelnummer</param>
    ''' <param name="arbeitsplatz">Arbeitsplatz in welchem die Charge aktiv war</param>
    ''' <param name="herstellungsdatum">Datum an dem die Charge aktiv war</param>
    Private Function GetAktiveCharge(artikelnummer As String, arbeitsplatz As String, herstellungsdatum As Date) As String
        Dim rs As IGenericRecordset = Nothing
        Dim charge As String = String.Empty

        ' Without a workstation no batch can be active, so an empty string is returned and the
        ' database is not queried.
        If Info.IsNullOrEmpty(arbeitsplatz) Then
            Return String.Empty
        End If

        ' TOP 1 with BeginnDatum <= date and descending order picks the latest batch that started
        ' on or before the production date for this workstation.
        Dim sql As String = "SELECT TOP 1 Charge FROM abaAktiveChargen WITH(ReadUncommitted)"

        Dim where As String = " Mandant = " & _man.Id
        where &= " AND Artikelnummer = " & SqlStrings.ToSqlString(artikelnummer)
        where &= " AND Arbeitsplatz = " & SqlStrings.ToSqlString(arbeitsplatz)
        where &= " AND BeginnDatum <= " & DateTimeHelper.DateToAdo(herstellungsdatum, True)

        sql &= " WHERE " & where
        sql &= " ORDER BY BeginnDatum DESC"

        rs = _man.MainDevice.GenericConnection.OpenRecordset(sql, False)
        ' Only the first row is read. An empty result leaves the empty string.
        If rs.BOF = False And rs.EOF = False Then
            charge = ConversionHelper.ToString(rs.Item("Charge"))
        End If
        rs.Close()
        rs.Dispose()

        Return charge
    End Function

    ''' <summary>
    ''' Findet die Palettenfertigungsauftrag-ID anhand der internen Fertigungsauftrag-ID
    ''' </summary>
    Private Function InternerFA2PalettenFAID(ifbElID As Integer) As Int32
        ' Inverse of the lookup in Init: finds the pallet order whose IFBelID is the given
        ' internal order. The lookup's default of 0 is returned when no row matches.
        On Error GoTo 0

        ' When Info.IsNullOrEmpty reports the id as empty, the function returns the Int32 default
        ' 0 without querying.
        If Info.IsNullOrEmpty(ifbElID) Then
            Exit Function
        End If

        Dim filter As String = "(Mandant = " & _man.Id & ")"
        filter &= " AND (IFBelID = " & ifbElID & ")"
        Return ConversionHelper.ToInt32(_man.MainDevice.Lookup.GetValue("BelID", abaEnum.TABLE_FA_BELEGE_PPS_KEINE, filter, 0))
    End Function

End Class
