' Releases MDE source documents of one capture type, purchase or sales, into MDE target documents.
' LoadQuellBeleg needs the capture type set by the Initialize overload that takes it.
' CheckBelegFreigaben runs a GARRITIX list first and then the standard permission check.
' PrepareFreigabe sets the protocol flag and detects more than one recipient from the document ids
' in ParamBelIdList. BelegFreigeben converts header and positions into MdeBeleg and saves it,
' split into single documents during a collective release. The fields these members share are
' _erfassungsart, _istSammelempfaenger, _abfFreigabeMode and the quantity mode.
Imports belnetor.Sage100.Integration
Imports belnetor.Sage100.Integration.Tools
Imports belnetor.Sage100.Wawi.Mde
Imports belnetor.OfficeLine.Integration
Imports belnetor.Basic.Tools
Imports belnetor.Sage100.Shared
Imports belnetor.Basic.Basic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Core.Common
Imports belnetor.Sage100.Integration.ExtendedExceptions

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Vorgangserfüllung vom WEA/Lieferavis zum Beleg über Vorgangserfüllung durchgeführt werden.
    ''' Sonst direkt via Komissionsabstimmung oder Warenbewegung
    ''' </summary>
    Public Const VorgangserfuellungVerwenden As Boolean = False

    ''' <summary>
    ''' BelegFreigeben raises StatusReset in its Finally block, so it fires after every document,
    ''' whether conversion succeeded or failed.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Stays Erfassungsart.Unbekannt until the Initialize overload with a capture type succeeds,
    ''' and LoadQuellBeleg refuses to run until then.
    ''' </summary>
    Public ReadOnly Property Erfassungsart As Erfassungsart
        Get
            Return _erfassungsart
        End Get
    End Property

    Private _printAbfBelege As AbfBelege
    Public ReadOnly Property PrintAbfBelege As AbfBelege
        Get
            ' Created on first read, so callers never receive Nothing; there is no setter to
            ' replace it.
            If _printAbfBelege Is Nothing Then
                _printAbfBelege = New AbfBelege()
            End If

            Return _printAbfBelege
        End Get
    End Property

    ''' <summary>
    ''' PrepareFreigabe writes the field directly and only ever to True. It does so when the
    ''' selected documents have more than one distinct A0Empfaenger, and nothing shown sets it back
    ''' to False.
    ''' </summary>
    Private _istSammelempfaenger As Boolean
    Public Property IstSammelempfaenger As Boolean
        Set(value As Boolean)
            If Not value.Equals(_istSammelempfaenger) Then
                _istSammelempfaenger = value
            End If
        End Set
        Get
            Return _istSammelempfaenger
        End Get
    End Property

    Private _erfassungsart As Erfassungsart
    ''' <summary>
    ''' PrepareFreigabe reads this mode: with AbfFreigabeModeVersandVk it skips the lookup of the
    ''' delete-after setting, so deleteAfter keeps its default.
    ''' </summary>
    Private _abfFreigabeMode As AbfFreigabeModes = AbfFreigabeModes.AbfFreigabeModeDefault

    Public ReadOnly Property AbfFreigabeMode As AbfFreigabeModes
        Get
            Return _abfFreigabeMode
        End Get
    End Property

    ''' <summary>
    ''' Reassigned at the start of each BelegFreigeben from that call's source document, so it
    ''' reflects the document converted last.
    ''' </summary>
    Private _mdeBelegFreigabeMengeModus As AbfBelegFreigabeMengeModus
    Public ReadOnly Property MdeBelegFreigabeMengeModus As AbfBelegFreigabeMengeModus
        Get
            Return _mdeBelegFreigabeMengeModus
        End Get
    End Property

    Private _mdeBelegFreigabeMengeBelegartQuelle As String
    Public ReadOnly Property MdeBelegFreigabeMengeBelegartQuelle As String
        Get
            Return _mdeBelegFreigabeMengeBelegartQuelle
        End Get
    End Property

    Private _abfQuellbelege As AbfBelege

    ''' <summary>
    ''' Acts as a cache keyed by the document id text that LoadQuellBeleg checks before loading from
    ''' the database. Setting Nothing is allowed; the next read then creates a fresh empty
    ''' collection.
    ''' </summary>
    Public Property AbfQuellbelege As AbfBelege
        Get
            If _abfQuellbelege Is Nothing Then
                _abfQuellbelege = New AbfBelege()
            End If

            Return _abfQuellbelege
        End Get
        Set(value As AbfBelege)
            _abfQuellbelege = value
        End Set
    End Property

    Sub New()
        Call initializeObjects()
    End Sub

    ''' <summary>
    ''' Initialisierung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegjahr">Jahr oder 0</param>
    ''' <param name="mdeBelegart">Belegart</param>
    ''' <param name="erfassungsart">Quell-Erfassungsart</param>
    ''' <param name="modeAutoFreigabe">Manuelle oder automatische Freigabe (Eingangsrechnung wurde mit dem Modus (MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE) Automatikfreigabe durchgeführt</param>
    ''' <returns>True bei Erfolg, False sonst</returns>
    Overridable Overloads Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBelegart As String, ByVal erfassungsart As Erfassungsart, ByVal modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES, ByVal suppressMessages As Boolean, ByVal message As Message, ByVal errors As ApplicationStateInfo) As Boolean
        Try
            ' An unknown capture type is rejected before the base Initialize runs. The exception
            ' is handled by the Catch below like any other.
            If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Unbekannt Then
                Throw New ArgumentNullException("Erfassungsart")
            End If
            If Initialize(man, belegjahr, mdeBelegart, modeAutoFreigabe, suppressMessages, message, errors) Then
                ' The capture type is stored only after the base Initialize returns True, so a
                ' failed call leaves the previous value in place.
                Me._erfassungsart = erfassungsart
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Without an error collection the exception propagates to the caller; with one it is
            ' logged there and False is returned.
            If Me.Errors Is Nothing Then
                Throw
            End If
            Call LogError(ex, Me.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hinterlegen des AbfFreigabeModes
    ''' </summary>
    Public Sub SetAbfFreigabeMode(ByVal mode As AbfFreigabeModes)
        If Not mode.Equals(_abfFreigabeMode) Then
            _abfFreigabeMode = mode
        End If
    End Sub

    ''' <summary>
    ''' Prüft Freigabeberechtigungen UserID und PosID auf geforderten Berechtigungen in HprojektBerecht bzw HprojektInfBer 
    ''' </summary>
    ''' <param name="quellBeleg">NULL oder ein Beleg(Obj) der konkreten ERFA </param>
    ''' <param name="belId">Der (Teil)Beleg</param>
    ''' <param name="posIdList">Komma-separierte Liste von POS.IDs</param>
    ''' <param name="allBelege">Alle Belege prüfen</param>
    ''' <returns>True - wenn alles erlaubt ==> vom Parser übernommen, False sonst ==> Exception</returns>
    Public Overrides Function CheckBelegFreigaben(ByVal quellBeleg As Object, ByVal belId As Integer, posIdList As String, allBelege As Boolean) As Boolean
        Try
            Dim err = New ApplicationStateInfo
            ' Nothing passes through this assignment unchanged; an object that is not a Beleg
            ' raises an InvalidCastException, which the outer Catch rethrows.
            Dim qBeleg As Beleg = quellBeleg
            Dim args = New ParameterBag
            args.IntegerValues("BelID") = belId
            args.StringValues("PosIdList") = posIdList
            ' CShort on a Boolean gives -1 for True and 0 for False in Visual Basic, so the
            ' GARRITIX sees -1, not 1.
            args.ShortValues("allBelege") = CShort(allBelege)
            ' The GARRITIX list reads the converter, MdeBeleg, source document, collective flag
            ' and args from this context. It reports back through Cancel and
            ' KeinePruefungVorhandeneFreigaben.
            Dim cx As New GarritixContextMdeBelegConverterAbf(Me, MdeBeleg, qBeleg, IstSammelbelegFreigabe, err, "",
                                                 args)

            LoggerNLog.Info("Freigabe Abf (CheckBelegFreigaben): Start GARRITIX-Call 'belnetorMdeBelegFreigabeAbfCheckBelegFreigabe'")
            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeAbfCheckBelegFreigabe), cx)
            ' A cancel that carries errors moves them into Errors and then continues to the checks
            ' below. A cancel without any error becomes an exception.
            If cx.Cancel Then
                If err IsNot Nothing AndAlso err.Count > 0 Then
                    err.CopyTo(Errors)
                    err.Clear()
                Else
                    Throw New OfficeLineException("Abbruch aus CommonMethod.")
                End If
            End If

            ' The GARRITIX can waive the standard permission check; the method then returns True
            ' without calling CheckFreigaben.
            If cx.KeinePruefungVorhandeneFreigaben Then
                LoggerNLog.Info("Freigabe Abf (CheckBelegFreigaben): Ende GARRITIX-Call (KeinePruefungVorhandeneFreigaben)")
                Return True
            End If
        Catch
            Throw
        End Try

        Try
            Dim err = New ApplicationStateInfo
            ' Stage two always runs unless the GARRITIX waived it. Errors from stage one are not
            ' passed in, because a fresh err collects only CheckFreigaben's findings.
            If CheckFreigaben(belId, posIdList, allBelege, err) Then
                Return True
            End If
            ' Every path ends in True or an exception, so callers never see False; a failed check
            ' is reported as code 5405 with the collected descriptions.
            Throw New OfficeLineException(5405, err.GetDescriptionSummary())
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Belegfreigabe von Beleg(Pos) durchführen
    ''' </summary>
    ''' <param name="belIdList">Pflichtfeld - Komma-getrennte Liste von Beleg-IDs (mehrere Belege möglich)</param>
    ''' <param name="posMode">BelegPos oder BelegAuftragPos</param>
    ''' <param name="posIdList">Optionale Komma-getrennte Liste von Positions-IDs</param>
    ''' <param name="allBelege">Sämtliche der DI aktuell sichtbaren gültigen Belege in der übergebenen Belegliste</param>
    ''' <param name="mdeUser4Beleg">Das freigebende Userkürzel</param>
    ''' <returns>Erfolg der Freigabe</returns>
    ''' <remarks>
    ''' unterstützt Sammelfreigaben über beliebige Belege in dem angegebenen Quellenmandanden </remarks>
    Overridable Function BelegFreigabeAbf(belIdList As String, ByVal posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES, posIdList As String, allBelege As Boolean, mdeUser4Beleg As String) As Boolean
        ' Arguments are handed on in the base method's order, with posIdList ahead of posMode.
        Return BelegFreigabe(belIdList, posIdList, posMode, allBelege, mdeUser4Beleg)
    End Function

    ''' <summary>
    ''' Lädt einen Beleg der Kopfdaten zusammenstellen 
    ''' </summary>
    ''' <param name="key">Key=Id des Beleges im Quellsystem</param>
    ''' <returns>Instanz (Abgeleitetes Belegobjekt) des oder Nothing wenn der Beleg nicht geladen werden konnte</returns>
    Public Overrides Function LoadQuellBeleg(ByVal key As String) As Object
        If _erfassungsart = Erfassungsart.Unbekannt Then
            Throw New OfficeLineException(5405, "Erfassungsart nicht angegeben")
        End If

        Dim qBeleg As Beleg = Nothing
        Dim belId As Integer = 0
        Try
            ' A non-numeric key leaves belId at 0, and the cache lookup or Load(0) then decides
            ' the outcome.
            Integer.TryParse(key, belId)
            ' A prepared document in AbfQuellbelege is returned as it is without reloading; the
            ' key must match the stored text exactly.
            If AbfQuellbelege IsNot Nothing AndAlso AbfQuellbelege.Contains(key) Then
                ' vorgefertigte abf-quellbelege
                qBeleg = AbfQuellbelege(key)
            End If
            If qBeleg Is Nothing Then
                qBeleg = New Beleg(Man, _erfassungsart)
                If Not qBeleg.Load(belId) Then
                    ' The half-initialised document is disposed before the throw. The throw is
                    ' caught below and rewrapped with the prefix text.
                    qBeleg.Dispose()
                    Throw New OfficeLineException(5405, My.Resources.Resources.errBelegLoadFailed)
                End If
            End If
            Return qBeleg
        Catch ex As Exception
            ' Every failure here, including the 5405 thrown above, is rethrown as a new 5405 that
            ' carries only the original message.
            Throw New OfficeLineException(5405, "Quellbeleg initialisieren fehlgeschlagen. " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Vorbereitung der Freigabe: Protokollierung und Sammelempfänger ermitteln
    ''' </summary>
    Public Overrides Sub PrepareFreigabe()
        Try
            ' Example: in auto-release mode with AbfFreigabeModeVersandVk, deleteAfter stays
            ' KEINE. The next check then switches the protocol on.
            Dim deleteAfter As MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
            If _abfFreigabeMode <> AbfFreigabeModes.AbfFreigabeModeVersandVk Then
                If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                    If Erfassungsart = Erfassungsart.Einkauf Then
                        ' Purchase and all other capture types read separate property ids for the
                        ' delete-after setting.
                        deleteAfter = ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200433))
                    Else
                        deleteAfter = ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200436))
                    End If
                End If
            End If
            ' A protocol is written only for automatic release when no source documents are to be
            ' deleted afterwards; manual release leaves MitProtokoll untouched.
            If (ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE) AndAlso (deleteAfter = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE) Then
                MitProtokoll = True
            End If
            If IstSammelbelegFreigabe Then
                LoggerNLog.Info("Sammelfreigabe Abf (PrepareFreigabe): Anzahl der verschiedenen Empfänger ermitteln")
                Dim anzEmpfaenger = 0
                Dim belIds As New List(Of String)
                ' Only entries that parse as integers are kept and re-formatted. For example, "12,
                ' x,7" becomes "12" and "7", so only numeric text reaches the SQL IN list.
                For Each idText As String In If(ParamBelIdList, String.Empty).Split(","c)
                    Dim idValue As Integer
                    If Integer.TryParse(idText.Trim(), idValue) Then
                        belIds.Add(idValue.ToString())
                    End If
                Next
                Dim wh = String.Format("(Mandant = {0}) AND (BelID IN ( {1} ))", Man.Id, String.Join(",", belIds))
                ' The table follows the capture type: KHKEKBelege for purchase, KHKVKBelege
                ' otherwise. ReadUncommitted avoids waiting on locks held by other transactions.
                Dim stmt = "SELECT DISTINCT A0Empfaenger FROM {0} WITH(ReadUncommitted) WHERE {1}"
                If Erfassungsart = Erfassungsart.Einkauf Then
                    stmt = String.Format(stmt, "KHKEKBelege", wh)
                Else
                    stmt = String.Format(stmt, "KHKVKBelege", wh)
                End If
                Using rdr = Man.MainDevice.GenericConnection.ExecuteReader(stmt)
                    ' DISTINCT returns one row per recipient, so counting rows gives the number of
                    ' different recipients. Two or more mark the release as a collective
                    ' recipient.
                    Do While rdr.Read()
                        anzEmpfaenger += 1
                    Loop
                End Using
                If anzEmpfaenger > 1 Then
                    _istSammelempfaenger = True
                End If
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Konvertierung des Quellbeleges und der Positionen mit OnBedingungenPruefen (Prepare)
    ''' Erzeugung der Lagerbewegungsliste für alle Positionen
    ''' </summary>
    ''' <param name="quellBeleg">Quellenbeleg</param>
    ''' <returns>True oder False wenn Konvertierung nicht möglich</returns>
    Public Overrides Function BelegFreigeben(ByVal quellBeleg As Object, saveMdeBeleg As Boolean) As Boolean
        Dim qBeleg As Beleg = quellBeleg

        ' The quantity mode is resolved before the Try blocks, so an exception here or in the
        ' logging line reaches the caller instead of returning False.
        _mdeBelegFreigabeMengeModus = BelegFreigabeAbfData.AbfBelegartMdeBelegFreigabeMengeModus(Man, qBeleg)

        LoggerNLog.Info($"Freigabe Abf (BelegFreigeben): {qBeleg.Erfassungsart}::{qBeleg.Handle}")
        Try
            ' Narrows the requested position ids to those belonging to this document's handle.
            Dim posIdList As String = FilterBelPosIdList(ParamPosIdList, qBeleg.Handle, ",")

            Try
                ' The header is converted before the positions, which are then added to MdeBeleg.
                Call ConvertBelegkopf(qBeleg)

                Call ConvertBelegPositionen(qBeleg, posIdList, False)


                If saveMdeBeleg Then
                    ' During a collective release into a document type that is not itself
                    ' collective, MdeBeleg is split and each part is saved separately.
                    If IstSammelbelegFreigabe AndAlso Not MdeBelegart.IstSammelbeleg Then
                        LoggerNLog.Info($"Freigabe Abf (BelegFreigeben): {qBeleg.Erfassungsart}::{qBeleg.Handle} (saveMdeBeleg = True) -> Sammelfreigabe")

                        ' If every position has quantity 0, nothing is saved in this branch.
                        If MdeBeleg.MdePositionenAll.Any(Function(p) p.Menge <> 0D) Then
                            Dim mdeBelege As MdeBelege = MdeSammelbelegAufloesen(Man, MdeBeleg)
                            Dim vorherigerBeleg As MdeBeleg = Nothing
                            ' MdeBeleg is pointed at each part before SaveMdeSollbeleg, and a
                            ' part's errors are copied at the start of the next iteration. The
                            ' last part's errors are copied by the CopyTo after the branch,
                            ' because MdeBeleg still refers to that part.
                            For Each einzelBeleg As MdeBeleg In mdeBelege
                                If vorherigerBeleg IsNot Nothing Then
                                    vorherigerBeleg.Errors.CopyTo(Errors)
                                End If
                                MdeBeleg = einzelBeleg
                                Call SaveMdeSollbeleg(CType(qBeleg, Object))
                                vorherigerBeleg = einzelBeleg
                            Next
                        End If
                    Else
                        LoggerNLog.Info($"Freigabe Abf (BelegFreigeben): {qBeleg.Erfassungsart}::{qBeleg.Handle} (saveMdeBeleg = True) -> keine Sammelfreigabe")
                        SaveMdeSollbeleg(qBeleg)
                    End If
                Else
                    LoggerNLog.Info($"Freigabe Abf (BelegFreigeben): {qBeleg.Erfassungsart}::{qBeleg.Handle} (saveMdeBeleg = False)")
                End If

                MdeBeleg.Errors.CopyTo(Errors)

                ' The end timestamp is set only on the success path; an exception skips it and
                ' returns False after logging.
                Call SetTimestamp(MdeBeleg, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)

            Catch ex As Exception
                LogError(ex, Errors)
                Return False
            Finally
                RaiseEvent StatusReset(Me, New EventArgs())
            End Try

        Catch
            Throw
        End Try

        ' Reached only when the inner block completed without an exception.
        Return True
    End Function

End Class
