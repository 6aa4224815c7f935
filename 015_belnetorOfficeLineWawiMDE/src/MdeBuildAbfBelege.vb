Option Explicit On
Option Strict On

Imports Renlarex.OfficeLine.Data.Entities.Main
Imports belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' <para>Kapselt die Funktionen, die einen Beleg (Sage100-ABF-Beleg) 
''' und die dazu gehörenden Positionen anlegen.</para>
''' </summary>
Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase

    ''' <summary>
    ''' Name des Moduls (zur Fehlerzuordnung/Logging)
    ''' </summary>
    Private Const _modulname As String = "MdeBuildAbfBelege"

#Region "Member und Properties"
#Region "Sage100-Belegobjekte"
    ''' <summary>
    ''' OfficeLine-Zielbeleg (Property)
    ''' </summary>
    Private WithEvents _abfBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg

#End Region

    Private _belegArten As Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten

#Region "Semaphores"
    Private _semaphoreAbfZielbeleg As Renlarex.Core.MultiUser.Semaphore
#End Region

    Private _addInEK As Object
    Private _addInVK As Object
#End Region

#Region "Events, die an den Aufrufer weitergereicht werden (Fortschritt + Status)"

    ''' <summary>
    ''' <para>Wird ausgelöst, damit Anwender eine Fortschrittsanzeige initialisieren kann.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Event MeterInit As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs)

    ''' <summary>
    ''' <para>Wird ausgelöst, damit Anwender eine bestehende Fortschrittsanzeige aktualiseren kann.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Event MeterUpdate As EventHandler(Of Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)

    ''' <summary>
    ''' <para>Wird zum Entfernen der Fortschrittsanzeige ausgelöst.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Event MeterRemove As EventHandler(Of EventArgs)

    ''' <summary>
    ''' <para>Wird zum Anzeigen des Status ausgelöst.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Event StatusSet As EventHandler(Of Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs)

    ''' <summary>
    ''' <para>Wird zum Entfernen der Statusanzeige ausgelöst.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region

