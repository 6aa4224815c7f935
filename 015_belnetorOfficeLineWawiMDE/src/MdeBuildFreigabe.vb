' Creates, refreshes and deletes MDE target/movement documents (Soll-/Bewegungsbelege) for
' production orders (Fertigungsaufträge) and for purchase/sales documents of one client (Mandant).
' The public methods first check with MdeBasicFunctions.MdeSollbelegExist whether such documents
' exist. They then hand the database work to an MdeBelegConverterPps or
' MdeBelegConverterAbfBelege, which is initialised with the client, the year and this class's
' Errors list. FreigabePpsUpdate walks the matching MDE documents and, for each one, archives it,
' resets its quantities from the order tree and re-converts it before saving. Exceptions are
' logged into the passed document's Errors, and in Finally the entries collected in this class's
' Errors are copied there as well.
Option Explicit On
Option Strict On

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Data

Public Class MdeBuildFreigabe

    ''' <summary>
    ''' Client whose property manager and parameter bag supply every setting read below; set only by
    ''' the parameterised constructor.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Backing list for Errors, and the same list handed to each converter's Initialize. Setting it
    ''' to Nothing makes the next Errors access start a fresh, empty list.
    ''' </summary>
    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo

#Region "Properties"
    ''' <summary>
    ''' Fehlerliste die beim Ausführen intern gefüllt wird und die aufgetretenen Fehler enthält.
    ''' </summary>
    Public ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            ' Created lazily, so Errors never returns Nothing, even right after AutoFreigabePps
            ' has cleared the field.
            If _errors Is Nothing Then
                _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo()
            End If
            Return _errors
        End Get
    End Property

#End Region

