' Turns a prepared MDE document into PPS Rueckmeldung or GesamtRueckmeldung objects, saves them,
' and can end the FA documents involved. Initialize runs first: it derives FaBelID from
' Empfaenger, completes storage IDs and FA references, decides whether FAs come from pallets
' (_useFaByPalette) and collects the FAs to end. Prepare then sends every MDE position through
' AddPosition, which fills Rueckmeldungen. InitBeleg stores the add-in that SaveBeleg passes on.
' SaveBeleg (or Execute, without transaction or status) saves the list through SaveRueckmeldungen,
' updates status, runs GARRITIX, ends the collected FAs and commits or rolls back. The status and
' protocol are written in its Finally block.
Imports System.Text

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Imports belnetor.Sage100.Integration.Reservierung
Imports belnetor.Sage100.Integration.Lager
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' Erzeugen von PPS Belegen, via MDE.
''' </summary>
''' <remarks></remarks>
Public Class MdeBuildPps
    Inherits MdeBuildBase

#Region "Events"

    ''' <summary>
    ''' New Task MeterInit executed. Progress-Init EventArgs.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)

    ''' <summary>
    ''' Task MeterUpdate executed.
    ''' </summary>
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)

    ''' <summary>
    ''' Task MeterRemove executed.
    ''' </summary>
    Public Event MeterRemove As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Task Status setzen. Tag = TaskID
    ''' </summary>
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)

    ''' <summary>
    ''' Task Status zurücksetzen.
    ''' </summary>
    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region

#Region "Member"

    Private Const _modulname As String = "MdeBuildPps"

    ''' <summary>
    ''' Holds the add-in given to InitBeleg; SaveBeleg passes it to SaveRueckmeldungen, while
    ''' Execute passes Nothing instead, so InitBeleg must precede SaveBeleg for the add-in to
    ''' arrive.
    ''' </summary>
    Private _addInPPS As Object
    ''' <summary>
    ''' Only Initialize sets this, and only to True, when every pallet it scanned already had a
    ''' production order number. AddPositionRueckmeldung then builds one feedback per pallet from
    ''' that pallet's order, instead of one per reference from faBelId. Initialize must therefore
    ''' run before Prepare, or every position uses the reference path.
    ''' </summary>
    Private _useFaByPalette As Boolean

#End Region

    ''' <summary>
    ''' Initialisieren des MdeBausteins (sprach-abhängige Bezeichnungen zuweisen, Sucheinstellungen laden, Varianten initialisieren, etc.).
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Prepare()
        ' Member initalisieren.
        MdeBelegVorbereiten()
        ' MDE Positionen anlegen.
        For Each mdePos As MdeBelegPosition In Me.MdeBeleg.MdePositionenAll
            ' The Boolean result is not evaluated here; a failing position shows up only through
            ' the 5403 entries AddPositionRueckmeldung writes into Me.Errors and the position's
            ' own Errors.
            Me.AddPosition(mdePos)
        Next
    End Sub

    ''' <summary>
    ''' Ausführen des MDE Bausteines.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Execute()
        ' Entries SaveRueckmeldungen appends for failed saves go to Me.Errors. No own
        ' transaction, no status update and no protocol here, and the orders are only
        ' closed when all feedbacks were saved.
        If SaveRueckmeldungen(Nothing, Me.Errors, Me.AutoVerarbeiten) Then
            ' Wenn definiert, FA beenden.
            executeFaBeenden()
        End If
    End Sub

    ''' <summary>
    ''' The loading (VerladungVK) branches of SaveBeleg and updateStatusAndProtokoll use its Beleg
    ''' for the process check, Calculate/Save, the status update and the protocol amounts.
    ''' </summary>
    Private _buildAbf As MdeBuildAbfBelege

    ''' <summary>
    ''' Zugriff auf das tatsächliche Beleg-Objekt (OfficeLineBaustein).
    ''' </summary>
    Public ReadOnly Property Beleg() As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
        Get
            ' Without an _buildAbf object there is no underlying document, so callers must expect
            ' Nothing.
            If _buildAbf IsNot Nothing Then
                Return _buildAbf.Beleg
            Else
                Return Nothing
            End If
        End Get
    End Property