#Region "MeterInit, MeterRemove, MeterUpdate"

    ''' <summary>
    ''' <para>Delegiert das MeterInit-Event von abfBeleg an den Aufrufer.</para>
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="evArgs"></param>
    ''' <remarks></remarks>
    Private Sub AbfBeleg_1_MeterInit(ByVal sender As Object, ByVal evArgs As Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs) Handles _abfBeleg.MeterInit

        ' Forwards the original sender and arguments unchanged.
        RaiseEvent MeterInit(sender, evArgs)

    End Sub

    ''' <summary>
    ''' <para>Delegiert das MeterRemove-Event von abfBeleg an den Aufrufer.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AbfBeleg_1_MeterRemove() Handles _abfBeleg.MeterRemove

        ' Raised with Me as sender instead of the document.
        RaiseEvent MeterRemove(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' <para>Delegiert das MeterUpdate-Event von abfBeleg an den Aufrufer.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AbfBeleg_1_MeterUpdate() Handles _abfBeleg.MeterUpdate

        ' Raised with fresh, empty arguments and Me as sender, so no values from the
        ' document's update are passed on.
        RaiseEvent MeterUpdate(Me, New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)

    End Sub

#End Region

#Region "StatusInit, StatusRemove"

    ''' <summary>
    ''' <para>Delegiert das StatusInit-Event von abfBeleg an den Aufrufer.</para>
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="taskInit"></param>
    ''' <remarks></remarks>
    Private Sub AbfBeleg_1_StatusInit(ByVal sender As Object, ByVal taskInit As Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs) Handles _abfBeleg.StatusSet

        RaiseEvent StatusSet(sender, taskInit)

    End Sub

    ''' <summary>
    ''' <para>Delegiert das StatusRemove-Event von abfBeleg an den Aufrufer.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AbfBeleg_1_StatusRemove() Handles _abfBeleg.StatusReset

        RaiseEvent StatusReset(Me, New EventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' Returns the purchase add-in when the loaded document has the purchase capture type 4100,
    ''' otherwise the sales add-in. Without a loaded document it returns Nothing, whether or not
    ''' an MDE record is set.
    ''' </summary>
    Private ReadOnly Property AddIn As Object
        Get

            If Not Beleg Is Nothing Then
                If Beleg.Erfassungsart = CType(4100S, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) Then
                    Return _addInEK
                Else
                    Return _addInVK
                End If
            ElseIf Not MdeBeleg Is Nothing Then
                Return Nothing
            Else
                Return Nothing
            End If

        End Get
    End Property
#Region "Semaphores und SemaphoreName"
    Private Property SemaphoreAbfZielbeleg As Renlarex.Core.MultiUser.Semaphore
        Get
            Return _semaphoreAbfZielbeleg
        End Get
        Set(ByVal value As Renlarex.Core.MultiUser.Semaphore)
            ' Assigning a new semaphore first disposes the previous one, so setting the
            ' property to Nothing releases the current document lock.
            If Not _semaphoreAbfZielbeleg Is Nothing Then
                _semaphoreAbfZielbeleg.Dispose()
                _semaphoreAbfZielbeleg = Nothing
            End If
            _semaphoreAbfZielbeleg = value
        End Set
    End Property

#End Region

#Region "Initialize (1)"
    ''' <summary>
    ''' OfficeLine-Zielbeleg (Fremdangabe, kein Intenr mehr)
    ''' </summary>
    Public Property Beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
        Get
            ' Assigning a document here before InitBeleg makes InitBeleg keep it without
            ' loading or locking.
            Return _abfBeleg
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
            _abfBeleg = value
        End Set
    End Property


    ''' <summary>
    ''' <para>Prüft Voraussetungen und initialisiert die von dieser Klasse verwendeten Eigenschaften (Member, Properties).</para>
    ''' </summary>
    ''' <param name="man">Mandantenobjekt von OfficeLine.</param>
    ''' <param name="belegjahr"></param>
    ''' <param name="mdeBeleg">Quellbeleg</param>
    ''' <param name="Errors">Fehlerobjekt</param>
    ''' <returns>True, wenn erfolgreich.</returns>
    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean

        _belegArten = New Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten

        ' The base class receives mdeBeleg.Errors; the Errors argument is not passed on.
        ' _belegArten is created before the base initialisation runs.
        MyBase.Initialize(man, belegjahr, mdeBeleg, mdeBeleg.Errors, autoVerarbeiten)

        ' When validation fails, the result stays False. In automatic processing even a single
        ' warning makes the result False, because Count includes warnings. In manual mode only
        ' errors count.
        If Validate() Then
            If autoVerarbeiten Then
                'Initialize() GELINGT, wenn
                ' - KEIN Fehler(!) beim Initialisieren vorliegt,
                ' - WENN Warnungen vorliegen, MUSS das komplette Dokument Fehlerfrei sein (NumberOfErrors=0)
                Initialize = (Me.Errors.Count = 0)

            Else
                '- es darf keine Fehler vorliegen,
                '- Warnungen werden ggf. später angezeigt (Detailtabelle)
                Initialize = (Me.Errors.NumberOfErrors = 0)

            End If

        Else
        End If

    End Function 'Initialize

    Public Overrides Sub Message_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)

        MyBase.Message_MessageBox(sender, e)

    End Sub

#End Region