#Region "Constructor/Destructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="man"></param>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant)
        ' Rejects a missing client up front, because the methods of this class read settings
        ' through _man.
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        _man = man
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' With ignoreManProp False, the release runs only when client property 250200461 converts to
    ''' True. With True, that check is skipped and the private overload always runs.
    ''' </summary>
    Public Sub AutoFreigabePps(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal ignoreManProp As Boolean)
        If Not ignoreManProp Then
            If Not ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250200461)) Then
                Return
            End If
        End If
        AutoFreigabePps(faBeleg)
    End Sub

    ''' <summary>
    ''' Does nothing for a finished order. Otherwise it picks the MDE document code, deletes any
    ''' existing MDE documents for the order with that code, and releases the order again through
    ''' the converter.
    ''' </summary>
    Private Sub AutoFreigabePps(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        If faBeleg.IstBeendet Then
            Return
        End If

        ' Clears the errors of earlier calls before Me.Errors is passed to the converter below.
        _errors = Nothing

        Try
            Dim existsMdeSollbeleg As Boolean = False
            Dim mdeBelegart As MdeBelegart = Nothing
            Dim mdeBelegKennzeichen As String = String.Empty

            Dim ppsFreigabePos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition
            With faBeleg.Positionen
                ' A single position with resource type "FF" is enough to use the same code lookup
                ' as a whole order of Fertigungsart "FF".
                ppsFreigabePos = .FirstOrDefault(Function(x) x.RessourceTyp = "FF")
            End With


            '' Freigabe MDE-Soll-/Bewegungsbelege ARTIKEL erstellen
            If faBeleg.Fertigungsart = "FF" Or ppsFreigabePos IsNot Nothing Then
                ' For FF orders, client property 250200493 is tried first; when it yields blank
                ' text, the general property 250200463 below is used instead.
                mdeBelegKennzeichen = ConversionHelper.ToString(_man.PropertyManager.GetValue(250200493))
            End If

            If String.IsNullOrWhiteSpace(mdeBelegKennzeichen) Then
                mdeBelegKennzeichen = ConversionHelper.ToString(_man.PropertyManager.GetValue(250200463))
            End If
            ' Without a configured code there is nothing to release. The Return still passes
            ' through Finally, which copies any errors.
            If String.IsNullOrEmpty(mdeBelegKennzeichen) Then
                Return
            End If

            If InStr(mdeBelegKennzeichen, ";", CompareMethod.Text) > 0 Then
                mdeBelegKennzeichen = StringHelper.ReplaceString(mdeBelegKennzeichen, ",", ";")
            End If
            ' When the value still holds commas after the separator handling above, only the part
            ' returned by Expression.Parse for index 1 is used as the code.
            If Expression.Count(mdeBelegKennzeichen, ",") > 0 Then
                mdeBelegKennzeichen = Expression.Parse(mdeBelegKennzeichen, 1, ",")
            End If
            If String.IsNullOrEmpty(mdeBelegKennzeichen) Then
                Return
            End If

            ' Any lookup exception is swallowed here, so a missing and a failing lookup both end
            ' in the same "not present" error below.
            Try
                mdeBelegart = MdeBelegarten.MdeBelegArt(_man, mdeBelegKennzeichen)
            Catch ex As Exception
                '' Keine Belegart vorhanden
            End Try

            If mdeBelegart Is Nothing Then
                Throw New OfficeLineException(String.Format("MDE-Belegart '{0}' nicht vorhanden.", mdeBelegKennzeichen))
            End If

            ' Looks only for existing FA documents with exactly this code, because only those are
            ' deleted before recreation.
            existsMdeSollbeleg = MdeBasicFunctions.MdeSollbelegExist(_man, faBeleg.BelegHandle, "FA", False, True, mdeBelegKennzeichen, "")

            Dim converter As belnetor.OfficeLine.Wawi.MDE.BusinessLogic.MdeBelegConverterPps

            If faBeleg.IstUnterfertigungsauftrag Then
            End If

            ''################################ FERTIGUNGSAUFTRAG - FREIGABE - BEGIN ###########################################################
            converter = New belnetor.OfficeLine.Wawi.MDE.BusinessLogic.MdeBelegConverterPps()
            ' Auto-import is off. The converter writes its problems into Me.Errors, which Finally
            ' then copies to faBeleg.Errors.
            converter.Initialize(_man, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr, mdeBelegKennzeichen,
                                 Erfassungsart.PPS_Fertigungsauftrag, MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF,
                                 False, New Renlarex.OfficeLine.Wawi.Basic.Message(), Me.Errors)
            ' Existing documents with this code are deleted first, so the release below creates
            ' them anew instead of adding a second set.
            If existsMdeSollbeleg Then
                '' MDE-Soll-/Bewegungsbelege löschen
                If Not converter.BelegFreigabePpsDelete(faBeleg.BelegHandle, mdeBelegKennzeichen, True) Then
                    ' Error number 25020 carries the converter's own summary of what failed.
                    Throw New OfficeLineException(25020, converter.Errors.GetDescriptionSummary)
                End If
            End If
            If Not converter.BelegFreigabePps2Intern(faBeleg, "", True, False, False, "", False, False) Then
                Throw New OfficeLineException(String.Format(My.Resources.Resources.errFreigabeForBelegX0FailedX1, faBeleg.BelegHandle, ""))
            End If

        Catch ex As Exception
            ''Fehler in allgemeinem OP-Fehlerbehandlungsblock
            belnetor.OfficeLine.Integration.Tools.LogError(ex, faBeleg.Errors)
        Finally
            ' This runs on every exit, including early returns. Errors is cleared at the start of
            ' each call, so only entries from this call are copied.
            If Errors.Count > 0 Then
                Errors.CopyTo(faBeleg.Errors)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes every MDE target document and stock transfer still linked to the order. Nothing is
    ''' done when none of the document kinds selected by the SQL filter exists.
    ''' </summary>
    Public Sub FreigabeDelete(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

        Try
            Dim existsMdeSollbeleg As Boolean = False

            ''Freigabe einer Belegart suchen
            '' SQL-Abfrage für alle im GARRITIX auch bereitgestellten Belegarten suchen
            Dim str As New Text.StringBuilder
            ' The filter keeps only codes of active document kinds. In SQL, AND binds tighter than
            ' OR, so each line below is its own alternative: pure PPS, picking (Kommissionierung),
            ' PPS with sales loading, or pure stock movement.
            str.Append("(abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten")
            str.Append(" WHERE (Aktiv = -1) ")
            str.Append(" AND (")
            str.Append(" (IstPPS = -1) AND (IstPpsVerladungVK = 0) AND (IstKommissionierung = 0)")
            str.Append(" OR (IstKommissionierung = -1)")
            str.Append(" OR (IstPPS = -1) AND (IstPpsVerladungVK = -1)")
            str.Append(" OR (IstLagerbewegung = -1) AND (IstPPS = 0) AND (IstPpsVerladungVK = 0) AND (IstKommissionierung = 0)")
            str.Append(" )))")
            ' The empty code argument together with the custom clause lets the filter, not a
            ' single code, decide which documents count.
            existsMdeSollbeleg = MdeBasicFunctions.MdeSollbelegExist(_man, faBeleg.BelegHandle, "FA", False, True, "", str.ToString)

            If Not existsMdeSollbeleg Then
                Return
            End If

            ''Belege (Sollbelege bzw. Umbuchungen (Lagerbewegungen) ) löschen
            Dim converter As New belnetor.OfficeLine.Wawi.MDE.BusinessLogic.MdeBelegConverterPps
            converter.Initialize(_man, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr, "", Erfassungsart.PPS_Fertigungsauftrag,
                MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF, False, New Renlarex.OfficeLine.Wawi.Basic.Message(), Me.Errors)
            ' Deletes across all PPS modes (MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE), matching the
            ' broad filter used in the existence check.
            If Not converter.BelegFreigabePpsDelete(faBeleg.BelegHandle, MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE, True) Then
                Throw New OfficeLineException(25020, converter.Errors.GetDescriptionSummary)
            End If


        Catch ex As Exception
            ''Fehler in allgemeinem OP-Fehlerbehandlungsblock
            belnetor.OfficeLine.Integration.Tools.LogError(ex, faBeleg.Errors)
        Finally
            If Errors.Count > 0 Then
                Errors.CopyTo(faBeleg.Errors)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same deletion for a purchase or sales document. The document type passed to the lookup is
    ''' "EK" when Erfassungsart is EK and "VK" otherwise.
    ''' </summary>
    Public Sub FreigabeDelete(beleg As Beleg)
        Try
            Dim belegart As String = "VK"
            If beleg.Erfassungsart = Erfassungsart.EK Then belegart = "EK"
            Dim existsMdeSollbeleg As Boolean = False

            ''Freigabe einer Belegart suchen
            '' SQL-Abfrage für alle im GARRITIX auch bereitgestellten Belegarten suchen
            Dim str As New Text.StringBuilder
            str.Append("(abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten")
            str.Append(" WHERE (Aktiv = -1) ")
            str.Append(" AND (")
            ' The filter accepts document kinds for the matching side (IstVKBeleg or IstEKBeleg)
            ' and any stock-movement kind.
            If belegart.ToUpper = "VK" Then
                str.Append("(IstVKBeleg = -1) OR (IstLagerbewegung = -1)")
            ElseIf belegart.ToUpper = "EK" Then
                str.Append("(IstEKBeleg = -1) OR (IstLagerbewegung = -1)")
            Else
                str.Append("1 = 1")
            End If
            str.Append(" )))")
            existsMdeSollbeleg = MdeBasicFunctions.MdeSollbelegExist(_man, beleg.Handle, belegart, False, True, "", str.ToString)

            If Not existsMdeSollbeleg Then
                Return
            End If
            Dim converter As New MdeBelegConverterAbfBelege
            converter.Initialize(_man, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr, "", beleg.Erfassungsart,
                MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF, False, New Renlarex.OfficeLine.Wawi.Basic.Message(), Me.Errors)
            ' Deletion goes by the document handle alone. No code is passed to Initialize above,
            ' so this call is not limited to one document kind.
            If Not converter.BelegFreigabeAbfDelete(beleg.Handle) Then
                Throw New OfficeLineException(25020, converter.Errors.GetDescriptionSummary)
            End If
        Catch ex As Exception
            ''Fehler in allgemeinem OP-Fehlerbehandlungsblock
            belnetor.OfficeLine.Integration.Tools.LogError(ex, beleg.Errors)
        Finally
            If Errors.Count > 0 Then
                Errors.CopyTo(beleg.Errors)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' MDE-Sollbeleg aktualisieren mit Daten aus der PPS-Freigabe
    ''' </summary>
    ''' <param name="faBeleg"></param>
    ''' <param name="mitUnterFa"></param>
    Public Sub FreigabePpsUpdate(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal mitUnterFa As Boolean)
        ' Records whether this call set the re-entrancy flag in the parameter bag, so that Finally
        ' removes only a flag this call created.
        Dim ignoreGarritixPropertyFreigabePpsUpdate As Boolean = False

        Try

            ''Fertigungsauftrag schon bestätigt, kein GARRITIX mehr übertragen!
            If faBeleg.IstBeendet Then
                Return
            End If

            ''Property "GARRITIX übertragen per Freigabe PPS aktualisieren" Mandanten abfragen
            If Not ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250200482)) Then
                Return
            End If

            Dim existsMainMdeSollbeleg As Boolean = False
            Dim existsAntsMdeSollbeleg As Boolean = False

            ' A flag already set to a true value means an update of this kind is already running
            ' on this client. The nested call then stops instead of updating the same documents
            ' again.
            If _man.ParameterBag.ExistParameter("abaMdeFreigabePpsUpdateIgnoreGARRITIX") Then
                If ConversionHelper.ToBoolean(_man.ParameterBag.ShortValues("abaMdeFreigabePpsUpdateIgnoreGARRITIX")) Then
                    Return
                End If
            End If
            ' Set before any document is loaded and removed again in Finally, so nested calls made
            ' during the update see it.
            _man.ParameterBag.ShortValues("abaMdeFreigabePpsUpdateIgnoreGARRITIX") = -1
            ignoreGarritixPropertyFreigabePpsUpdate = True

            ''MDE-Sollbelege abfragen
            existsMainMdeSollbeleg = MdeBasicFunctions.MdeSollbelegExist(_man, faBeleg.BelegHandle, "FA", False, True, "", "")
            ' Same lookup as the one above, but with the fourth argument set to True. That variant
            ' is preferred below when it finds documents.
            existsAntsMdeSollbeleg = MdeBasicFunctions.MdeSollbelegExist(_man, faBeleg.BelegHandle, "FA", True, True, "", "")

            If Not existsMainMdeSollbeleg AndAlso Not existsAntsMdeSollbeleg Then
                Return
            End If

            ''MDE-Warteschlange normale Sollbelege Hauptmaschine
            Dim mdeBelegWhereClauses As String = String.Empty
            If existsAntsMdeSollbeleg Then
                ' When the True-variant lookup found documents, the where clause is built with
                ' that same flag; otherwise the flag is False.
                mdeBelegWhereClauses = SqlMdeBeleg.MdeSollbelegeClause(_man, faBeleg.BelegHandle, "FA", True, True, Nothing, "", "")
            Else
                mdeBelegWhereClauses = SqlMdeBeleg.MdeSollbelegeClause(_man, faBeleg.BelegHandle, "FA", False, True, Nothing, "", "")
            End If


            Dim belegSelectCmd As IGenericCommand
            belegSelectCmd = SqlMdeBeleg.MdeBelegeSelectCommand(_man, mdeBelegWhereClauses, "abaMdeBelege.MdeBelID", MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)

            ''MDE-Soll-/Bewegungsbelege lesen
            Using reader As IGenericReader = belegSelectCmd.ExecuteReader
                While reader.Read()
                    Dim sollbeleg As MdeBeleg = Nothing

                    '' neues Objekt mit abweichendem Jahr erzeugen
                    sollbeleg = New MdeBeleg
                    ' Each document is loaded in its own year. A stored year of 0 or less falls
                    ' back to the current client year.
                    If reader.GetInt16("Belegjahr") > 0 Then
                        sollbeleg.Initialize(_man, reader.GetInt16("Belegjahr"))
                    Else
                        sollbeleg.Initialize(_man, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
                    End If

                    ' Documents that fail to load are skipped but still disposed below.
                    If sollbeleg.Load(reader.GetString("MachineID"), reader.GetInt32("SessionID"), reader.GetInt64("MdeBelID"),
                            MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then

                        ' The error count taken before the update shows whether this document
                        ' added new errors. Only a changed document without new errors is saved,
                        ' so a half-updated document stays unsaved.
                        Dim fehlerVorher As Integer = faBeleg.Errors.Count
                        FreigabePpsUpdateMdeSollbeleg(faBeleg, sollbeleg, mitUnterFa)

                        '' Fix 20773
                        If sollbeleg.Dirty AndAlso faBeleg.Errors.Count = fehlerVorher Then
                            sollbeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False)
                        End If
                    Else
                    End If
                    ' Disposed on every loop pass, whether or not loading succeeded.
                    sollbeleg.Dispose()
                End While
                reader.Close()
            End Using

        Catch ex As Exception
            ''Fehler in allgemeinem OP-Fehlerbehandlungsblock
            belnetor.OfficeLine.Integration.Tools.LogError(ex, faBeleg.Errors)
        Finally
            If Errors.Count > 0 Then
                Errors.CopyTo(faBeleg.Errors)
            End If

            ' Removes the re-entrancy flag on every exit after it was set, including exceptions,
            ' so later calls on the same client are not blocked.
            If ignoreGarritixPropertyFreigabePpsUpdate Then
                _man.ParameterBag.RemoveParameter("abaMdeFreigabePpsUpdateIgnoreGARRITIX")
                ignoreGarritixPropertyFreigabePpsUpdate = False
            End If
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' MDE-Sollbeleg aktualisieren mit Daten aus der PPS-Freigabe
    ''' </summary>
    ''' <param name="mdeSollbeleg"></param>
    Private Sub FreigabePpsUpdateMdeSollbeleg(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg,
                                              ByVal mdeSollbeleg As MdeBeleg, ByVal mitUnterFa As Boolean)
        ' Kept outside the inner Try blocks so Finally can dispose a converter that an exception
        ' left behind.
        Dim converter As belnetor.OfficeLine.Wawi.MDE.BusinessLogic.MdeBelegConverterPps = Nothing

        Try
            ''langzeitarchivierung!!
            Try
                ' A copy of the document is saved in archive mode before anything changes, so the
                ' state before the reset is kept.
                Dim MdeArchiveBeleg As New MdeBeleg
                MdeArchiveBeleg.Initialize(_man, mdeSollbeleg.Belegjahr)
                MdeArchiveBeleg.CopyValues(mdeSollbeleg, True, False)
                MdeArchiveBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE, False)
                MdeArchiveBeleg.Dispose()

            Catch ex As Exception
                Throw
            End Try

            ' Quantities booked for this order (and, with mitUnterFa, its sub-orders) are removed
            ' before the conversion books them again.
            Try
                ''MDE-Positionsmengen Rücksetzen von MDE- und evtl. Unterfertigungsaufträgen 
                ResetMdeSollbelegMengen(faBeleg, mdeSollbeleg, mitUnterFa)
            Catch ex As Exception
                Throw
            End Try

            Try
                'MDE-soll-/Bewegungsbelege aktualisieren mit Daten aus der PPS-Freigabe
                converter = New belnetor.OfficeLine.Wawi.MDE.BusinessLogic.MdeBelegConverterPps
                converter.Initialize(_man, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr, mdeSollbeleg.MdeBelegKennzeichen,
                                 Erfassungsart.PPS_Fertigungsauftrag, MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF, True,
                                 New Renlarex.OfficeLine.Wawi.Basic.Message, Me.Errors)
                Dim ermittleBelegartForSammelbeleg As Boolean = False
                Dim isLagerbewegung As Boolean = False
                ' Only a collective document with ReferenzBelId -1 asks the converter to determine
                ' the document kind. It counts as a stock movement when its recipient equals
                ' client property 250200446, compared without case; a blank property never
                ' matches.
                If (mdeSollbeleg.IstSammelbeleg) AndAlso (mdeSollbeleg.ReferenzBelId = -1) Then
                    ermittleBelegartForSammelbeleg = True
                    Dim mdeEmpfaenger As String = String.Empty
                    mdeEmpfaenger = ConversionHelper.ToString(_man.PropertyManager.GetValue(250200446, ""))
                    If Not Info.IsNullOrEmpty(mdeEmpfaenger) Then
                        If String.Equals(mdeSollbeleg.Empfaenger, mdeEmpfaenger, StringComparison.InvariantCultureIgnoreCase) Then
                            isLagerbewegung = True
                        End If
                    End If
                End If

                ' The converter works directly on the loaded document, which lets the caller see
                ' Dirty and save it.
                converter.MdeBeleg = mdeSollbeleg

                If Not converter.ConvertPpsBeleg2MdeBeleg(faBeleg, "", ermittleBelegartForSammelbeleg,
                                                          isLagerbewegung, True, True, True, True, "") Then
                    Throw New OfficeLineException(String.Format(My.Resources.Resources.errFreigabeForBelegX0FailedX1, faBeleg.BelegHandle, converter.Errors.GetDescriptionSummary))
                End If
                ' After a successful conversion the converter is disposed and set to Nothing, so
                ' Finally does not dispose it a second time.
                converter.Dispose()
                converter = Nothing

            Catch ex As Exception
                Throw
            End Try

        Catch ex As Exception
            ' This Sub never throws. After a failure the caller does not save the document.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, faBeleg.Errors)
        Finally
            If converter IsNot Nothing Then
                converter.Dispose()
                converter = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rücksetzen von MDE-Positionsmengen von MDE- und evtl. Unterfertigungsaufträgen nach PPS-Teilrückmeldung
    ''' </summary>
    ''' <param name="faBeleg"></param>
    ''' <param name="mdeSollbeleg"></param>
    Private Sub ResetMdeSollbelegMengen(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal mdeSollbeleg As MdeBeleg,
                                        ByVal mitUnterFa As Boolean)
        ' Resets the references that point to this order in every article position. Other position
        ' types are left unchanged.
        Dim mdePos As MdeBelegPosition

        Try
            ''Positionenschleife TOP-Level
            For Each mdePos In mdeSollbeleg.MdePositionen
                If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    ResetMdeSollbelegPosMenge(faBeleg, mdePos)
                Else
                    ''nur Artikel-Positionen verarbeiten!
                End If
            Next mdePos

            ''Unterfertigungsaufträge ticken
            If mitUnterFa Then
                Dim faChildBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
                For Each faChildBeleg In faBeleg.Belege
                    Me.ResetMdeSollbelegMengen(faChildBeleg, mdeSollbeleg, mitUnterFa)
                Next
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Rücksetzen von MDE-Positionsmengen nach PPS-Teilrückmeldung
    ''' </summary>
    ''' <param name="faBeleg"></param>
    ''' <param name="mdePos"></param>
    Private Sub ResetMdeSollbelegPosMenge(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal mdePos As MdeBelegPosition)
        ' For each position reference of type "FA" with this order's handle, the referenced base
        ' quantity is taken back out of the parent position. Component positions of a parts list
        ' are handled the same way.
        Dim mdePosRef As MdePositionReferenz
        Dim menge As Decimal

        Try
            ''Positionsmenge zurücksetzen
            For Each mdePosRef In mdePos.MdePosReferenzen
                If mdePosRef.ReferenzBelId = faBeleg.BelegHandle AndAlso mdePosRef.ReferenzTyp = "FA" Then
                    ' Read before zeroing: with parent MengeBasis 10 and reference MengeBasis 4,
                    ' the parent ends at 6 and the reference at 0. Reading it after zeroing would
                    ' subtract 0.
                    menge = mdePosRef.MengeBasis
                    mdePosRef.MengeBasis = 0D
                    mdePosRef.Menge = 0D
                    With mdePosRef.Parent
                        .MengeBasis -= menge
                        ' The display quantity is recomputed from the new base quantity with the
                        ' parent's quantity type, so both values stay consistent.
                        mdePosRef.Parent.Menge = mdePosRef.Parent.ConvertBasisMenge(mdePosRef.Parent.MengeBasis, CType(mdePosRef.Parent.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart))
                    End With
                    '' Chargen-Mengen löschen
                    mdePosRef.MdePosRefChargen.Clear()
                End If
            Next

            ''alle StücklistenPositionen parsen
            If Not mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then
                ' Recurses into each component. Nested parts lists are processed to any depth,
                ' each with the same order handle.
                For Each mdeCompPosAlt As MdeBelegPosition In mdePos.Stueckliste
                    Me.ResetMdeSollbelegPosMenge(faBeleg, mdeCompPosAlt)
                Next mdeCompPosAlt
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

End Class