#Region "Initialize"

    ''' <summary>
    ''' Created on first access. AddPositionRueckmeldung appends one MDEWrapperItem per feedback,
    ''' pairing it with its MDE position (Parent) and reference (ParentSub). SaveRueckmeldungen and
    ''' UpdateBelegStatusRM later walk the list in insertion order.
    ''' </summary>
    Private _rueckmeldungen As List(Of MDEWrapperItem)

    ''' <summary>
    ''' Liste der aufgezeichneten Rückmeldungen.
    ''' </summary>
    Public ReadOnly Property Rueckmeldungen() As List(Of MDEWrapperItem)
        Get
            If _rueckmeldungen Is Nothing Then
                _rueckmeldungen = New List(Of MDEWrapperItem)
            End If

            Return _rueckmeldungen
        End Get
    End Property


    ''' <summary>
    ''' FA BelIDs that addToFaBeenden collected, without duplicates, during Initialize;
    ''' executeFaBeenden walks them after the save.
    ''' </summary>
    Private _faBelegeEnd As List(Of Integer)

    ''' <summary>
    ''' Liste der Fertigungsaufträge, welche bei der Mde-Verarbeitung beendet werden können.
    ''' </summary>
    Public ReadOnly Property FertigungsauftraegeBeenden() As List(Of Integer)
        Get
            If _faBelegeEnd Is Nothing Then
                _faBelegeEnd = New List(Of Integer)
            End If

            Return _faBelegeEnd
        End Get
    End Property

    ''' <summary>
    ''' Initialisierung der Klasse.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="belegjahr"></param>
    ''' <param name="mdeBeleg"></param>
    ''' <returns>True->OK. False->Fehler beim initialisieren.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        ' Clearing first means the error checks at the end of Initialize only see entries produced
        ' by this run.
        Me.Errors.Clear()

        ' A failing base initialization does not stop here: all steps below still run, and the
        ' result is only combined into the final Return.
        Dim ret As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        ' prüfen ob Mde.Empfänger vorhanden und als FaBelId übernehmen, wenn ReferenzBelege verwendet wird.
        If Not String.IsNullOrEmpty(mdeBeleg.Empfaenger) AndAlso mdeBeleg.FaBelID = 0 Then mdeBeleg.FaBelID = ConversionHelper.ToInt32(mdeBeleg.Empfaenger)
        ' The same Empfaenger-to-FaBelID rule is applied to the prepared copy, because the AR
        ' loops and the reference check below read that copy rather than the mdeBeleg parameter.
        If Not String.IsNullOrEmpty(Me.MdeBelegHelper.VorbereiteterMdeBeleg.Empfaenger) AndAlso Me.MdeBelegHelper.VorbereiteterMdeBeleg.FaBelID = 0 Then Me.MdeBelegHelper.VorbereiteterMdeBeleg.FaBelID = ConversionHelper.ToInt32(Me.MdeBelegHelper.VorbereiteterMdeBeleg.Empfaenger)

        'Bei Arbeitsrückmeldung herkunftslager übertragen
        If MdeBasicFunctions.glPPSRueckmeldungsTyp(mdeBeleg.Belegkennzeichen) = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR Then
            ' For an AR, whichever of LagerplatzID and HerkunftsLPKennung is zero is filled from
            ' the other. For example, LagerplatzID 12 with HerkunftsLPKennung 0 gives 12 for both.
            ' When both are set or both are zero, nothing changes.
            Dim mdePoss As MdePositionen = Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen
            For Each mdePos As MdeBelegPosition In mdePoss
                ' Beide Lagerkennungen gültig.
                If mdePos.LagerplatzID <> 0 AndAlso mdePos.HerkunftsLPKennung = 0 Then
                    mdePos.HerkunftsLPKennung = mdePos.LagerplatzID
                ElseIf mdePos.HerkunftsLPKennung <> 0 AndAlso mdePos.LagerplatzID = 0 Then
                    mdePos.LagerplatzID = mdePos.HerkunftsLPKennung
                End If
            Next
        End If

        'Beim Versemerk Material PosRef anpassen.
        If Me.MitPaletten Then
            ' With pallets on an AR, article references of type "FA" or with no type get a missing
            ' FA filled in, first from the prepared document's FaBelID and otherwise from the
            ' pallets.
            If MdeBasicFunctions.glPPSRueckmeldungsTyp(Me.MdeBelegHelper.VorbereiteterMdeBeleg.Belegkennzeichen) = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR Then
                Dim mdePoss As MdePositionen = Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen
                For Each mdePos As MdeBelegPosition In mdePoss
                    If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                        Continue For
                    End If
                    For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                        If mdePosRef.ReferenzTyp = "FA" OrElse Info.IsNullOrEmpty(mdePosRef.ReferenzTyp) Then
                            'ReferenzTyp wird vom DM im nachhinein gesetzt.
                            If mdePosRef.ReferenzBelId <= 0 And mdePosRef.ReferenzBelPosId <= 0 Then mdePosRef.ReferenzBelId = Me.MdeBelegHelper.VorbereiteterMdeBeleg.FaBelID
                            ' Checked again after FaBelID was applied: the pallet lookup only runs
                            ' when the document's FaBelID was also zero or less, so the reference
                            ' still has neither BelID nor BelPosID.
                            If mdePosRef.ReferenzBelId <= 0 And mdePosRef.ReferenzBelPosId <= 0 Then
                                'PPS-FA aus Versandeinheit suchen und als neue Referenz mitgeben.
                                For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                                    Dim faBelId As Integer = 0
                                    Dim faBelPosId As Integer = 0
                                    ' Without a loaded PalettePosition, the target FA is read from
                                    ' abaPalettenPos by client, Versandeinheit, Belegjahr and
                                    ' StID. Two separate lookups share the same filter, and
                                    ' ReadUnCommitted lets them see rows that are not yet
                                    ' committed.
                                    If mdePosRefPal.PalettePosition Is Nothing Then
                                        Dim where As String = String.Format("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}", man.Id, SqlStrings.ToSqlString(mdePosRefPal.Versandeinheit), mdePosRefPal.Belegjahr, mdePosRefPal.StID)
                                        faBelId = man.MainDevice.GenericConnection.Lookup.GetInt32("ZielFaBelID", "abaPalettenPos WITH (ReadUnCommitted)", where)
                                        faBelPosId = man.MainDevice.GenericConnection.Lookup.GetInt32("ZielFaBelPosID", "abaPalettenPos WITH (ReadUnCommitted)", where)
                                    Else
                                        faBelId = mdePosRefPal.PalettePosition.ZielFaBelID
                                        faBelPosId = mdePosRefPal.PalettePosition.ZielFaBelPosID
                                    End If

                                    ' The first pallet with any target wins, and each ID only
                                    ' replaces the reference when it is above zero. For example,
                                    ' faBelId 0 with faBelPosId 7 sets just ReferenzBelPosId to 7,
                                    ' and still ends the search.
                                    If faBelId > 0 Or faBelPosId > 0 Then
                                        'Only from first.
                                        If faBelId > 0 Then mdePosRef.ReferenzBelId = faBelId
                                        If faBelPosId > 0 Then mdePosRef.ReferenzBelPosId = faBelPosId
                                        If Info.IsNullOrEmpty(mdePosRef.ReferenzTyp) Then mdePosRef.ReferenzTyp = "FA"
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next

                Next
            End If
        End If

        ' wenn ein mde-Sammelbeleg verarbeitet wird, sind die benötigten FA bereits im Vorbereiteten Beleg enthalten
        If mdeBeleg.IstSammelbeleg Then
            ' A Sammelbeleg returns before the FA check, so no FA is validated or queued for
            ' ending and _useFaByPalette stays False; InitBeleg later takes the FA from
            ' ReferenzBelId.
            Return ret And Me.Errors.Count = 0
        End If

        ' FA Bestimmen, welche beendet werden.
        Dim ueberschreiben As Boolean = False

        ' wenn kein generischer Fertigungsauftrag angegeben wurde, die Positionen auf vorhandene Paletten prüfen. Es muss dann nur ein Fertigungsauftrag
        ' hinterlegt werden, wenn die Versandeinheit bereits im Lager gebucht wurde.
        If mdeBeleg.FaBelID <= 0 Then
            ' Pallet scan over the article positions. Each pallet with a production order sets the
            ' flag and queues that order; the first pallet without one sets False and leaves all
            ' three loops. The result is True only if at least one pallet was seen and all seen
            ' had an order. For example, orders 501, 502 give True; 501 then 0 gives False, with
            ' 501 still queued.
            For Each pos As MdeBelegPosition In mdeBeleg.MdePositionen
                If Not pos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    Continue For
                End If
                For Each mdePosRef As MdePositionReferenz In pos.MdePosReferenzen
                    For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                        Dim pal As Integer = 0
                        ' When no Palette object is loaded, ProdAuftragNr is read from abaPaletten
                        ' by client, Versandeinheit and Belegjahr; unlike the position lookup
                        ' above, StID is not part of this filter.
                        If mdePosRefPal.Palette Is Nothing Then
                            Dim where As String = String.Format("Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2}", man.Id, SqlStrings.ToSqlString(mdePosRefPal.Versandeinheit), mdePosRefPal.Belegjahr)
                            pal = man.MainDevice.GenericConnection.Lookup.GetInt32("ProdAuftragNr", "abaPaletten WITH (ReadUnCommitted)", where)
                        Else
                            pal = mdePosRefPal.Palette.ProdAuftragNummer
                        End If
                        If pal > 0 Then
                            ueberschreiben = True
                            addToFaBeenden(pal)
                        Else
                            ueberschreiben = False
                        End If
                        If Not ueberschreiben Then Exit For
                    Next
                    If Not ueberschreiben Then Exit For
                Next
                If Not ueberschreiben Then Exit For
            Next
            ' Pallet mode is switched on only by a fully successful scan; a False result leaves
            ' the previous value untouched.
            If ueberschreiben Then _useFaByPalette = True

            ' Fertigungsauftrag kann nur beendet werden, wenn dieser korrekt benannt worden ist.
            If Not _useFaByPalette Then
                ueberschreiben = False
                For Each pos As MdeBelegPosition In Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen
                    If Not pos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                        Continue For
                    End If
                    For Each mdePosRef As MdePositionReferenz In pos.MdePosReferenzen
                        If mdePosRef.ReferenzTyp = "FA" AndAlso mdePosRef.ReferenzBelId > 0 Then
                            Dim where As New StringBuilder
                            where.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id, mdePosRef.ReferenzBelId)
                            ueberschreiben = man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "ELBELORPpsFaBelege", where.ToString)
                            If ueberschreiben Then addToFaBeenden(mdePosRef.ReferenzBelId)
                        Else
                            ueberschreiben = False
                        End If
                        If Not ueberschreiben Then Exit For
                    Next
                    If Not ueberschreiben Then Exit For
                Next
            End If
        Else
            Dim where As New StringBuilder
            where.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id, mdeBeleg.FaBelID)
            ' An explicit FA is only checked for existence in ELBELORPpsFaBelege of this client.
            ueberschreiben = man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "ELBELORPpsFaBelege", where.ToString)
        End If

        ' In the pallet and reference cases the FAs are already queued, and the document's own
        ' FaBelID is added only if it is above zero. Otherwise error 5507 is raised, quoting
        ' FaBelID, for example "0" when nothing was given, and Initialize returns False at once.
        If ueberschreiben Then
            If Me.MdeBeleg.FaBelID > 0 Then addToFaBeenden(Me.MdeBeleg.FaBelID)
        Else
            ' prüfung der FA, da order immer aus dem MDE eingelesen wird.
            Me.Errors.AppendError(5507, String.Format(My.Resources.errFAUngueltig, CStr(mdeBeleg.FaBelID)), False)
            Return False
        End If


        ' Unlike the Sammelbeleg exit above, which tests Count, this result tests NumberOfErrors.
        Return ret And Me.Errors.NumberOfErrors = 0
    End Function

    ''' <summary>
    ''' Initialisieren f&#252;r das Anlegen des tats&#228;chlichen Beleg-Objektes.
    ''' </summary>
    ''' <returns>
    ''' Boolean. True: OK; False: Initialisierung fehlgeschlagen.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function InitBeleg(ByRef addIn As Object) As Boolean
        ' The Catch only logs into Me.Errors and has no Return, so an exception makes the function
        ' yield False, the Boolean default.
        Try

            Dim okay As Boolean = True
            ' Kept for SaveBeleg, which hands it to SaveRueckmeldungen.
            Me._addInPPS = addIn

            ' PPS-FA bestimmen.
            If Me.MdeBeleg.IstSammelbeleg Then
                ' For a Sammelbeleg the FA comes from the base ReferenzBelId and is stored as both
                ' reference and FaBelID, replacing anything Initialize derived.
                Me.MdeBeleg.ReferenzBelId = Me.ReferenzBelId
                Me.MdeBeleg.FaBelID = Me.ReferenzBelId

                Dim hkid As Integer = 0
                ' Finds the sales ("VK") document that caused this FA; the recipient, process and
                ' order data below are only taken over when such an ID above zero exists.
                hkid = MdeBasicFunctions.FaGetVerursacherID(Me.Man, Me.MdeBeleg.FaBelID, "VK")

                If hkid > 0 Then
                    Dim vkMatchcode As String = ""
                    Dim vkVorgangs As Integer = 0
                    Dim vkReferenzZeichen As String = ""
                    Dim vkReferenzNr As String = ""
                    Dim where As New System.Text.StringBuilder()

                    where.AppendFormat("(Mandant = {0}) AND (BelID = {1})", Me.Man.Id, hkid)
                    ' Recipient matchcode and process ID of that sales document are read with
                    ' empty-string and 0 defaults, so a missing row yields the empty-matchcode
                    ' error below rather than an exception.
                    vkMatchcode = Me.Man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", "KHKVKBelege", where.ToString, "")
                    vkVorgangs = Me.Man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKVKBelegeVorgaenge", where.ToString, 0)

                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(vkMatchcode) Then
                        ' A refused recipient throws; the Catch logs it and InitBeleg returns
                        ' False.
                        If Not Me.MdeBeleg.SetEmpfaenger(vkMatchcode) Then
                            Throw New OfficeLineException("Beleginitialisierung abgebrochen.")
                        End If
                        ' The sales process ID only replaces VorgangID when that is still 0 or -1,
                        ' so a process already set on the MDE document wins.
                        If vkVorgangs > 0 And (Me.MdeBeleg.VorgangID = 0 Or Me.MdeBeleg.VorgangID = -1) Then Me.MdeBeleg.VorgangID = vkVorgangs
                    Else
                        ' A missing recipient only records error 5532; the code continues, and the
                        ' error count check below then makes InitBeleg return False.
                        Me.Errors.AppendError(5532, String.Format(My.Resources.errReferenzbelegFehlt, Me.MdeBeleg.Referenznummer, Me.ReferenzBelId))
                    End If

                    'Referenzbeleg der auszuliefernden Fertigung
                    where = New System.Text.StringBuilder()
                    ' The order number (Referenznummer) and delivery date of the same sales
                    ' document are copied into Bestellnummer and Liefertermin of the MDE document.
                    where.AppendFormat("(Mandant = {0}) AND (BelID = {1})", Man.Id, hkid)
                    vkReferenzZeichen = Man.MainDevice().GenericConnection.Lookup.GetString("Referenzzeichen", "KHKVKBelege", where.ToString, "")
                    vkReferenzNr = Man.MainDevice().GenericConnection.Lookup.GetString("Referenznummer", "KHKVKBelege", where.ToString, "")
                    Me.MdeBeleg.Bestellnummer = vkReferenzNr
                    Me.MdeBeleg.Liefertermin = Man.MainDevice().GenericConnection.Lookup.GetDateTime("Liefertermin", "KHKVKBelege", where.ToString)

                End If
            End If

            ' Status und Fehler gegenüberstellen und entscheiden, welche Kennzeichen gesetzt werden sollen
            If Me.MdeBeleg.istFehler Or Me.Errors.Count > 0 Then
                ' When the document is flagged as failed but no message exists, a generic 5400
                ' entry is added so the caller always gets a reason with the False.
                If Me.Errors.Count = 0 Then
                    Dim err As String = "PPS-Beleg initialisieren fehlgeschlagen."
                    Me.Errors.AppendError(5400, err, False)
                End If

                Return False
            End If

            Return True

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        End Try
    End Function

    ''' <summary>
    ''' MdeBelegarten des Kunden verarbeiten. ZB: Positionen nur im Fehlerfall beachten.
    ''' </summary>
    ''' <param name="mdePos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddPosition(ByVal mdePos As MdeBelegPosition) As Boolean
        ' Only PPS feedback document kinds are handled. Non-article positions there are accepted
        ' without creating anything, and any other document kind returns False.
        If MdeBelegarten.MdeBelegartIstPpsRueckmeldung(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
            If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                Return AddPositionRueckmeldung(mdePos)
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Initialisieren der Rückmeldepositionen.
    ''' </summary>
    ''' <param name="mdePos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddPositionRueckmeldung(ByVal mdePos As MdeBelegPosition) As Boolean
        Dim hasError As Boolean
        Try
            ' Debug.Print is compiled only into debug builds, so these trace lines cost nothing in
            ' release.
            Debug.Print(String.Format("{0} Methode '{1}' für StuecklistenTyp '{2}' aufgerufen.", mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "AddPositionRueckmeldung", mdePos.StuecklistenTyp))

            hasError = False

            Dim rm As Rueckmeldung
            Dim rmG As GesamtRueckmeldung
            Dim appErrors As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            Dim faBelId As Integer

            ' In pallet mode faBelId stays 0, because each pallet supplies its own production
            ' order later.
            If Not _useFaByPalette Then faBelId = Me.MdeBeleg.FaBelID

            ' Rumpfrückmeldung = +1
            Dim pr As MdeEnum.PPS_RUECK_TYPEN
            ' The sign is -1 for AR and +1 for FM, GFM and GFM2. Further down it only decides
            ' whether the pallets are booked as in stock (sign above zero).
            Dim sgn As Short = 0

            ' Jede PosReferenz wird als ordentliche Rückmeldung geführt.
            Dim palLagerId As Integer = 0
            Dim ppsRueckTyp As String = String.Empty
            Dim lagerplatzIdLocal As Integer = 0
            Dim msg As String

            ' RM-Initialisierung
            ' -------------------------------------------------------
            If Not hasError Then
                ' ... Rückmeldungstyp prüfen.
                pr = MdeBasicFunctions.glPPSRueckmeldungsTyp(Me.MdeBeleg.Belegkennzeichen)
                ' An unknown feedback type throws 5506; the Catch at the end logs the exception
                ' into Me.Errors and the position returns False.
                Select Case pr

                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR 'AR Arbeitsrückmeldung = -1
                        sgn = -1

                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM 'FM Fertigmeldung = 1
                        sgn = 1

                        If Not mdePos.LagerplatzID = 0 Then mdePos.LagerplatzID = mdePos.LagerplatzID

                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM 'GFM Gesamtfertigmeldung = 1
                        sgn = 1

                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2 'Gesamtfertigmeldung 2.0
                        sgn = 1

                    Case Else
                        hasError = True
                        msg = String.Format(My.Resources.errInvalidRueckmeldungstyp, Me.MdeBeleg.Belegkennzeichen)
                        appErrors.AppendError(5506, msg)
                        Throw New OfficeLineException(5506, msg)
                End Select
            End If


            ' Positionen initialisieren.
            ' ---------------------------------------------------------
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                ' Once a reference fails, all remaining references of this position are skipped,
                ' including their pallet stock updates.
                If hasError Then Exit For

                ' Keine Menge -> Überspringen
                If mdePosRef.MengeBasis = 0 Then Continue For

                ' FertigungsauftragsNummer ermitteln.
                If Me.MdeBeleg.FaBelID <= 0 AndAlso Not _useFaByPalette Then
                    ' faBelId is not reset between references. For example, a reference with FA
                    ' 300 followed by one without a type makes both use 300, and before any FA
                    ' reference the document's FaBelID is used.
                    If mdePosRef.ReferenzTyp = "FA" AndAlso mdePosRef.ReferenzBelId > 0 Then
                        faBelId = mdePosRef.ReferenzBelId
                    End If
                End If


                ' unterschiedliche Rückmeldungstypen unterscheiden in der Initialisierung
                ' -------------------------------------------------------
                Select Case pr
                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR, MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM

                        ' Initialisierung
                        rm = Nothing
                        ' In reference mode there is one feedback per reference; the pallet text
                        ' is added as info only when exactly one pallet is attached.
                        If Not _useFaByPalette Then
                            ' Alte Version:
                            ' Temporär erstellte Paletten oder generischen Fertigungsauftrag nutzen.
                            Dim appInfo As String = ""
                            If mdePosRef.MdePosRefPaletten.Count = 1 Then
                                appInfo = String.Format("{0}: {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Me.Man, "$PaletteLang$"), mdePosRef.MdePosRefPaletten(0).ToPalettenString)
                            End If

                            rm = mdePosRef.InitPpsRueckmeldung(faBelId, appErrors, appInfo)
                        End If

                        ' In pallet mode rm is still Nothing here, so the reference gets no target
                        ' feedback; the per-pallet feedbacks are only kept in Rueckmeldungen.
                        mdePosRef.ZielPpsRueckmeldung = rm

                        ' Paletten aktualisieren.
                        If PalettenManager IsNot Nothing Then
                            'Paletten des Mde-Sammelbelegs durchgehen.
                            For Each pal As MdePositionRefPal In mdePosRef.MdePosRefPaletten

                                ' Hinzufügen der Paletten, da ich nichts auspacke!
                                ' -------------------------------------------------
                                If Not _useFaByPalette Then
                                    ' FaBelID übernehmen.
                                    If pr = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM Then
                                        ' For an FM in reference mode, the pallet held by the
                                        ' manager is stamped with the FA the feedback is booked
                                        ' on.
                                        PalettenManager.GetPalette(pal.PalettePosition.Versandeinheit, pal.PalettePosition.Belegjahr).ProdAuftragNummer = faBelId
                                    End If

                                Else
                                    ' neue FaBelId für Rm übernehmen!
                                    Dim appInfo As String = String.Format("{0}: {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Me.Man, "$PaletteLang$"), pal.ToPalettenString)
                                    ' Pallet mode: a new feedback per pallet, on that pallet's
                                    ' production order and with the pallet's base quantity,
                                    ' replacing rm from the previous pallet.
                                    rm = mdePosRef.InitPpsRueckmeldung(pal.PalettePosition.ParentPalette.ProdAuftragNummer, pal.MengeBasis, appErrors, appInfo)
                                End If

                                ' fetching last error info
                                Dim lastErrorInfo As ApplicationStateInfoItem = Nothing
                                ' The last critical error and the error count are taken before
                                ' AddPalette, so a failure left behind by an earlier pallet is not
                                ' blamed on this one; only a rising count marks a new failure.
                                If PalettenManager.Errors.NumberOfErrors > 0 Then
                                    lastErrorInfo = PalettenManager.Errors.LastOrDefault(Function(p) p.Severity = ApplicationStateSeverity.Critical)
                                End If
                                Dim errorCountBefore As Integer = PalettenManager.Errors.NumberOfErrors
                                ' Adds the pallet with the reference's storage position, its
                                ' collis and the current feedback; the returned position, when not
                                ' Nothing, supplies the Meldung text set below.
                                Dim palPosBucheLagerPlatz As IPalettePosition = PalettenManager.AddPalette(pal.PalettePosition, mdePosRef.ToLagerPos, pal.MdePosRefPalCollis.ToColliCollection, Nothing, rm)

                                ' handle errors on adding
                                If PalettenManager.Errors.NumberOfErrors > errorCountBefore Then
                                    ' fetching current error info
                                    Dim lastErrorInfoNew As ApplicationStateInfoItem = PalettenManager.Errors.LastOrDefault(Function(p) p.Severity = ApplicationStateSeverity.Critical)
                                    ' handle only newly recognized errors, not errors from previously added palette
                                    If (lastErrorInfo IsNot Nothing) AndAlso (lastErrorInfoNew IsNot Nothing) Then
                                        ' This block is only reached when AddPalette added an
                                        ' error. The description comparison only decides
                                        ' whether a new 5403 entry is logged; equal
                                        ' descriptions log nothing but still fail the
                                        ' position.
                                        If (Not Object.Equals(lastErrorInfo.Description, lastErrorInfoNew.Description)) Then
                                            ' Error recognized
                                            appErrors.AppendError(5403, lastErrorInfoNew.Description)
                                        End If
                                    Else
                                        ' Error recognized
                                        appErrors.AppendError(5403, PalettenManager.Errors.GetDescriptionSummary)
                                    End If
                                    ' Any new AddPalette error fails the position, even when no
                                    ' new 5403 text was logged, and the remaining pallets of this
                                    ' reference are skipped.
                                    hasError = True
                                    ' abort processing of further palettes once error appeared
                                    Exit For
                                End If

                                ' Meldung aktualisieren
                                If palPosBucheLagerPlatz IsNot Nothing Then rm.Meldung = String.Format("{0}: {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Me.Man, "$PaletteLang$"), palPosBucheLagerPlatz.ParentPalette.ToString())

                                ' Mitarbeiternummer aktualisieren
                                If pal.Palette IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pal.Palette.HergestelltVonBenutzer) Then rm.Mitarbeiternummer = belnetor.OfficeLine.Integration.BasicFunctions.Mitarbeiternummer(Me.Man, pal.Palette.HergestelltVonBenutzer)

                                ' In pallet mode each pallet's feedback is recorded as soon as its
                                ' pallet was added; a feedback that could not be created fails the
                                ' position and stops the pallet loop.
                                If Me._useFaByPalette Then
                                    If rm IsNot Nothing Then
                                        Me.Rueckmeldungen.Add(New MDEWrapperItem(rm, mdePos, mdePosRef))
                                    Else
                                        hasError = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' Rückmeldung bei Bedarf aufzeichnen.
                        If Not _useFaByPalette Then
                            ' In reference mode the single feedback is recorded only after all its
                            ' pallets were added, so a pallet error leaves it out of
                            ' Rueckmeldungen.
                            If rm IsNot Nothing Then
                                Me.Rueckmeldungen.Add(New MDEWrapperItem(rm, mdePos, mdePosRef))
                            Else
                                hasError = True
                            End If
                        End If

                    Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM, MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2
                        ' GesamFertigMeldung muss innerhalb einer und über mehrere Paletten hinweg, einzeln initialisiert werden
                        If Not _useFaByPalette Then
                            ' GesamtRueckmeldung objects are initialized one by one for each
                            ' reference in reference mode, or for each pallet in pallet mode. The
                            ' wrapper's Tag holds the position index as text.
                            rmG = mdePosRef.InitPpsGesamtFertigmeldung(faBelId, appErrors)
                            If rmG IsNot Nothing Then
                                Dim rmWI As New MDEWrapperItem(rmG, mdePos, mdePosRef)
                                rmWI.Tag = mdePos.PosIndex.ToString
                                Me.Rueckmeldungen.Add(rmWI)
                            Else
                                hasError = True
                            End If
                        Else
                            For Each pal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                                ' check pallet must be out of stock
                                Dim palEngine As IPalette = Me.PalettenManager.GetPaletteStamm(pal.PalettePosition.Versandeinheit, pal.PalettePosition.Belegjahr)
                                ' The document kind picks the stock check. In error mode a pallet
                                ' already in stock throws 25020, which fails the whole position
                                ' through the Catch. In warning mode it only adds a 25020 warning
                                ' and processing goes on. Any other mode skips the check.
                                Select Case MdeBelegarten.MdePruefModePalInBest(Me.Man, mdePos.Parent.MdeBelegKennzeichen)
                                    Case MdePruefModePalInBest.varanPruefungObbdNichtImBestd
                                        ' FEHLER
                                        If palEngine.IstInBestand Then
                                            hasError = True
                                            Throw New OfficeLineException(25020, String.Format("Versandeinheit '{0}' ist bereits in Bestand!", palEngine.ToString()))
                                        End If

                                    Case MdePruefModePalInBest.varanPruefungObbdImBestd
                                        ' WARNUNG
                                        If palEngine.IstInBestand Then
                                            appErrors.AppendWarning(25020, String.Format("Versandeinheit '{0}' ist bereits in Bestand!", palEngine.ToString()))
                                        End If

                                End Select

                                ' Each pallet gets its own GesamtRueckmeldung on its production
                                ' order with its base quantity; one that cannot be created stops
                                ' the pallet loop.
                                rmG = mdePosRef.InitPpsGesamtFertigmeldung(pal.PalettePosition.ParentPalette.ProdAuftragNummer, pal.MengeBasis, appErrors)
                                If rmG IsNot Nothing Then
                                    Dim rmWI As New MDEWrapperItem(rmG, mdePos, mdePosRef)
                                    rmWI.Tag = mdePos.PosIndex.ToString
                                    Me.Rueckmeldungen.Add(rmWI)
                                Else
                                    hasError = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Wenn Paletten beteiligt, nicht unterstützen.
                        If mdePosRef.MdePosRefPaletten.Count > 0 Then
                            ' Pallets with a LagerWirkung of none are rejected for
                            ' GesamtRueckmeldung; entries already added to Rueckmeldungen above
                            ' remain in the list, but the position is reported as failed.
                            If Me.PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.PalLagerWirkungKeine Then
                                msg = String.Format("PPS-RückmeldungsTyp '{0}' wird für Paletten nicht unterstützt.", "Gesamt-Fertigmeldung")
                                appErrors.AppendError(5403, msg)
                                hasError = True
                            End If
                        End If

                    Case Else
                        'invalide PPS-RM-Typ geprüft
                        hasError = True

                End Select

                ' Stock pass, run only while no error exists and a pallet manager is present. For
                ' every positive sign (FM, GFM, GFM2), each pallet's master record is marked as in
                ' stock, scanned on the document date and processed. An AR leaves the pallets
                ' untouched.
                For Each mdeRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                    If hasError Then Exit For
                    If Me.PalettenManager Is Nothing Then Exit For

                    ' Reset per pallet so a storage place from one pallet never carries over to
                    ' the next.
                    lagerplatzIdLocal = 0
                    Dim palEngine As IPalette = PalettenManager.GetPaletteStamm(mdeRefPal.Versandeinheit, mdeRefPal.Belegjahr)

                    If sgn > 0 Then
                        palEngine.IstInBestand = True
                        lagerplatzIdLocal = mdePosRef.Parent.LagerplatzID
                        If lagerplatzIdLocal = 0 And mdePosRef.Parent.LagerplatzID > 0 Then
                            lagerplatzIdLocal = mdePosRef.Parent.LagerplatzID
                        End If
                        ' The pallet's storage place is only overwritten by a position storage
                        ' place above zero that differs; 0 keeps the pallet's own place.
                        If lagerplatzIdLocal > 0 AndAlso Not palEngine.LagerplatzID = lagerplatzIdLocal Then palEngine.LagerplatzID = lagerplatzIdLocal
                        palEngine.GescanntDatum = Me.MdeBeleg.Belegdatum
                        palEngine.IstScanVerarbeitet = True
                        palEngine.IstVerarbeitet2Fertigmeldung = True

                        ' Wirkungsrichtung + prüfen
                        If pr = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM Or pr = MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2 Then
                            ' setzen der Kolli-Menge
                            Dim palPos As IPalettePosition = palEngine.Positionen.FirstOrDefault(Function(x) x.StID = mdeRefPal.StID And x.Versandeinheit = mdeRefPal.Versandeinheit And x.Belegjahr = mdeRefPal.Belegjahr)
                            ' Only the pallet position matching StID, Versandeinheit and Belegjahr
                            ' gets the reference's quantity, with an empty collo collection;
                            ' without a match the quantity is unchanged.
                            If palPos IsNot Nothing Then palPos.SetMenge(mdePosRef.ToLagerPos(), New ColliCollection())
                        End If
                    End If
                Next
            Next

            ' Rückmeldeinitialisierung
            ' Fehler -> Meldung!
            '     Sätze wurden nicht verarbeitet, wegen verbleibender Menge soll der Fehler nicht persistiert werden.
            If hasError Then
                ' All collected messages go into the position's errors and, prefixed with the
                ' position index by errPosMeldung, into Me.Errors, where SaveBeleg later sees them
                ' and cancels.
                msg = appErrors.GetDescriptionSummary
                mdePos.Errors.AppendError(5403, msg)
                msg = String.Format(My.Resources.errPosMeldung, mdePos.PosIndex, msg)
                Me.Errors.AppendError(5403, msg)
            End If

            Return Not hasError

        Catch ex As Exception
            ' The exception text lands in Me.Errors, which is enough for SaveBeleg to refuse
            ' saving later.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)

            ' Any exception fails the position.
            hasError = True
            Return Not hasError

        Finally
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "AddPositionRueckmeldung", Not hasError, Me.Errors.NumberOfErrors, Me.Errors.NumberOfWarnings))
        End Try

    End Function

    ''' <summary>
    ''' Called from the Finally of SaveBeleg on every exit, so status and protocol are written for
    ''' success, cancel and exception alike.
    ''' </summary>
    Private Sub updateStatusAndProtokoll(ByVal cancel As Boolean)

        If Me.Errors.Count > 0 Then
            ' Errors die innerhalb der OfficeLine-Bausteine generiert wurden übertragen.
            If Not Me.MdeBeleg.Errors Is Me.Errors Then
                Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            End If
        End If

        ' MDE-Protokoll
        ' -------------------------------------------------------
        If MdeBelegarten.MdeBelegartIstPpsRueckmeldung(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
            ' Feedback documents log the position count as processed or as failed depending on
            ' cancel. For example, 4 positions with cancel log 0 processed and 4 failed, together
            ' with the error summary.
            Me.MdeProtokoll.AddItem(Me.MdeBeleg, "", 0, 0, CInt(IIf(Not cancel, Me.MdeBeleg.MdePositionen.Count, 0)), CInt(IIf(Not cancel, 0, Me.MdeBeleg.MdePositionen.Count)), 0, Me.MdeBeleg.Belegdatum, Me.MdeBeleg.BelIdELBELOR, Me.MdeBeleg.BelegnummerELBELOR, Me.Errors.GetDescriptionSummary())
        ElseIf MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
            ' Loading documents log currency, gross and net amounts, account, number and the
            ' position counts of the underlying sales document instead of the MDE positions.
            Me.MdeProtokoll.AddItem(Me.MdeBeleg, Me._buildAbf.Beleg.Wkz, Me._buildAbf.Beleg.Bruttobetrag, Me._buildAbf.Beleg.Nettobetrag, ConversionHelper.ToInt32(IIf(Not cancel, Me._buildAbf.Beleg.Positionen.Count, 0)), ConversionHelper.ToInt32(IIf(Not cancel, 0, Me._buildAbf.Beleg.Positionen.Count)), Me._buildAbf.Beleg.A0Konto, Me._buildAbf.Beleg.A0Matchcode, Me._buildAbf.Beleg.Belegjahr, Me._buildAbf.Beleg.Belegdatum, Me._buildAbf.Beleg.Handle, Me._buildAbf.Beleg.BelegnummerFormatiert, Me._buildAbf.Beleg.Kennzeichen, Me._buildAbf.Beleg.Bezeichnung, Me.Errors.GetDescriptionSummary)
        End If


        ' Weil Rückmeldung
        ' Das Storno bezieht sich bei PPs-Beleg auf die PosStatus. DieÜberschrift wird nicht benutzt.
        ' --------------------------------------------------------
        If cancel And (Me.MdeBeleg.BelIdELBELOR > 0 Or Me.MdeBeleg.IstVerarbeitet) Then
            ' On cancel the status is reset again when the document already has a ELBELOR id or
            ' counts as processed. This also covers the early returns in SaveBeleg that never
            ' reached the status update.
            If MdeBelegarten.MdeBelegartIstPpsRueckmeldung(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                ' Called with False here, so the references and the document lose the processed
                ' mark and their FA numbers again.
                UpdateBelegStatusRM(Not cancel)
            ElseIf MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                Me._buildAbf.UpdateBelegStatus(Not cancel)
            End If
        End If

        ' Befehlsprozessor speichern
        ' -------------------------------------------------------
        Me.SaveBelegStatus()

        ' MDE-Protokolldaten speichern.
        ' -------------------------------------------------------
        Me.MdeProtokoll.Save()
    End Sub

#End Region

    ''' <summary>
    ''' Speichern des Ergebnisses (Beleg-Objekt und Protokoll).
    ''' </summary>
    Public Function SaveBeleg(ByVal silentValidation As Boolean, ByVal useOwnTransaction As Boolean) As Boolean
        ' Order of work: error and rollback pre-checks, optional transaction, save by document
        ' kind, then status update, Sollbeleg update, GARRITIX, FA ending and commit or rollback.
        Dim cancel As Boolean = False
        Dim BeginTransaction As Boolean = False
        Try
            Debug.Print(String.Format("{0} Methode '{1}' aufgerufen.", Me.MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "SaveBeleg"))

            ' Errors from Initialize, InitBeleg or AddPosition stop the save before any
            ' transaction starts; the Finally still writes a cancelled status and protocol.
            If (Me.Errors.Count > 0 Or Me.MdeBeleg.Errors.Count > 0) Then
                cancel = True
                Return False
            End If

            ' A connection already marked for rollback would discard this work, so the save is
            ' refused up front.
            If Not cancel AndAlso Me.Man.MainDevice.GenericConnection.PendingRollback Then
                cancel = True
                Me.Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
                Return False
            End If

            ' BeginTransaction records whether this method owns the transaction. Every path that
            ' does not commit rolls back through it: the failure branch, the Catch, or the
            ' Finally.
            If useOwnTransaction Then
                Me.Man.MainDevice.GenericConnection.BeginTransaction()
                BeginTransaction = True
            End If

            ' Wenn Rückmeldung, MDE-Beleg zeigt auf PPS-Beleg, dann PPS-Rückmeldungen schreiben
            If MdeBelegarten.MdeBelegartIstPpsRueckmeldung(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                If Not cancel Then
                    ' Here the return value of BeforeOLSave is not evaluated; only the loading
                    ' branch lets it cancel. AfterOLSave runs only when the feedbacks were saved
                    ' and HatRVB is true.
                    MyBase.BeforeOLSave()

                    If Not SaveRueckmeldungen(Me._addInPPS, Me.Errors, silentValidation) Then
                        cancel = True
                    ElseIf MdeBasicFunctions.HatRVB() Then
                        MyBase.AfterOLSave()
                    End If
                End If

                ' Wenn Ladeschein, MDE-Beleg zeigt dann auf den entsprechenden VK-Beleg, dann VK-Beleg beenden.
            ElseIf MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then

                ' For loading documents, a process ID given on the MDE document must match the
                ' sales document's VorgangsHandle; a mismatch raises error 5607 and cancels.
                If Not cancel AndAlso Me.MdeBeleg.VorgangID > 0 Then
                    If Not Me._buildAbf.Beleg.VorgangsHandle = Me.MdeBeleg.VorgangID Then
                        Me.Errors.AppendError(5607, String.Format(My.Resources.errVorgangMismach, Me._buildAbf.Beleg.VorgangsHandle))
                        cancel = True
                    End If
                End If

                ' before save-event
                If Not cancel Then
                    If Not MyBase.BeforeOLSave() Then
                        cancel = True
                    End If
                End If

                If Not cancel Then
                    ' The sales document is recalculated before saving so its totals match the
                    ' loaded positions.
                    Me._buildAbf.Beleg.Calculate(True)
                    If Not Me._buildAbf.Beleg.Save(True) Then
                        cancel = True
                    End If
                End If
            Else
                ' Any other document kind throws 5508; the Catch rolls back and returns False, and
                ' the Finally still writes status and protocol.
                cancel = True
                Throw New OfficeLineException(5508, String.Format(My.Resources.errInvalidFunctionForBelegart, Me.MdeBeleg.MdeBelegKennzeichen, "SaveBeleg"))
            End If

            ' Zwischen aktualisieren, wenn konfiguriert.
            If Me.UseOwnMeter Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            End If

            ' Checked again after the save, because a rollback flag raised while the feedbacks or
            ' the document were saved must not be committed.
            If Not cancel AndAlso Me.Man.MainDevice.GenericConnection.PendingRollback Then
                cancel = True
                Me.Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
            End If

            ' Wenn gebucht, dann MDE-Beleg als 'verarbeitet' setzen.
            ' --------------------------------------------------------
            If MdeBelegarten.MdeBelegartIstPpsRueckmeldung(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                ' Passes the outcome: True marks references and document processed with their FA
                ' numbers, False clears them.
                UpdateBelegStatusRM(Not cancel)
            ElseIf MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                Me._buildAbf.UpdateBelegStatus(Not cancel)
            End If

            ' Wenn gebucht -> Bestand auf Soll setzen
            If Not cancel Then
                ' Sollbeleg update and closing of the transport unit happen only after a save that
                ' was not cancelled.
                Me.SollbelegUpdate()
                If Me.MdeBeleg.TransporteinheitSchliessen Then MdeBasicFunctions.TransporteinheitSchliessen(Man, Me.MdeBeleg.TransportEinheit, Me.Errors)
            End If

            ' Weitere Verarbeitung auf Ebene HK.
            If Not cancel Then
                ' GARRITIX handlers receive the errors and can veto through Cancel, which leads to
                ' the rollback below.
                Dim garritixData As New GarritixContextMdeBuildEngine(Me, Me.Errors)
                ' GARRITIX handlers run inside the still-open transaction with the current errors.
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineExecuting), garritixData)
                If garritixData.Cancel Then cancel = True
            End If

            ' Load failures in executeFaBeenden are copied into Me.Errors, so the next check turns
            ' them into a rollback; an FA that cannot be ended only adds a warning and is
            ' committed with the rest.
            If Not cancel And Me.Errors.NumberOfErrors = 0 Then
                cancel = Not executeFaBeenden()
            End If

            ' Commit requires both no cancel and no errors, so errors appended by later steps, for
            ' example the Sollbeleg update, still roll everything back.
            If Not cancel And Me.Errors.NumberOfErrors = 0 Then
                Debug.Print("SaveBeleg: Beleg speichern ok")
                If BeginTransaction Then
                    Man.MainDevice.GenericConnection.CommitTransaction()
                    BeginTransaction = False
                    Debug.Print("SaveBeleg: CommitTransaction wurde ausgeführt")
                End If
            Else
                cancel = True
                Debug.Print("SaveBeleg: Beleg/Rückmeldungen speichern fehlgeschlagen!")
                If MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                    Debug.Print("  Beleg.Errors: " & Me._buildAbf.Beleg.Errors.GetDescriptionSummary)
                End If
                Debug.Print("  MdeBeleg.Errors: " & Me.MdeBeleg.Errors.GetDescriptionSummary)
                Debug.Print("  Me.Errors: " & Me.Errors.GetDescriptionSummary)
                If BeginTransaction Then
                    Man.MainDevice.GenericConnection.RollbackTransaction()
                    BeginTransaction = False
                    Debug.Print("SaveBeleg: RollbackTransaction wurde ausgeführt")
                End If
            End If
            Return Not cancel

        Catch ex As Exception
            cancel = True
            If BeginTransaction Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                BeginTransaction = False
            End If
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
            Return False
        Finally
            ' Last safety net: any path that left its own transaction open is rolled back before
            ' the status and protocol are written.
            If BeginTransaction Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                BeginTransaction = False
            End If
            Me.updateStatusAndProtokoll(cancel)

            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", Me.MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & "SaveBeleg", Not cancel, Me.Errors.NumberOfErrors, Me.Errors.NumberOfWarnings))
        End Try
    End Function

    ''' <summary>
    ''' Sicherung der erzeugten PPS-Rückmeldungen.
    ''' </summary>
    ''' <param name="addIn">PPS Addin.</param>
    ''' <returns>Boolean. True: OK; otherwise False.</returns>
    ''' <remarks></remarks>
    Private Function SaveRueckmeldungen(ByRef addIn As Object, ByRef errorsRM As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal silentValidation As Boolean) As Boolean
        ' errorsRM is ByRef, so when a caller passes Nothing the new ApplicationStateInfo created
        ' below is handed back to it.
        Dim rueckMeldHandle As Integer = 0
        Dim hasError As Boolean
        Try
            hasError = False

            If errorsRM Is Nothing Then errorsRM = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            ' for Rm-Item-Entry
            Dim appErrors As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            Dim funcName As String

            Dim pr As MdeEnum.PPS_RUECK_TYPEN = MdeBasicFunctions.glPPSRueckmeldungsTyp(Me.MdeBeleg.Belegkennzeichen)
            Dim prKz, prBez As String
            prKz = MdeBasicFunctions.PPSRueckmeldungstypKennzeichen(pr)
            prBez = MdeBasicFunctions.PPSRueckmeldungstypBezeichnung(pr)

            ' The pallet manager is called before the loop, again after each feedback saved
            ' without errors, and once more after the loop.
            If (Not PalettenManager Is Nothing) Then
                PalettenManager.ExecuteBeforeOL()
            End If

            ' With its own meter the progress is sized by the number of recorded feedbacks;
            ' otherwise only a status text is shown.
            If Me.UseOwnMeter Then
                RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.SavePpsRueck, Me.Rueckmeldungen.Count))
            Else
                RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.SavePpsRueck))
            End If

            ' Only a failed save stops the loop. A feedback that saved but reported errors becomes
            ' a 5608 warning and the next one is still saved. For example, with three feedbacks
            ' where the second fails, the third is never saved.
            For i As Integer = 0 To Me.Rueckmeldungen.Count - 1
                If hasError Then
                    Exit For
                End If


                Dim erzeugt As Boolean = False
                Dim aufrufProzessor As Boolean = False
                appErrors.Clear()
                Dim faBelIdLocal As Integer = 0
                Dim artNr As String = String.Empty
                Dim auspHandle As Integer = 0
                Dim rmMatchcode As String = String.Empty
                Dim sqlStr As String = String.Empty
                Dim menge As Decimal = 0
                Dim mengenEinheit As String = String.Empty
                rueckMeldHandle = 0

                Dim rmWI As MDEWrapperItem = Me.Rueckmeldungen.Item(i)
                Dim mdePos As MdeBelegPosition = Me.Rueckmeldungen(i).Parent
                Dim mdeRef As MdePositionReferenz = Me.Rueckmeldungen(i).ParentSub

                If TypeOf rmWI.Item Is Rueckmeldung Then
                    erzeugt = False
                    Dim rm As Rueckmeldung = CType(rmWI.Item, Rueckmeldung)
                    faBelIdLocal = rm.BelegHandle
                    artNr = rm.Artikelnummer
                    auspHandle = rm.AuspraegungsHandle
                    menge = rm.Menge

                    ' Quantity unit and matchcode for the protocol come from ELBELORArtikel by
                    ' client and article number; an unknown article leaves both empty.
                    sqlStr = "Mandant = " & CStr(Me.Man.Id) & " AND Artikelnummer = " & SqlStrings.ToSqlString(artNr)
                    mengenEinheit = Me.Man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "ELBELORArtikel", sqlStr, String.Empty)

                    ' Artikel + Auspraegung ist eindeutig.
                    ' ------------------------------
                    rmMatchcode = Me.Man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", "ELBELORArtikel", sqlStr, String.Empty)


                    ' Methode wirft eine Exception bei einem Fehler!
                    funcName = String.Empty

                    If Not PalettenManager Is Nothing Then
                        ' Links the pallet manager to this feedback before Save, with GARRITIX
                        ' disabled on the manager.
                        PalettenManager.IgnoreGARRITIX = True
                        ' The manager is registered with the feedback before Save, with GARRITIX
                        ' disabled on the manager.
                        PalettenIntegrationFactory.SetPalettenManager(PalettenManager, rm)
                    End If

                    ' Speichern der Rückmeldung mit Initialisierten BelegHandle als auch Paletteninteraktionsschnittstelle
                    erzeugt = rm.Save(True, True, False)
                    ' Übernahme des Rückmeldungshandles
                    rueckMeldHandle = rm.RueckmeldungsHandle

                    ' Distinguishes the outcome: Save true but with entries in rm.Errors gives
                    ' warning 5608, while Save false gives error 5608 and stops the loop. Both go
                    ' into errorsRM and into the per-item appErrors used for the protocol.
                    If Not erzeugt Or rm.Errors.Count > 0 Then
                        funcName = String.Concat(mdePos.Errors.ParentErrorPrefix, MdeConst.LoadResString(706), vbNewLine, rm.Errors.GetDescriptionSummary)
                        If erzeugt Then
                            errorsRM.AppendWarningWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                            appErrors.AppendWarningWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                        Else
                            errorsRM.AppendErrorWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                            appErrors.AppendErrorWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                        End If
                        If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("MdeBuildPps::SaveRueckmeldungen: " & funcName)
                    Else
                        If Not PalettenManager Is Nothing Then
                            PalettenManager.ExecuteAfterOL()
                        End If
                    End If

                    If Not erzeugt Then
                        hasError = True
                    End If

                    ' Position aktualisieren.
                    If Not mdeRef Is Nothing Then
                        ' The reference is updated with the feedback's BelegHandle as FA number,
                        ' as text as well, and with the new feedback handle.
                        Me.UpdatePosReferenzStatus(erzeugt, mdeRef, rm.BelegHandle, rm.BelegHandle.ToString(), rm.RueckmeldungsHandle)
                    End If

                ElseIf TypeOf rmWI.Item Is GesamtRueckmeldung Then
                    erzeugt = False
                    Dim rm As GesamtRueckmeldung = CType(rmWI.Item, GesamtRueckmeldung)
                    faBelIdLocal = rm.BelegHandleFA
                    menge = rm.IstMenge

                    ' For a GesamtRueckmeldung the article, Auspraegung and matchcode are read
                    ' from the FA row in ELBELORPpsFaBelege; without a row they stay empty or 0
                    ' and only affect the protocol line.
                    sqlStr = "SELECT * FROM ELBELORPpsFaBelege WITH (ReadUncommitted)"
                    sqlStr &= " WHERE Mandant=" & CStr(Me.Man.Id) & " AND BelID=" & CStr(faBelIdLocal)

                    Dim rs As IGenericRecordset = Me.Man.MainDevice.GenericConnection.OpenRecordset(sqlStr)
                    If Not rs.EOF Then
                        artNr = ConversionHelper.ToString(rs.Item("Artikelnummer"))
                        auspHandle = ConversionHelper.ToInt32(rs.Item("AuspraegungID"))
                        rmMatchcode = ConversionHelper.ToString(rs.Item("Matchcode"))
                        sqlStr = "Mandant = " & CStr(Me.Man.Id) & " AND Artikelnummer = " & SqlStrings.ToSqlString(artNr)
                        mengenEinheit = Me.Man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "ELBELORArtikel", sqlStr, String.Empty)
                    End If
                    rs.Close()
                    ' The recordset is closed and disposed right away so no reader stays open on
                    ' the connection while Execute saves.
                    CType(rs, IDisposable).Dispose()

                    ' Speichern der Gesamt-Fertigmeldung
                    ' --------------------------------------
                    erzeugt = rm.Execute(False)
                    ' A GesamtRueckmeldung yields no feedback handle here, so 0 goes to the
                    ' reference status.
                    rueckMeldHandle = 0

                    If Not erzeugt Then
                        hasError = True
                    End If

                    If Not erzeugt Or rm.Errors.Count > 0 Then
                        funcName = String.Concat(mdePos.Errors.ParentErrorPrefix, MdeConst.LoadResString(707), vbNewLine, rm.Errors.GetDescriptionSummary)
                        If erzeugt Then
                            errorsRM.AppendWarningWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                            appErrors.AppendWarningWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                        Else
                            errorsRM.AppendErrorWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                            appErrors.AppendErrorWithSource(5608, funcName, "MdeBuildPps::SaveRueckmeldungen")
                        End If

                        If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("MdeBuildPps::SaveRueckmeldungen: " & funcName)
                    End If

                    ' Position aktualisieren.
                    If Not mdeRef Is Nothing Then
                        Me.UpdatePosReferenzStatus(erzeugt, mdeRef, faBelIdLocal, CStr(faBelIdLocal), rueckMeldHandle)
                    End If
                Else
                    ' An item of any other type throws 5506; the Catch logs it and returns False,
                    ' so SaveBeleg cancels.
                    hasError = True
                    funcName = String.Format(My.Resources.errInvalidRueckmeldungstyp, TypeName(rmWI))
                    Throw New OfficeLineException(5506, funcName)
                End If

                ' Logging in MDE-Protokoll.
                ' -------------------------------------------------------
                If appErrors.Count > 0 Then
                    ' A protocol line per feedback is written only when that feedback produced
                    ' warnings or errors; it counts 1 processed or 1 failed by whether the save
                    ' succeeded.
                    Me.MdeProtokoll.AddItem(Me.MdeBeleg, mengenEinheit, menge, 0, CInt(IIf(erzeugt, 1, 0)), CInt(IIf(erzeugt, 0, 1)), artNr, rmMatchcode, 0, Me.MdeBeleg.Belegdatum, faBelIdLocal, CStr(faBelIdLocal), prKz, prBez, appErrors.GetDescriptionSummary)
                End If

                If Me.UseOwnMeter Then
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
                End If
            Next

            If (Not PalettenManager Is Nothing) Then
                PalettenManager.ExecuteAfterOL()
            End If

            If Me.UseOwnMeter Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            Else
                RaiseEvent StatusReset(Me, New EventArgs)
            End If

            Return Not hasError

        Catch ex As Exception
            hasError = True
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
            Return Not hasError

        End Try
    End Function

    ''' <summary>
    ''' Aktualisiert Status von Rm-Positionsreferenzen. Dabei wird zunächst der Status eingetragen, verarbeitet zu sein und die Belegnummer/Belegjahr auf den erzeugten PPS-Beleg gesetzt.
    ''' </summary>
    ''' <param name="istVerarbeitet">true = Rm-Positionsreferenzen verarbeitet setzen und Beleg-Nr. usw. eintragen; false = Status zurücksetzen und Beleg-Nr.-Felder leeren.</param>
    Private Sub UpdateBelegStatusRM(ByVal istVerarbeitet As Boolean)
        ' erzeugt serves here as a stop flag: it becomes True only for an item of unknown type,
        ' which ends the loop, while the document status below is still updated.
        Dim erzeugt As Boolean
        Dim errMsg As String = String.Empty
        Try
            Dim faBelId As Integer
            ' For each feedback, the processed state writes its FA BelID, for example 4711 and
            ' "4711", into the reference; the reset state writes 0 and an empty text. The feedback
            ' handle is passed only for Rueckmeldung, 0 for GesamtRueckmeldung.
            For i As Integer = 0 To Me.Rueckmeldungen.Count - 1
                If erzeugt Then
                    Exit For
                End If

                Dim rmWI As MDEWrapperItem = Me.Rueckmeldungen.Item(i)
                Dim mdePos As MdeBelegPosition = Me.Rueckmeldungen(i).Parent
                Dim mdeRef As MdePositionReferenz = Me.Rueckmeldungen(i).ParentSub

                If TypeOf rmWI.Item Is Rueckmeldung Then
                    Dim rm As Rueckmeldung = CType(rmWI.Item, Rueckmeldung)
                    Dim mdeBelId As Integer = rm.BelegHandle

                    ' Entsprechend der Einstellung ob die Rückmeldungen als verarbeitet markiert werden sollen
                    If istVerarbeitet Then
                        faBelId = mdeBelId
                        errMsg = CStr(mdeBelId)
                    Else
                        faBelId = 0
                        errMsg = String.Empty
                    End If

                    ' Position aktualisieren.
                    If Not mdeRef Is Nothing Then Me.UpdatePosReferenzStatus(istVerarbeitet, mdeRef, faBelId, errMsg, rm.RueckmeldungsHandle)

                ElseIf TypeOf rmWI.Item Is GesamtRueckmeldung Then
                    Dim rm As GesamtRueckmeldung = CType(rmWI.Item, GesamtRueckmeldung)
                    Dim mdeBelId As Integer = rm.BelegHandleFA

                    ' Entsprechend der Einstellung ob die Rückmeldungen als verarbeitet markiert werden sollen
                    If istVerarbeitet Then
                        faBelId = mdeBelId
                        errMsg = CStr(mdeBelId)
                    Else
                        faBelId = 0
                        errMsg = String.Empty
                    End If
                    ' Position aktualisieren.
                    If Not mdeRef Is Nothing Then Me.UpdatePosReferenzStatus(istVerarbeitet, mdeRef, faBelId, errMsg, 0)
                Else
                    erzeugt = True
                End If
            Next

            ' MDE-Beleg aktualisieren
            ' Status und Vorgangsnummer aus Abfertigunsbeleg
            If istVerarbeitet Then
                ' The MDE document itself gets its FaBelID as number and text, or 0 and an empty
                ' text when the status is reset.
                faBelId = Me.MdeBeleg.FaBelID
                errMsg = CStr(Me.MdeBeleg.FaBelID)
            Else
                faBelId = 0
                errMsg = String.Empty
            End If

            Me.UpdateBelegStatus(istVerarbeitet, faBelId, errMsg)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        End Try
    End Sub

#Region "private Methods"

    ''' <summary>Fügt die FA-BelID zum Fabeenden hinzu, wenn dies über das MdeZusatzfeld "togMdeBelegFaBeenden" angegeben wurde.</summary>
    ''' <param name="faBelID"></param>
    ''' <remarks></remarks>
    Private Sub addToFaBeenden(ByVal faBelID As Integer)
        ' Any failure reading the user field counts as switched off, so no FA is queued; the
        ' switch is read from the MDE document only.
        Dim isOn As Boolean = False

        Try
            ' Ist nur im Mde-Beleg hinterlegt
            isOn = ConversionHelper.ToBoolean(Me.MdeBeleg.UserDefinedProperty(My.Resources.UserFieldMdeBelegFaBeenden))
        Catch ex As Exception
        End Try

        If isOn Then
            ' Contains keeps each FA once, even when several pallets or references name the same
            ' order.
            If Not Me.FertigungsauftraegeBeenden.Contains(faBelID) Then
                Me.FertigungsauftraegeBeenden.Add(faBelID)
            End If
        End If
    End Sub

    ''' <summary>Beenden des Fertigungsauftrag nach den wirken des MdeBeleg. </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function executeFaBeenden() As Boolean
        ' FA-Script Integration.
        For Each faELBELORId As Integer In Me.FertigungsauftraegeBeenden
            ' Each queued FA is loaded afresh. Load errors are copied into Me.Errors, an FA
            ' already ended is skipped, and a failed BelegBeenden only adds warning 25020; the
            ' loop always goes on with the next FA.
            Dim faBeleg As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Me.Man)
            faBeleg.Initialize()
            If Not faBeleg.Load(faELBELORId) Then
                faBeleg.Errors.CopyTo(Me.Errors)
            Else
                ' Bereits beendet!
                If faBeleg.IstBeendet Then
                    Continue For
                End If

                ' Beenden, Versuch 2.
                If Not faBeleg.BelegBeenden(faBeleg.BelegHandle, Me.Man) Then
                    Me.Errors.AppendWarning(25020, faBeleg.Errors.GetDescriptionSummary)
                End If
            End If
        Next

        ' Returns True after the loop; the outcome of the individual FAs reaches callers only
        ' through Me.Errors.
        Return True
    End Function
#End Region
End Class