#Region "InitBeleg (2)"
    ''' <summary>
    ''' <para>Initialisiert das Belegintern, ausgehend vom NLH-Beleg.</para>
    ''' <para>'Falls ReferenzBelId gesetzt ist, wird auf Basis<br />
    ''' des OfficeLine-Zielbelegs ein neuer Zielbeleg angelegt.</para>
    ''' </summary>
    ''' <returns>True, wenn erfolgreich.</returns>
    Public Function InitBeleg(ByRef addIn As Object) As Boolean
        Dim strAppend As String = String.Empty
        Dim bFehler As Boolean = False
        Dim bDeleted As Boolean = False

        InitBeleg = False
        Try
            Debug.Print(String.Format("{0} Methode '{1}' aufgerufen.", mdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & System.Reflection.MethodBase.GetCurrentMethod.Name))


            ' A document that is already assigned, for example through the Beleg property, is
            ' kept as it is. Only the addIn argument is stored and no lock is taken.
            If Not _abfBeleg Is Nothing Then
                'Beleg wurde schon anderweitig geladen/angelegt
                'Nur Auftragskopf/Add-In setzen
                If _abfBeleg.Erfassungsart = CType(4100S, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) Then
                    _addInEK = addIn
                Else
                    _addInVK = addIn
                End If
                Return True
            End If

            Dim _erfArtOL As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart
            Dim _vorschlagsWert As String
            Dim strMeldung As String

            ' The purchase/sales decision fixes the capture type, the add-in slot used later
            ' by AddIn, the text inserted into error messages and the lock name.
            If MdeBelegarten.MdeBelegartIstEK(Man, mdeBeleg.MdeBelegKennzeichen) = True Then
                _addInEK = addIn
                _erfArtOL = CType(4100S, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)                'EK
                strAppend = "Einkaufsbeleg"
                _vorschlagsWert = "Beleg (EK)"
            Else
                _addInVK = addIn
                _erfArtOL = CType(4000S, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)                'VK
                strAppend = "Verkaufsbeleg"
                _vorschlagsWert = "Beleg (VK)"
            End If

            Dim bErrorFound As Boolean = False
            Dim lngID As Integer = 0

            ' Releases any lock left from an earlier call before a new target document is
            ' looked up.
            Me.SemaphoreAbfZielbeleg = Nothing

            ' In NichtFortsetzen mode a new document is always created. In Sollbeleg mode the
            ' lookup also uses MdeSollbeleg, and in Vorgang mode it does not. Any other mode
            ' leaves lngID at 0, which leads to a new document further down.
            If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, mdeBeleg.MdeBelegKennzeichen) = MdeEnum.MdeZielbelegFortsetzenModus.NichtFortsetzen Then
                If Not InitAbfBeleg() Then
                    bFehler = True
                    Return False
                End If
            Else
                If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, mdeBeleg.MdeBelegKennzeichen) = MdeEnum.MdeZielbelegFortsetzenModus.Sollbeleg Then
                    lngID = glGetOLZielbelegID(Man, mdeBeleg.MdeBelegKennzeichen, mdeBeleg.ReferenzBelId, mdeBeleg.MdeSollbeleg)
                ElseIf MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, mdeBeleg.MdeBelegKennzeichen) = MdeEnum.MdeZielbelegFortsetzenModus.Vorgang Then
                    lngID = glGetOLZielbelegID(Man, mdeBeleg.MdeBelegKennzeichen, mdeBeleg.ReferenzBelId, Nothing)
                End If

                If lngID > 0 Then
                    ' Takes a write lock keyed by the EK/VK label and the document ID, so two
                    ' users cannot continue the same document. A failed lock throws. The Catch
                    ' block turns that into a False result with the lock user in the message.
                    SemaphoreAbfZielbeleg = Man.MultiUserServiceMain.AquireSemaphore(_vorschlagsWert, lngID.ToString, Renlarex.Core.MultiUser.SemaphoreLockMode.Write)
                    If Me.SemaphoreAbfZielbeleg.Failed Then
                        bErrorFound = True
                        'Fehler erzeugen, dass der Beleg bereits von einem anderen Anwender bearbeitet wird.
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5400, String.Format(My.Resources.Resources.ErrBelegGespert, SemaphoreAbfZielbeleg.LockUser))
                    End If
                End If

                ' The existing document is loaded only when an ID was found and the lock
                ' succeeded. Otherwise a new document is created.
                If lngID > 0 And Not bErrorFound Then
                    _abfBeleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(Me.Man, _erfArtOL)
                    ' If loading fails, the half-built document is discarded and the lock is
                    ' released before throwing.
                    If _abfBeleg.Load(CInt(lngID)) Then
                        'OK
                    Else
                        _abfBeleg = Nothing
                        ToolsErrors.DisposeSemaphore(SemaphoreAbfZielbeleg)
                        Dim strLadeFehler As String = String.Format("Beleg (ID={0}) konnte nicht initializiert werden", lngID)
                        lngID = 0
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5400, strLadeFehler)
                    End If

                    bDeleted = False
                    ' Only a saved document whose document type transfers to financial
                    ' accounting, and which already carries a financial accounting handle, is
                    ' passed to deleteBelegFibu before it is changed.
                    If _abfBeleg.Speicherstatus = Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus.Gespeichert AndAlso _abfBeleg.Belegart.FibuUebergabe Then
                        If _abfBeleg.FibuHandle > 0 Or _abfBeleg.VKFibuHandleWarenbestand > 0 Or _abfBeleg.VKFibuHandleWareneinsatz > 0 Or _abfBeleg.VKFibuHandleVerrechneteAnzahlung > 0 Or _abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung > 0 Then
                            bDeleted = True
                        End If
                    End If

                    If bDeleted Then
                        If deleteBelegFibu(Man, _abfBeleg) Then
                        Else
                        End If
                    End If

                    ' Date and user fields are refreshed only on a continued document. New
                    ' documents get them from InitAbfBeleg.
                    UpdateBelegdatum()
                    UpdateUserFields()
                Else
                    If Not InitAbfBeleg() Then
                        bFehler = True
                        Return False
                    End If
                End If
            End If

            If bFehler Then
                Return False
            End If

            'Einlagerungstest
            Select Case (_abfBeleg.Belegart.LagerbuchungWirkung)

                Case 1
                    'Beleg bucht Zugang im Lager
                    Dim sEinlagerungsmethode As Integer
                    sEinlagerungsmethode = Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode

                    Select Case (sEinlagerungsmethode)
                        Case 0, 10, 20
                            'OK 
                        Case Else
                            'Einlagerungsmethode nicht 0-Fifo, 10-Gemischt, 20-LIFO
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5400, My.Resources.Resources.ErrEinlagerungsmethode)
                    End Select

                Case -1
                    'Beleg bucht Abgangg im Lager
                    Dim sAuslagerungsmethode As Integer
                    sAuslagerungsmethode = Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode
                    Select Case (sAuslagerungsmethode)
                        Case 0
                            'OK
                        Case Else
                            'Auslagerungsmethode nicht 0-Fifo
                            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5400, My.Resources.Resources.ErrAuslagerungsmethode)
                    End Select

            End Select

            ' The document is derived from the reference document only when one is given and
            ' no existing document was continued. A lngID of 0 covers both NichtFortsetzen and
            ' "nothing found".
            If mdeBeleg.ReferenzBelId > 0 And lngID = 0 Then
                'Zielbeleg anlegen, weil ReferenzBelId definiert ist

                If Not BelegTransform(mdeBeleg.ReferenzBelId, True, mdeBeleg) Then
                    'Fehler beim Transformieren des Zielbelegs
                    strMeldung = MdeConst.LoadResString(1111)    'Fehler beim Anlegen des %1Belegs.
                    strMeldung = Renlarex.Core.Tools.StringHelper.ReplaceString(strMeldung, strAppend)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5400, strMeldung)
                End If
                Debug.Print(String.Format("InitAbfBeleg: ABF-Beleg enthält {0} Positionen nach BelegTransform().", Beleg.Positionen.Count))

                'Frage die Zahlungskondition des Quellbelegs ab
                getZahlungskond(mdeBeleg.ReferenzBelId, False)
            End If

            ' The pallet container always comes from the target document and is always
            ' initialised. Values from the MDE record are copied in first, but only when that
            ' record has a container.
            If MitPaletten Then
                Dim cncEinlage As belnetor.OfficeLine.Integration.Paletten.ILadungstraegerContainer

                cncEinlage = PalettenIntegrationFactory.GetLadungstraegerContainer(Beleg)
                If Not mdeBeleg.LadungstraegerContainer Is Nothing Then
                    cncEinlage.CopyValues(Man, mdeBeleg.LadungstraegerContainer)
                End If
                cncEinlage.Init(Beleg)
            End If
            Beleg.RefreshSepaMandat(True, False)

            ' The bag flags are written only when no errors were collected.
            ' belnetorAutoVerarbeiten is always set from True, while belnetorSilentMode
            ' carries the AutoVerarbeiten setting.
            If Not Me.Errors.NumberOfErrors > 0 Then

                _abfBeleg.Bag.ShortValues("belnetorAutoVerarbeiten") = Renlarex.Core.Tools.ConversionHelper.ToInt16(True)
                _abfBeleg.Bag.ShortValues("belnetorSilentMode") = Renlarex.Core.Tools.ConversionHelper.ToInt16(AutoVerarbeiten)

            Else
                bFehler = True
            End If

            Return Not bFehler
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            bFehler = True
            Return False
        Finally
            ' Every failure path, including the exceptions thrown above, ends here. The lock
            ' is released, a summary error is appended, and the errors are copied onto the MDE
            ' record when they are held in a separate object, so the caller sees them there.
            If bFehler Then
                If Not _semaphoreAbfZielbeleg Is Nothing Then
                    _semaphoreAbfZielbeleg.Dispose()
                End If
                Errors.AppendError(5400, String.Format(My.Resources.Resources.ErrInitAbfBelegFailed, Errors.GetDescriptionSummary))
                If Not Errors Is MdeBeleg.Errors Then
                    'Die Fehler zunächst im OL-String angehäuft -> in der CacheInfo/StateInfo des NLH-Belegs übertragen
                    Errors.CopyTo(MdeBeleg.Errors)
                End If
            End If

            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", _
                        MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::" & System.Reflection.MethodBase.GetCurrentMethod.Name, InitBeleg, Errors.NumberOfErrors, Errors.NumberOfWarnings))
        End Try

    End Function 'InitBeleg

#End Region

    ''' <param name="zusammenfassen">True, wenn dieselbe Position zusammengefasst werden soll.
    ''' Dann MUSS posMain True sein.</param>
    Public Function AddPosition(ByVal mdePos As MdeBelegPosition, _
    ByVal posMain As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, ByVal zusammenfassen As Boolean) As Boolean
        ' Calls the wider overload with Nothing as its fourth argument.
        Return AddPosition(mdePos, posMain, stueck, Nothing, zusammenfassen)
    End Function


End Class 'MdeBuildAbfBelege
