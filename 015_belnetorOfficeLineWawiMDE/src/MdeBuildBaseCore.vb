' Turns a captured MdeBeleg into postings and serves as the abstract base of the build engines.
' Initialize checks its arguments and stores the Mandant, the year and the document. It then reads
' the command parameters of the document's Belegart, decides whether pallets apply, locks the
' document and builds an MdeBelegHelper; all later steps share that helper's PalettenManager and
' prepared document. Subclasses implement Execute and call BeforeOLSave and AfterOLSave around
' their own saving, while UpdateBelegStatus, SaveBelegStatus or SaveErrors write the outcome back
' and the Sollbeleg routines add processed quantities to the target documents. One
' ApplicationStateInfo, normally the caller's, collects every error and warning along the way.
Option Strict Off

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE.BusinessLogic
Imports belnetor.OfficeLine.Wawi.MDE.DataAccess
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Erweiterungen.Chargen

''' <summary>
''' Subclasses supply Execute. Most other members assume Initialize has already run, because the
''' Mandant, the helper and the PalettenManager are only assigned there and are used without a
''' check.
''' </summary>
Public MustInherit Class MdeBuildBaseCore
    Implements IMdeBuildEngine

#Region "Fields N1"

    '//Basis
    Private _man As Mandant
    ''' <summary>
    ''' Initialize sets this and throws for a year of zero or below. The Belegjahr property can also
    ''' set it freely and applies no such check.
    ''' </summary>
    Private _belegjahr As Short
    ''' <summary>
    ''' Chooses the protocol type through the AutoVerarbeiten setter. In Initialize it also decides
    ''' whether non-error entries already count as failure; Initialize writes this field directly,
    ''' so the setter's side effects do not run there.
    ''' </summary>
    Private _autoverarbeiten As Boolean
    Private _trotzWarnungSpeichern As Boolean
    ''' <summary>
    ''' After Initialize this holds the caller's collection, so every AppendError and AppendWarning
    ''' below lands in the object the caller passed in. The Errors property creates a private
    ''' collection only while this is still Nothing.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    Private _mdeBeleg As MdeBeleg
    ''' <summary>
    ''' The MdeProtokoll property creates this on first use, with the Mandant stored at that moment
    ''' and a newly numbered JobID.
    ''' </summary>
    Private _mdeProtokoll As MdeProtokoll

    '//Paletten
    Private _quellPaletten As Paletten.PalettenCollectionBase
    Private _zielPaletten As Paletten.PalettenCollectionBase
    ''' <summary>
    ''' Initialize copies this from the helper, and the pallet properties, the online production
    ''' bookings and the print preparation all share it. It stays Nothing until Initialize has built
    ''' the helper, and several getters return Nothing or zero while that is so.
    ''' </summary>
    Private _palettenManager As IPalettenManager
    ''' <summary>
    ''' True only when both MdeBasicFunctions.HatRVB and the pallet licence check succeed in
    ''' Initialize. While it is False, BeforeOLSave and AfterOLSave skip all pallet work even if a
    ''' PalettenManager exists.
    ''' </summary>
    Private _mitPaletten As Boolean

    '//Commands
    Private _mdeBelegHelper As MdeBelegHelper

    '//Abacomms
    Private _message As Renlarex.OfficeLine.Wawi.Basic.Message
    ''' <summary>
    ''' Each Initialize replaces this with a new, empty MdeBelegResults, so results never carry over
    ''' between documents processed by the same engine instance.
    ''' </summary>
    Private _belegResults As MdeBelegResults

    '//Allgemein
    Private _mdeCommandParameters As IDictionary(Of String, String) = New Dictionary(Of String, String)

#End Region

#Region "Events"

    ''' <summary>
    ''' Visual Basic does not let a derived class raise an inherited event directly. Derived engines
    ''' therefore report progress, status and message boxes through the protected On... methods
    ''' below.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event MessageBox As EventHandler(Of belnetor.OfficeLine.Integration.MessageBoxEventArgs)

#End Region

#Region "Events firen"

    ''' <summary>
    ''' Overridable, so a derived engine can intercept a notification before subscribers see it.
    ''' Every On... method passes Me as the sender.
    ''' </summary>
    Protected Overridable Sub OnMeterInit(ByVal e As TaskMeterInitEventArgs)
        RaiseEvent MeterInit(Me, e)
    End Sub

    Protected Overridable Sub OnMeterRemove(ByVal e As EventArgs)
        RaiseEvent MeterRemove(Me, e)
    End Sub

    Protected Overridable Sub OnMeterUpdate(ByVal e As TaskMeterUpdateEventArgs)
        RaiseEvent MeterUpdate(Me, e)
    End Sub

    Protected Overridable Sub OnStatusReset(ByVal e As EventArgs)
        RaiseEvent StatusReset(Me, e)
    End Sub

    Protected Overridable Sub OnStatusSet(ByVal e As TaskStatusSetEventArgs)
        RaiseEvent StatusSet(Me, e)
    End Sub

    Protected Overridable Sub OnMessage(ByVal e As belnetor.OfficeLine.Integration.MessageBoxEventArgs)
        RaiseEvent MessageBox(Me, e)
    End Sub

#End Region

#Region "Properties N1"

    ''' <summary>
    ''' Created on first read, so callers can add to the list without a null check. The same list
    ''' instance is returned for the lifetime of the engine.
    ''' </summary>
    Protected ReadOnly Property LagerBuchungenBeforeExecute() As List(Of belnetorLagerplatzBuchung)
        Get
            If _lagerBuchungenBeforeExecute Is Nothing Then
                _lagerBuchungenBeforeExecute = New List(Of belnetorLagerplatzBuchung)()
            End If

            Return _lagerBuchungenBeforeExecute
        End Get
    End Property
    Private _lagerBuchungenBeforeExecute As List(Of belnetorLagerplatzBuchung)

    '//Basis

    Public Property Message() As Renlarex.OfficeLine.Wawi.Basic.Message Implements IMdeBuildEngine.Message
        Get
            ' Created on demand, so a caller reading Message before setting it never gets Nothing.
            ' Assigning Nothing leads to a new instance at the next read.
            If _message Is Nothing Then
                _message = New Renlarex.OfficeLine.Wawi.Basic.Message()
            End If
            Return _message
        End Get
        Set(ByVal Value As Renlarex.OfficeLine.Wawi.Basic.Message)
            _message = Value
        End Set
    End Property

    ''' <summary>
    ''' Attached to the Message of every stock booking in SaveOnlineProduktion. Message boxes raised
    ''' while those bookings are saved are therefore handled by BasicFunctions.Message_MessageBox.
    ''' </summary>
    Public Overridable Sub Message_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        BasicFunctions.Message_MessageBox(sender, e)
    End Sub

    ''' <summary>
    ''' Nothing until Initialize has run; almost every method below dereferences it through _man.
    ''' </summary>
    Public ReadOnly Property Man() As Mandant
        Get
            Return _man
        End Get
    End Property

    Public Property Belegjahr() As Short Implements IMdeBuildEngine.Belegjahr
        Get
            Return _belegjahr
        End Get
        Set(ByVal Value As Short)
            _belegjahr = Value
        End Set
    End Property

    Public Property AutoVerarbeiten() As Boolean Implements IMdeBuildEngine.AutoVerarbeiten
        Get
            Return _autoverarbeiten
        End Get
        Set(ByVal Value As Boolean)

            _autoverarbeiten = Value

            ' Reading MdeProtokoll here creates the protocol on first use. Setting this before
            ' Initialize therefore builds the protocol with whatever Mandant is stored at that
            ' time.
            If _autoverarbeiten Then
                Me.MdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
                If Not _palettenManager Is Nothing Then
                    ' Only turning automatic processing on is passed to the PalettenManager.
                    ' Turning it off leaves SilentMode as it was, and the assignment is skipped
                    ' when the value already matches.
                    If Not Object.Equals(_palettenManager.SilentMode, _autoverarbeiten) Then
                        _palettenManager.SilentMode = _autoverarbeiten
                    End If
                End If
            Else
                Me.MdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
            End If
        End Set
    End Property

    Public ReadOnly Property Errors() As ApplicationStateInfo Implements IMdeBuildEngine.Errors
        Get
            ' Created here only when Initialize received Nothing or has not run yet; otherwise
            ' this returns the caller's instance.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' MdeBelegVorbereiten replaces this with the helper's prepared document. After that call,
    ''' every member that works on MdeBeleg operates on the prepared copy, not on the object passed
    ''' to Initialize.
    ''' </summary>
    Public Property MdeBeleg() As MdeBeleg
        Get
            Return _mdeBeleg
        End Get
        Protected Friend Set(ByVal Value As MdeBeleg)
            _mdeBeleg = Value
        End Set
    End Property

    Public Property MdeProtokoll() As MdeProtokoll Implements IMdeBuildEngine.MdeProtokoll
        Get
            ' The protocol is initialized with the Mandant and takes a new number for
            ' abaMdeProtokoll as its JobID. This runs once per engine unless a caller assigns
            ' another protocol.
            If _mdeProtokoll Is Nothing Then
                _mdeProtokoll = New MdeProtokoll()
                _mdeProtokoll.Initialize(_man)
                _mdeProtokoll.JobID = BasicFunctions.GetBelnetorTan(_man, "abaMdeProtokoll", 1)
            End If
            Return _mdeProtokoll
        End Get
        Set(ByVal Value As MdeProtokoll)
            _mdeProtokoll = Value
        End Set
    End Property

    '//Paletten
    Public ReadOnly Property MdeBelegHelper() As MdeBelegHelper
        Get
            Return _mdeBelegHelper
        End Get
    End Property
    Public ReadOnly Property PalettenManager() As Paletten.IPalettenManager
        Get
            Return _palettenManager
        End Get
    End Property
    ''' <summary>
    ''' Read from the PalettenManager on every call, so the result follows whatever the manager
    ''' holds at that moment. Without a manager the result is Nothing, and code that iterates it
    ''' must guard against that.
    ''' </summary>
    Public ReadOnly Property QuellPaletten() As Paletten.PalettenCollectionBase Implements IMdeBuildEngine.QuellPaletten
        Get
            If Not PalettenManager Is Nothing Then
                Return PalettenManager.PalettenQuell
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ZielPaletten() As Paletten.PalettenCollectionBase Implements IMdeBuildEngine.ZielPaletten
        Get
            If Not PalettenManager Is Nothing Then
                Return PalettenManager.PalettenZiel
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Like the source and target pallets, this comes straight from the manager and is Nothing when
    ''' no manager exists.
    ''' </summary>
    Public ReadOnly Property PrintPaletten() As Paletten.PaletteDruckCollectionBase Implements IMdeBuildEngine.PrintPaletten
        Get
            If Not PalettenManager Is Nothing Then
                Return PalettenManager.PaletteDruckCollection
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Without a manager, Nothing converts to the enum's zero value.
    ''' </summary>
    Public ReadOnly Property DruckModusPaletten() As abaEnum.DruckModusBerichte Implements IMdeBuildEngine.DruckModusPaletten
        Get
            If Not PalettenManager Is Nothing Then
                Return PalettenManager.Druckmodus
            End If
            Return Nothing
        End Get
    End Property

    '//Abacomms
    Public ReadOnly Property BelegResults() As MdeBelegResults Implements IMdeBuildEngine.BelegResults
        Get
            ' Nothing until the first Initialize creates it.
            Return _belegResults
        End Get
    End Property

    '//Allgemein
    Public ReadOnly Property MitPaletten() As Boolean
        Get
            Return _mitPaletten
        End Get
    End Property

    ''' <summary>
    ''' SaveBelegStatus reads this to keep processed reference flags when the head itself is not
    ''' marked processed.
    ''' </summary>
    Public Property TrotzWarnungSpeichern() As Boolean Implements IMdeBuildEngine.TrotzWarnungSpeichern
        Get
            Return _trotzWarnungSpeichern
        End Get
        Set(ByVal Value As Boolean)
            _trotzWarnungSpeichern = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live dictionary, so changes a caller makes here are seen by later steps until
    ''' the next Initialize replaces it.
    ''' </summary>
    Public ReadOnly Property MdeCommandParameters() As IDictionary(Of String, String)
        Get
            Return _mdeCommandParameters
        End Get
    End Property

    ''' <summary>
    ''' A live key view of the current dictionary. After Initialize replaces the dictionary, a view
    ''' taken earlier still reflects the old one.
    ''' </summary>
    Public ReadOnly Property MdeCommandParameterKeys() As ICollection(Of String)
        Get
            Return _mdeCommandParameters.Keys
        End Get
    End Property

#End Region

#Region "Members N1/N2"

    Private Function validateMdeBeleg() As Boolean

        If _man Is Nothing Then
            Errors.AppendError(5610, StringHelper.ReplaceString(MdeConst.LoadResString(610), String.Empty, "Mandant"))
            Return False
        End If

        If _mdeBeleg Is Nothing Then
            Errors.AppendError(5610, StringHelper.ReplaceString(MdeConst.LoadResString(610), String.Empty, "oMdeBeleg"))
            Return False
        End If

        If Info.IsNullOrEmpty(_mdeBeleg.MdeBelegKennzeichen) Then
            Errors.AppendError(5501, My.Resources.errMdeBelegKennzeichenFehlt)
            Return False
        End If

        If Info.IsNullOrEmpty(_mdeBeleg.Belegkennzeichen) Then
            If Not MdeBelegarten.MdeBelegartIstSonderbeleg(_man, _mdeBeleg.MdeBelegKennzeichen) Then
                Errors.AppendError(5501, My.Resources.errBelegKennzeichenFehlt)
                Return False
            End If
        End If

        If _mdeBeleg.IstVerarbeitet Then
            Errors.AppendError(1107, MdeConst.LoadResString(1107))
            Return False
        End If

        If _mdeBeleg.IstSollBeleg Then
            Errors.AppendError(1108, MdeConst.LoadResString(1108))
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The steps run in a fixed order: argument checks, stored state, cleared errors, command
    ''' parameters, pallet licence, semaphore, helper, and finally the two preparation steps that
    ''' rewrite the helper's prepared document. An exception from parsing the command parameters
    ''' leaves the fields already assigned in place.
    ''' </summary>
    Public Overridable Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean Implements IMdeBuildEngine.Initialize

#If DEBUG Then
        Debug.Print(Environment.NewLine)
        Debug.Print(Environment.NewLine)
        Debug.Print("--- " & TypeName(Me) & ".Initialize ---")
        Debug.Print(Environment.NewLine)
#End If

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        ' A year of zero or below is rejected before any field is assigned.
        If belegjahr <= 0 Then
            Throw New ArgumentNullException("Belegjahr")
        End If

        If mdeBeleg Is Nothing Then
            Throw New ArgumentNullException("MdeBeleg")
        End If

        _man = man
        _belegjahr = belegjahr
        _mdeBeleg = mdeBeleg
        ' The document's own error list is emptied so that messages from an earlier attempt on the
        ' same document do not come back in SaveErrors.
        _mdeBeleg.Errors.Clear()
        ' The caller's object is kept by reference, so the Clear below also empties the caller's
        ' collection. If Nothing is passed here, the Errors property creates a private collection
        ' later.
        _errors = errors
        ' Written to the field, not the property, so neither the protocol type nor the
        ' PalettenManager SilentMode is adjusted here.
        _autoverarbeiten = autoVerarbeiten

        Me.Errors.Clear()

        '// New IMdeBelegResults
        _belegResults = New MdeBelegResults()

        '//init mdeCommandParameters
        Dim mdeCommandParameter As String = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(_mdeBeleg.MdeBelegKennzeichen))))
        ' The Command column of the Belegart row whose Kennzeichen equals the document's
        ' MdeBelegKennzeichen is parsed here into key/value pairs.
        Me.ParseMyMdeCommandParameter(mdeCommandParameter)

        '//Paletten
        _mitPaletten = MdeBasicFunctions.HatRVB()
        ' Pallet handling needs both checks. The licence check runs only when the first check
        ' passes, and it receives the automatic flag.
        If _mitPaletten Then
            _mitPaletten = MdeBasicFunctions.HatPalettenLizenz(_man, AutoVerarbeiten)
        End If

        ' A document that already has a semaphore is not locked again. If locking fails,
        ' Initialize returns False before the helper is built, so MdeBelegHelper and
        ' PalettenManager stay as they were.
        If mdeBeleg.Semaphore Is Nothing Then
            If Not mdeBeleg.LockSemaphore(_errors) Then Return False
        End If

        '//Helper initialisieren
        _mdeBelegHelper = New MdeBelegHelper()
        ' The helper receives the original document and produces VorbereiteterMdeBeleg. Both
        ' preparation calls below modify that prepared document, which is why they must come after
        ' this line.
        _mdeBelegHelper.Initialize(man, mdeBeleg, _autoverarbeiten)

        '//Paletten
        _palettenManager = _mdeBelegHelper.PalettenManager

        '//Beleg speichern
        Me.prepareMdeBeleg()

        '//Referenztyp und BelID für FA bei Materialrückgabe setzen
        Me.prepareMdeBelegReferenzTypAndBelID()

        ' In automatic mode, every entry counted by Errors.Count makes initialization fail.
        ' Interactively, only the entries counted by NumberOfErrors do, so non-error entries block
        ' only unattended runs.
        If autoVerarbeiten Then
            Return (Me.Errors.Count = 0)
        Else
            Return (Me.Errors.NumberOfErrors = 0)
        End If

    End Function

    ''' <summary>
    ''' Replaces the dictionary instead of merging into it, so keys from a previous Belegart do not
    ''' survive.
    ''' </summary>
    Private Sub ParseMyMdeCommandParameter(ByVal command As String)
        _mdeCommandParameters = ParseMdeCommandParameter(command)
    End Sub

    ''' <summary>
    ''' Parst und konvertiert ggf. die übergebenen Parameter.
    ''' </summary>
    ''' <param name="command"></param>
    ''' <remarks></remarks>
    Public Shared Function ParseMdeCommandParameter(ByVal command As String) As IDictionary(Of String, String)
        ' Shared, so it can be used without an engine. The command is split at ';' into pieces
        ' numbered from one; blank pieces and pieces without ':=' are skipped. The key is the
        ' trimmed text before the last ':=', and the value comes from Expression.GetParameter for
        ' that key. For the piece "Lager := 5" the last ':=' is at index 6, giving the key
        ' "Lager". A key that appears twice makes Dictionary.Add throw ArgumentException.
        Dim parameters As IDictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            Dim parameterCount As Short = Expression.Count(command, ";")

            For expressionIndex As Short = 1 To parameterCount

                Dim mdeCommandParameter As String = Expression.Parse(command, expressionIndex, ";").Trim()

                '//bitte keinen Abbruch bei evtl fehlerhaften Parametern
                If String.IsNullOrWhiteSpace(mdeCommandParameter) OrElse mdeCommandParameter.Contains(":=") = False Then
                    Continue For
                End If

                ' Because the split uses the last occurrence, a piece such as "a:=b:=c" yields the
                ' key "a:=b".
                Dim key As String = mdeCommandParameter.Left(mdeCommandParameter.LastIndexOf(":=", StringComparison.InvariantCultureIgnoreCase))
                If Not String.IsNullOrWhiteSpace(key) Then
                    key = key.Trim()
                    parameters.Add(key, Expression.GetParameter(mdeCommandParameter, key))
                End If
            Next

            Return parameters
        Catch ex As Exception
            ' Blank and malformed pieces are skipped above, but exceptions such as a duplicate key
            ' reach the caller unchanged and abort Initialize.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs when the Belegart property MdeChargenabschlag exists and reads as true. It flips the
    ''' sign of each position's Menge and MengeBasis, each reference's Menge and MengeBasis, each
    ''' batch line's Menge, and each pallet line's Menge and MengeBasis, so 5 becomes -5. It acts on
    ''' the helper's prepared document, not the one passed to Initialize, and runs once per
    ''' Initialize because each call builds a new helper.
    ''' </summary>
    Private Sub prepareMdeBeleg()

        '//Ist in mdeBelegArt Flag "Mit charge" gesetzt, dann alle Abgänge als Chargenabschlag buchen
        Try
            Dim mengenUmkehren As Boolean = False
            Dim iRet As Integer = 0

            ' The value is read only when the property exists, so a Belegart without it keeps all
            ' signs.
            If abaEigenschaften.EigenschaftExists(Man, abaEigenschaften.Typen.MdeBelegart, abaEigenschaften.Eigenschaften.MdeChargenabschlag, Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdeBelegKennzeichen) Then
                iRet = abaEigenschaften.abaEigenschaftenGetInt32Value(Man, abaEigenschaften.Typen.MdeBelegart, abaEigenschaften.Eigenschaften.MdeChargenabschlag, Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdeBelegKennzeichen)
                If ConversionHelper.ToBoolean(iRet) Then
                    mengenUmkehren = True
                End If
            End If

            If mengenUmkehren Then

                For Each mdePosition As MdeBelegPosition In Me.MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen

                    mdePosition.MengeBasis *= -1
                    mdePosition.Menge *= -1

                    For Each mdePosRef As MdePositionReferenz In mdePosition.MdePosReferenzen

                        mdePosRef.MengeBasis *= -1
                        mdePosRef.Menge *= -1

                        For Each mdePosRefCh As MdePositionRefCh In mdePosRef.MdePosRefChargen

                            mdePosRefCh.Menge *= -1

                        Next

                        For Each mdePosRefSn As MdePositionRefSn In mdePosRef.MdePosRefSeriennummern

                        Next

                        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten

                            mdePosRefPal.MengeBasis *= -1
                            mdePosRefPal.Menge *= -1

                            For Each mdePosRefPalColli As MdePositionRefPalColli In mdePosRefPal.MdePosRefPalCollis

                            Next

                        Next

                    Next

                Next

            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Fills FA references on the prepared document according to the Belegart's reservation mode.
    ''' Without reservation, nothing happens. In the two delete modes, each article reference
    ''' without a type and BelId is resolved through its pallets' reservations. In every other mode,
    ''' the head's FA BelId is copied into each empty article reference, but only when the Belegart
    ''' uses no position references and the head already points to an FA with a positive BelId.
    ''' </summary>
    Private Sub prepareMdeBelegReferenzTypAndBelID()

        Dim removeRef As Boolean = False
        Dim referenzBelID As Integer = 0

        ' Modes other than the three named here fall through with removeRef False and take the
        ' copy path.
        Select Case CType(MdeBelegHelper.MdeBelegArtHelper.BelegArt.Reservierung, MdeEnum.MdeReservierungModes)
            Case MdeEnum.MdeReservierungModes.MdeOhneReservierung
                '//ohne Reservierung
                Exit Sub

            Case MdeEnum.MdeReservierungModes.MdeReservierungLoeschen, MdeEnum.MdeReservierungModes.MdeReservierungLoeschenMitSollbelegMenge
                '//mit Reservierung löschen oder löschen mit Menge*-1
                removeRef = True
        End Select

        Try
            If removeRef Then
                '//nur wenn der vorbereitete MDE-Beleg noch keine Referenz hat
                If Not (MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzTyp = "" And MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzBelId = 0) Then
                    Exit Sub
                End If
            Else
                '//nur wenn MDE-Belegart keine Positionsreferenzen nutzt, darf ../BelID des MDE-Belegs gesetzt werden
                If MdeBelegHelper.MdeBelegArtHelper.BelegArt.MitPositionsReferenzen Then
                    Exit Sub
                End If
                '//nur bei FA-Belegen darf ../BelID des MDE-Belegs ermittelt und gesetzt werden
                If MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzTyp <> "FA" Then
                    Exit Sub
                End If
                '//Wareneingang von Fertigungsplatz erfolgt ubuchung von FA-Material mit Mangel -> OHNE referenzBelID!!!
                referenzBelID = MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzBelId
                If referenzBelID <= 0 Then
                    Exit Sub
                End If
            End If

            Dim positionen As MdePositionen = MdeBelegHelper.VorbereiteterMdeBeleg.MdePositionen

            If removeRef Then
                '//Referenzen aller Versandeinheiten ohne Referenztyp und BelegId mit BelId in VorbereiteterMdeBeleg übertragen
                For Each mdePos As MdeBelegPosition In positionen

                    '//Transporteinheiten nicht beachten
                    If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                        ' Positions that are not articles, such as transport units, are skipped;
                        ' only article positions get references.
                        Continue For
                    End If

                    '//Material ohne Transporteinheit
                    For Each posRef As MdePositionReferenz In mdePos.MdePosReferenzen

                        ' Reset for each reference so that an id found for a previous reference is
                        ' not reused.
                        referenzBelID = 0

                        '//Prüfen ob noch kein Referenztyp 'FA' in der Referenzposition eingetragen wird ...
                        If String.IsNullOrEmpty(posRef.ReferenzTyp) AndAlso posRef.ReferenzBelId = 0 Then

                            '...nicht sehr schön:
                            '//Materialien am Fertigungsplatz mit fester Menge entnehmen - Beleg nur mit Versandeinh. Nummer erfassen - Menge aus Vorbereitendem Beleg greifen:

                            For Each vPosRefPal As MdePositionRefPal In posRef.MdePosRefPaletten

                                ' Versandeinheit values that do not parse as Int64 are skipped.
                                ' For a value such as "12345", the FA reservation for that unit
                                ' and year is fetched, and the first positive result wins. The
                                ' reference then gets type "FA" and that id, the head also gets it
                                ' if its BelId is still 0, and the remaining pallets of the
                                ' reference are not consulted.
                                Dim lVERef As Int64 = 0
                                If Int64.TryParse(vPosRefPal.Versandeinheit, lVERef) Then
                                    referenzBelID = ReservierungData.GetReservierungFA(_man, lVERef, vPosRefPal.Belegjahr, Nothing)
                                End If

                                If referenzBelID > 0 Then
                                    posRef.ReferenzTyp = "FA"
                                    posRef.ReferenzBelId = referenzBelID
                                    If MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzBelId = 0 Then
                                        MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzTyp = "FA"
                                        MdeBelegHelper.VorbereiteterMdeBeleg.ReferenzBelId = referenzBelID
                                    End If

                                    Exit For

                                End If

                            Next

                        End If

                    Next

                Next

            Else
                '//nur BelId: in VorbereiteterMdeBeleg in alle Referenzen einsetzen
                For Each mdePos As MdeBelegPosition In positionen
                    '//Transporteinheiten nicht beachten
                    If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                        ' As in the lookup path, only article positions are filled.
                        Continue For
                    End If
                    For Each posRef As MdePositionReferenz In mdePos.MdePosReferenzen
                        'einsetzen:
                        If String.IsNullOrEmpty(posRef.ReferenzTyp) AndAlso posRef.ReferenzBelId = 0 Then
                            ' Each empty article reference receives the head's positive FA BelId
                            ' checked above. References that already have a type or id keep it.
                            posRef.ReferenzTyp = "FA"
                            posRef.ReferenzBelId = referenzBelID
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Saves the online-production feedback in two passes, then finishes the collected production
    ''' orders and posts the stock bookings in one LagerJob. The first failed save sets _haserror,
    ''' which stops all remaining feedback and every stock booking. Orders already collected are
    ''' still finished. Returns True only when no save failed; warnings alone do not change the
    ''' result.
    ''' </summary>
    Public Function SaveOnlineProduktion() As Boolean

        Dim _haserror As Boolean = False
        Dim _oLagerJob As LagerJob = Nothing
        Dim _isMdeOhneLagerBestandsPruefung As Boolean = False
        Dim i As Integer

        Try
            '//Beim Buchen auf den Fertigungsplatz soll eine Lagerbuchung des Quellartikels nicht erzeugt werden.
            If PalettenManager IsNot Nothing Then
                ' The previous IgnoreGARRITIX value is kept here and written back after the stock
                ' bookings.
                _isMdeOhneLagerBestandsPruefung = PalettenManager.IgnoreGARRITIX
                ' Forced to True while the feedback and the bookings are saved, since the manager
                ' is handed to each booking. The Finally block restores the saved value even when
                ' a save throws.
                PalettenManager.IgnoreGARRITIX = True
            End If

            ' Each production order handle is collected once, and only from feedback that saved
            ' without any message.
            Dim _fertigungsaufträge As New List(Of Integer)

            ' Pass 0 handles only Abgang feedback and pass 1 handles all other types. Every Abgang
            ' entry is therefore saved before any other type, whatever the order of the
            ' collection.
            For i = 0 To 1

                '//Zuerst ALLE PPS-Abgänge (Gegenbuchungen) erzeugen
                For Each rm As MdeOnlineProduktionItem In MdeBelegHelper.MdeOnlineProduktionCollection()

                    ' Once a save fails, this exits the current pass. Because the flag stays set,
                    ' it also exits at the first item of the next pass.
                    If _haserror Then
                        Exit For
                    End If

                    ' The VB And operator evaluates both sides, so rm.Rueckmeldung is read for
                    ' every item in both passes.
                    If i = 0 And rm.Rueckmeldung.RueckmeldungTyp = enuRueckmeldungTyp.Abgang Then
                        '//Zum speichern die Rueckmeldung aus der Collection selektieren

                        If rm.Rueckmeldung.Save(False, True, False) = False Then
                            Debug.Print(String.Format("PPS-Rückmeldung Art. {0} (Typ {1}) speichern fehlgeschlagen: {2}", rm.Rueckmeldung.Artikelnummer, rm.Rueckmeldung.RueckmeldungTyp, rm.Rueckmeldung.Errors.GetDescriptionSummary()))
                            _haserror = True
                            ' A failed save is recorded as an error when the feedback reports
                            ' errors, and as a warning otherwise. Both use code 5400 and the
                            ' feedback's summary.
                            If rm.Rueckmeldung.Errors.NumberOfErrors > 0 Then
                                Errors.AppendError(5400, "PPS-Rückmeldung speichern fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            Else
                                Errors.AppendWarning(5400, "PPS-Rückmeldung speichern fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            End If
                        Else
                            ' A successful save that still produced messages adds a warning and
                            ' leaves its order out of the list, so that order is not finished
                            ' below.
                            If rm.Rueckmeldung.Errors.Count > 0 Then
                                Errors.AppendWarning(5400, "PPS-Rückmeldung fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            Else
                                If Not _fertigungsaufträge.Contains(rm.Rueckmeldung.BelegHandle) Then
                                    _fertigungsaufträge.Add(rm.Rueckmeldung.BelegHandle)
                                End If
                            End If
                        End If

                    ElseIf i > 0 And rm.Rueckmeldung.RueckmeldungTyp <> enuRueckmeldungTyp.Abgang Then
                        Dim _hasSaveError As Boolean = False

                        ' Same handling as the first pass, applied to every type other than
                        ' Abgang.
                        If rm.Rueckmeldung.Save(False, True, False) = False Then
                            Debug.Print(String.Format("PPS-Rückmeldung Art. {0} (Typ {1}) speichern fehlgeschlagen: {2}", rm.Rueckmeldung.Artikelnummer, rm.Rueckmeldung.RueckmeldungTyp, rm.Rueckmeldung.Errors.GetDescriptionSummary()))
                            _haserror = True
                            If rm.Rueckmeldung.Errors.NumberOfErrors > 0 Then
                                Errors.AppendError(5400, "PPS-Rückmeldung speichern fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            Else
                                Errors.AppendWarning(5400, "PPS-Rückmeldung speichern fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            End If
                        Else
                            If rm.Rueckmeldung.Errors.Count > 0 Then
                                Errors.AppendWarning(5400, "PPS-Rückmeldung fehlgeschlagen: " & rm.Rueckmeldung.Errors.GetDescriptionSummary())
                            Else
                                If Not _fertigungsaufträge.Contains(rm.Rueckmeldung.BelegHandle) Then
                                    _fertigungsaufträge.Add(rm.Rueckmeldung.BelegHandle)
                                End If
                            End If
                        End If

                    End If

                Next

            Next

            '//Fertigungsaufträge beenden für alle Ablieferungen bei denen Typ TerminÜberwachung  (0) wahr ist
            For Each confirmationID As Integer In _fertigungsaufträge
                ' Runs for every collected handle, even when a feedback save failed after the
                ' handle was collected. Its messages go into Errors.
                MdeBelegHelper.FertigungsauftragBeenden(_man, confirmationID, Errors)
            Next

            '//Lagerbuchungen anlegen und speichern

            '//Job initialisieren
            For Each rm As belnetorLagerplatzBuchung In MdeBelegHelper.Lagerbuchungen()

                ' Once any save has failed, no stock booking is attempted.
                If _haserror Then
                    Exit For
                End If

                ' The job is created with the first booking only, using the MdeBeleg's Belegdatum
                ' and Belegjahr and the current user. No job exists when there are no bookings.
                If _oLagerJob Is Nothing Then
                    _oLagerJob = New LagerJob(Man, Me.MdeBeleg.Belegdatum, Me.MdeBeleg.Belegjahr)
                    With _oLagerJob
                        .Erfassungsdatum = Me.MdeBeleg.Belegdatum
                        .Benutzer = Man.Benutzer.Name
                        .Standardtext = "Buchungen für interne Fertigungsaufträge (Online-Produktion)"
                    End With
                End If

                If Not PalettenManager Is Nothing Then
                    ' Each booking gets the shared PalettenManager before saving, so the
                    ' IgnoreGARRITIX setting above applies to it.
                    PalettenIntegrationFactory.SetPalettenManager(PalettenManager, rm)
                End If

                ' Each booking gets a new Message wired to Message_MessageBox, so message boxes
                ' from its save reach this engine's handler.
                rm.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
                AddHandler rm.Message.MessageBox, AddressOf Me.Message_MessageBox

                '//Eigenschaft "belnetorLagerJobID" mitgeben, damit die MDE-Lagerbewegung auch dem Job zugewiesen wird
                rm.GarritixProperties.IntegerValues("belnetorLagerJobID") = _oLagerJob.JobHandle

                ' On failure, the entry is an error if the booking reports errors and a warning
                ' otherwise. A successful save with messages only adds a warning and does not set
                ' _haserror.
                If rm.Save(rm.HerkunftsLagerPlatz, rm.ZielLagerPlatz, _oLagerJob, True, False, True, True, False) = False Then
                    Debug.Print("Lagerbuchung speichern fehlgeschlagen: " & rm.Errors.GetDescriptionSummary())
                    _haserror = True
                    If rm.Errors.NumberOfErrors > 0 Then
                        Errors.AppendError(5400, "Lagerbuchung speichern fehlgeschlagen: " & rm.Errors.GetDescriptionSummary())
                    Else
                        Errors.AppendWarning(5400, "Lagerbuchung fehlgeschlagen: " & rm.Errors.GetDescriptionSummary())
                    End If
                Else
                    If rm.Errors.Count > 0 Then
                        Errors.AppendWarning(5400, "Lagerbuchung fehlgeschlagen: " & rm.Errors.GetDescriptionSummary())
                    End If
                End If
            Next

            '//PalettenManager wieder auf die usprünglichen Werte zurücksetzen
            If Not PalettenManager Is Nothing Then
                PalettenManager.IgnoreGARRITIX = _isMdeOhneLagerBestandsPruefung
            End If

            ' True only when every attempted save succeeded.
            Return Not _haserror

        Catch ex As Exception
            Throw
        Finally
            If Not PalettenManager Is Nothing Then
                PalettenManager.IgnoreGARRITIX = _isMdeOhneLagerBestandsPruefung
            End If
        End Try

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Persists the in-memory state of MdeBeleg in order: one UPDATE for the head, one per position
    ''' reference, then the stored error messages. For a processed document it also deletes the
    ''' temporary scan and stock rows. The WHERE clauses use Mandant, SessionId, MachineID and
    ''' MdeBelID, so only this document's rows change. Any exception is logged into Errors and not
    ''' rethrown, so callers must check Errors.
    ''' </summary>
    Public Overridable Sub SaveBelegStatus()
        Dim sSql As New StringBuilder()
        Dim iPos, iPosRef As Integer
        Dim mdePosTmp As MdeBelegPosition
        Dim mdePosReferenzTmp As MdePositionReferenz

        Try
            sSql.AppendFormat("UPDATE {0}", "abaMdeBelege")
            ' CShort of a Boolean gives -1 for True and 0 for False. The Sollbeleg query later
            ' compares against the same encoding.
            sSql.AppendFormat(" SET IstVerarbeitet = {0}", CShort(Me.MdeBeleg.IstVerarbeitet))
            ' IstBearbeitet is written only for inventory Belegarten, matching UpdateBelegStatus,
            ' which sets it only for them.
            If MdeBelegarten.MdeBelegartIstInventur(Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                sSql.AppendFormat(", IstBearbeitet = {0}", CShort(Me.MdeBeleg.IstBearbeitet))
            End If
            sSql.AppendFormat(", BelegnummerELBELOR = {0}", SqlStrings.ToSqlString(Me.MdeBeleg.BelegnummerELBELOR))
            sSql.AppendFormat(", BelIdELBELOR = {0}", Me.MdeBeleg.BelIdELBELOR)
            sSql.AppendFormat(", Status = {0}", ConversionHelper.ToInt16(Me.MdeBeleg.lStatus))
            sSql.AppendFormat(", StatusBearbeiter = {0}", SqlStrings.ToSqlString(Me.MdeBeleg.Statusbearbeiter))
            sSql.AppendFormat(", StatusDatum = {0}", DateTimeHelper.DateToAdo(ConversionHelper.ToDateTime(Me.MdeBeleg.Statusdatum)))

            sSql.AppendFormat(" FROM {0}", "abaMdeBelege")
            sSql.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
            sSql.AppendFormat(" AND (SessionId = {0})", Me.MdeBeleg.SessionId)
            sSql.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(Me.MdeBeleg.MachineID))
            sSql.AppendFormat(" AND (MdeBelID = {0})", Me.MdeBeleg.MdeBelID)
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString())

            Dim mdePos As MdePositionen = Me.MdeBeleg.MdePositionen
            For iPos = 0 To mdePos.Count - 1
                mdePosTmp = mdePos(iPos)
                For iPosRef = 0 To mdePosTmp.MdePosReferenzen.Count - 1

                    mdePosReferenzTmp = mdePosTmp.MdePosReferenzen(iPosRef)
                    ' The builder is emptied and reused for each reference row.
                    sSql.Remove(0, sSql.Length)

                    '//Update abaMdeBelegePositionenReferenz
                    sSql.AppendFormat("UPDATE {0}", "abaMdeBelegePositionenReferenz")

                    ' A processed reference loses its flag, both in memory and in its row, unless
                    ' the head is processed or TrotzWarnungSpeichern is set. Example: with the
                    ' head not processed and TrotzWarnungSpeichern False, a processed reference is
                    ' saved as 0; with TrotzWarnungSpeichern True it stays -1.
                    If Not (TrotzWarnungSpeichern Or Me.MdeBeleg.IstVerarbeitet) And mdePosReferenzTmp.IstVerarbeitet Then
                        mdePosReferenzTmp.IstVerarbeitet = False
                    End If

                    sSql.AppendFormat(" SET IstVerarbeitet = {0}", CShort(mdePosReferenzTmp.IstVerarbeitet))
                    sSql.AppendFormat(", BelegnummerELBELOR = {0}", SqlStrings.ToSqlString(mdePosReferenzTmp.BelegnummerELBELOR))
                    sSql.AppendFormat(", BelIdELBELOR = {0}", mdePosReferenzTmp.BelIdELBELOR)
                    sSql.AppendFormat(", BelPosIdELBELOR = {0}", CStr(mdePosReferenzTmp.BelPosIdELBELOR))

                    sSql.AppendFormat(" FROM {0}", "abaMdeBelegePositionenReferenz")
                    sSql.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
                    sSql.AppendFormat(" AND (MachineID = {0})", SqlStrings.ToSqlString(mdePosReferenzTmp.MachineID))
                    sSql.AppendFormat(" AND (SessionId = {0})", CStr(mdePosReferenzTmp.SessionId))
                    sSql.AppendFormat(" AND (MdeBelID = {0})", CStr(mdePosReferenzTmp.MdeBelID))
                    sSql.AppendFormat(" AND (MdeBelPosId = {0})", CStr(mdePosReferenzTmp.MdeBelPosId))
                    ' Rows are matched down to ReferenzBelPosId, so each reference updates only
                    ' the row with its own keys. A reference without a stored row changes nothing.
                    sSql.AppendFormat(" AND (ReferenzBelPosId = {0})", CStr(mdePosReferenzTmp.ReferenzBelPosId))
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString())
                Next 'Pos ref
                mdePosReferenzTmp = Nothing
            Next 'Pos
            mdePosTmp = Nothing

            '//Fehlermeldungen speichern
            Me.MdeBeleg.SaveFehler(True, Not Me.MdeBeleg.IstSammelbeleg)

            '//Tmp BuchungsTabellen bereinigen
            Try
                ' The cleanup has its own Try, so a failure while deleting temporary rows is
                ' discarded without reaching the outer handler, and the updates above stay in
                ' place. Only processed documents lose their scanned positions and stock-ignore
                ' rows; a document that failed keeps them.
                If Me.MdeBeleg.IstVerarbeitet Then
                    sSql = New StringBuilder()
                    sSql.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEGescanntePositionen")
                    sSql.AppendFormat("Mandant = {0}", Man.Id)
                    sSql.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(Me.MdeBeleg.MachineID))
                    sSql.AppendFormat(" AND MdeBelId = {0}", Me.MdeBeleg.MdeBelID)
                    Man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString())
                    'TmpBuchungen bereinigen
                    sSql = New StringBuilder()
                    sSql.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEIgnoreLagerBestand")
                    sSql.AppendFormat("Mandant = {0}", Man.Id)
                    sSql.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(Me.MdeBeleg.MachineID))
                    sSql.AppendFormat(" AND MdeBelId = {0}", Me.MdeBeleg.MdeBelID)
                    Man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString())
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Records a failed run. It ensures at least one message, copies the messages onto the
    ''' document, resets the head and all references to not processed, adds a protocol line with the
    ''' message summary, and writes status and protocol. UpdateBelegStatus must run before
    ''' SaveBelegStatus so that the reset values are the ones persisted. Exceptions are logged into
    ''' Errors.
    ''' </summary>
    Public Sub SaveErrors()
        Try
            ' An empty collection gets a generic error, so the protocol line and the document
            ' never record a failure without text.
            If Me.Errors.Count = 0 Then
                Dim errorMessage As String = "Verarbeitung fehlgeschlagen."
                Me.Errors.AppendError(5400, errorMessage)
            End If

            ' The copy is skipped when both names refer to the same collection, which avoids
            ' copying a collection into itself.
            If Not Object.ReferenceEquals(Me.Errors, MdeBeleg.Errors) Then
                Me.Errors.CopyTo(MdeBeleg.Errors)
            End If

            '//neuer Fehlerspeicher
            UpdateBelegStatus(False, 0, String.Empty)
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, 0, String.Empty, Errors.GetDescriptionSummary())
            SaveBelegStatus()
            MdeProtokoll.Save()
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

#End Region

#Region "Prepare"

#Region "MdeBeleg vorbereiten"

    ''' <summary>
    '''   Bereitet die Belegdaten für die weitere Abarbeitung vor.
    ''' </summary>
    ''' <returns>   True, wenn der MdeBeleg erfolgreich vorbereitet wurde, sonst False. </returns>
    Public Function MdeBelegVorbereiten() As Boolean

        ' The engine's document is replaced by VorbereiteterMdeBeleg only after the helper reports
        ' success. On failure or exception the original stays, False is returned, and any
        ' exception is logged into Errors. Initialize must have run first, since the helper is
        ' created there.
        Try
            If Not _mdeBelegHelper.PrepareMdeBeleg() Then
                Return False
            End If

            _mdeBeleg = _mdeBelegHelper.VorbereiteterMdeBeleg
            Return True

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return False
        End Try

    End Function

#End Region

#Region "Sollbeleg aktualisieren"

    ''' <summary>
    ''' Applies this document's result to its Sollbeleg. Documents without a ReferenzBelId and
    ''' documents that have an MdeMasterbeleg are skipped. Quantities are updated before the
    ''' finished flags because sollbelegUpdateBeendet reads open quantities from the rows the first
    ''' step has just changed. A missing Sollbeleg only adds a warning.
    ''' </summary>
    Protected Friend Sub SollbelegUpdate()

        Try
            If MdeBeleg.ReferenzBelId = 0 Then
                Exit Sub
            End If

            If Not MdeBeleg.MdeMasterbeleg Is Nothing Then
                Exit Sub
            End If

            Dim oMdeSollbeleg As MdeBeleg = MdeBeleg.MdeSollbeleg()
            If (Not oMdeSollbeleg Is Nothing) Then
                sollbelegUpdateMengeVerarbeitet(oMdeSollbeleg)
                sollbelegUpdateBeendet(oMdeSollbeleg)
            Else
                Errors.AppendWarning(5533, My.Resources.errUpdateSollbelegFailed)
            End If
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try

    End Sub

#End Region

#Region "OL speichern vorbereiten"

    ''' <summary>
    ''' Runs its steps in a fixed order: stock bookings prepared by the helper, transport units,
    ''' batch analyses, setup time, and then the PalettenManager's pre-save step when pallets apply.
    ''' The result reflects only the pallet step. The earlier steps report through Errors or by
    ''' throwing, so callers must also check Errors.
    ''' </summary>
    Protected Friend Overridable Function BeforeOLSave() As Boolean
        Dim bRet As Boolean = True

        '//Lagerbuchunen speichern
        LagerHelper.SaveBuchungen(_man, Me.MdeBeleg.Belegdatum, Me.MdeBeleg.Belegjahr, Nothing, MdeBelegHelper.LagerBuchungenBeforeSave, Errors)

        '//Transporteinheit eintragen
        Me.UpdateTransportEinheit(Nothing)

        '//Chargenanalysen eintragen
        Me.UpdateChargenAnalysen()

        '//Rüstzeiten eintragen
        Me.CreateMdeBelegRuestzeit()

        '//PalettenManager
        If Not PalettenManager Is Nothing AndAlso Me.MitPaletten Then

            bRet = PalettenManager.ExecuteBeforeOL()

            ' Manager messages are copied across unless both names refer to the same collection.
            If PalettenManager.Errors.Count > 0 Then
                If Not Object.ReferenceEquals(PalettenManager.Errors, Errors) Then
                    PalettenManager.Errors.CopyTo(Errors)
                End If
            End If

        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Pallet-only follow-up after saving, in this order: the manager's post-save step, FA pallet
    ''' reservation, moving pallets into the next released document, freight notes, and label
    ''' printing. The later steps run even when ExecuteAfterOL returns False. Exceptions from
    ''' AddPalettenToNextFreigabe or PrintPalettenPrepare propagate to the caller.
    ''' </summary>
    Protected Friend Overridable Function AfterOLSave() As Boolean
        Dim bRet As Boolean = True

        '//PalettenManager
        If Not PalettenManager Is Nothing AndAlso Me.MitPaletten Then

            bRet = PalettenManager.ExecuteAfterOL()

            If PalettenManager.Errors.Count > 0 Then
                If Not Object.ReferenceEquals(PalettenManager.Errors, Errors) Then
                    PalettenManager.Errors.CopyTo(Errors)
                End If
            End If

            '//Paletten am Fertigungsauftrag und dazugehöriger Nachfolgepos kennzeichnen
            ReservierungHelper.ReservierePalettenForProdAuftrag(Man, Me.MdeBeleg, Me.QuellPaletten, Me.ZielPaletten, Me.Errors)

            '//Paletten dem nahesten nächsten freigegebenen Fertigungsbeleg als Bewegungen hinzufügen.
            AddPalettenToNextFreigabe()

            '// Frachtzettel vorbereiten
            Me.PrepareFrachtzettel(Me.ZielPaletten)

            '//Drucken von Etiketten vorbereiten
            Me.PrintPalettenPrepare()

        End If

        Return bRet

    End Function

#End Region

    ''' <summary>
    ''' Überträgt die Transporteinheit eines Bestandes auf die übrigen betroffenen Bestände.
    ''' </summary>
    Protected Sub UpdateTransportEinheit(ByVal pal As IPalette)

        ' Does nothing unless the Belegart has bMitTransporteinheit set. With pal Nothing, the
        ' head's TransportEinheit is written to every pallet object on the document's references
        ' and to each pallet master that PalettenManager.GetPaletteStamm returns. With a pal
        ' given, only that pallet changes. Exceptions, including one raised when no
        ' PalettenManager exists, become error 5400 with the exception text.
        If Not ConversionHelper.ToBoolean(MdeBelegarten.MdeBelegArt(_man, Me.MdeBeleg.MdeBelegKennzeichen).bMitTransporteinheit) Then
            Exit Sub
        End If

        Try
            Dim newTransportEinheit As String = Me.MdeBeleg.TransportEinheit()

            If (pal Is Nothing) Then

                Dim mdePos As MdePositionen = Me.MdeBeleg.MdePositionen
                Dim mdePosTmp As MdeBelegPosition
                Dim mdePosRefTmp As MdePositionReferenz
                Dim mdePosRefPalTmp As MdePositionRefPal

                For Each mdePosTmp In mdePos
                    For Each mdePosRefTmp In mdePosTmp.MdePosReferenzen
                        For Each mdePosRefPalTmp In mdePosRefTmp.MdePosRefPaletten
                            If Not mdePosRefPalTmp.Palette Is Nothing Then
                                mdePosRefPalTmp.Palette.Transporteinheit = Me.MdeBeleg.TransportEinheit()
                            End If

                            ' The master is looked up by Versandeinheit and Belegjahr; a lookup
                            ' that returns Nothing is skipped.
                            Dim oPalette As IPalette = PalettenManager.GetPaletteStamm(mdePosRefPalTmp.Versandeinheit, mdePosRefPalTmp.Belegjahr)

                            If Not oPalette Is Nothing Then
                                oPalette.Transporteinheit = Me.MdeBeleg.TransportEinheit()
                            End If
                        Next
                    Next
                Next

            Else
                pal.Transporteinheit = newTransportEinheit
            End If


        Catch ex As Exception
            Errors.AppendError(5400, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the pallets whose labels are prepared. When the engine is an MdeBuildAbfBelege or
    ''' MdeBuildVersandVk with a Beleg, the targets are the pallets still on that Beleg that the MDE
    ''' references also name; otherwise the manager's target pallets are used. Source labels use the
    ''' pallet master of each source pallet. Without a Beleg, belID and Erfassungsart stay 0. Exits
    ''' at once when HatRVB is False.
    ''' </summary>
    Public Sub PrintPalettenPrepare()

        Dim belegObjekt As Beleg = Nothing
        Dim belID As Integer = 0
        Dim belegErfassungsart As Erfassungsart = 0

        If Not MdeBasicFunctions.HatRVB() Then
            Exit Sub
        End If

        'Sollen AbfBelege die Paletten weiter transportieren
        Try
            ' DirectCast throws InvalidCastException when the engine is not of that type, so the
            ' nested Try blocks act as type tests. The Beleg property itself may also return
            ' Nothing.
            belegObjekt = DirectCast(Me, MdeBuildAbfBelege).Beleg
        Catch ex As Exception
            '//nop
            Try
                belegObjekt = DirectCast(Me, MdeBuildVersandVk).Beleg
            Catch ex1 As Exception
                '//nop
            End Try
        End Try

        Dim pQuell As Paletten.PalettenCollectionBase = Nothing
        Dim pZiel As Paletten.PalettenCollectionBase = New Paletten.PalettenCollectionBase(_man, Nothing, Nothing)

        Try
            If Not belegObjekt Is Nothing Then
                belID = belegObjekt.Handle
                belegErfassungsart = belegObjekt.Erfassungsart

                Dim dataProvider As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
                pQuell = dataProvider.GetPaletten(_man, belegObjekt, True)

                '//neue Zielpaletten aus alter Belegreferenz bestimmen.
                Dim pNeu As New Paletten.PalettenCollectionBase(_man, Nothing, Nothing)
                ' Collects the distinct pallets referenced anywhere in MdePositionenAll, keyed by
                ' CollectionKey, so a pallet named in two references is added only once.
                For Each posRef As MdePositionReferenz In MdeBeleg.MdePositionenAll.SelectMany(Function(r As MdeBelegPosition) r.MdePosReferenzen)
                    For Each pr As MdePositionRefPal In posRef.MdePosRefPaletten

                        If pr.Palette IsNot Nothing AndAlso Not pNeu.Contains(pr.Palette.CollectionKey) Then
                            pNeu.Add(pr.Palette)
                        End If

                    Next
                Next

                '//nur übernehmen, wenn es sich um eine Palette handelt, die noch auf dem Bestand steht (Belegreferenz).
                pZiel.AddRange(pQuell.Where(Function(p As IPalette) pNeu.Contains(p.CollectionKey)))
            Else
                pZiel = Me.ZielPaletten
            End If

            If MdeBelegarten.MdeBelegartIstDruckQuellPalettenetikett(_man, MdeBeleg.MdeBelegKennzeichen) Then

                '//Drucken QuellPalette
                Dim sQuellPaletten As New Paletten.PalettenCollectionBase(_man, Nothing, Errors)

                For Each pal As IPalette In QuellPaletten
                    ' Labels are prepared from the master record, looked up by Versandeinheit and
                    ' Belegjahr, rather than from the source pallet object.
                    sQuellPaletten.Add(PalettenManager.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr))
                Next

                PrintPalettenPrepare(sQuellPaletten, belID, belegErfassungsart)
            End If

            If MdeBelegarten.MdeBelegartIstDruckZielPalettenetikett(_man, MdeBeleg.MdeBelegKennzeichen) Then

                '//Drucken ZielPalette
                For Each pal As IPalette In pZiel
                    ' Each target is checked against the Beleg first; pallets that fail
                    ' ValidatePrintBelegPaletten get no label.
                    If Not MdeBasicFunctions.ValidatePrintBelegPaletten(_man, belegObjekt, pal) Then
                        Continue For
                    End If

                    PrintPalettenPrepare(pal, belID, belegErfassungsart)

                Next

            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Prepares each pallet in turn; Erfassungsart defaults to 0 when omitted.
    ''' </summary>
    Public Sub PrintPalettenPrepare(ByVal paletten As PalettenCollectionBase, ByVal belID As Integer, Optional ByVal erfassungsart As Erfassungsart = 0)
        For Each pal As IPalette In paletten
            PrintPalettenPrepare(pal, belID, erfassungsart)
        Next
    End Sub

    ''' <summary>
    ''' Returns without action for Nothing. The local values are passed to
    ''' MdeBasicFunctions.InitDruckInformation, and whatever they hold after that call goes to
    ''' PreparePrint. druckAutoverarbeiten starts as the opposite of AutoVerarbeiten. A
    ''' PalettenManager must exist.
    ''' </summary>
    Public Sub PrintPalettenPrepare(ByVal palette As IPalette, ByVal belID As Integer, ByVal erfassungsart As Erfassungsart)

        If palette Is Nothing Then
            Return
        End If

        Dim BeleingartKennzeichen As String = String.Empty
        Dim belegnummer As String = String.Empty
        Dim belegart As Short = 0
        Dim druckAutoverarbeiten As Boolean = Not Me.AutoVerarbeiten
        MdeBasicFunctions.InitDruckInformation(_man, MdeBeleg, palette, belegnummer, BeleingartKennzeichen, belegart, druckAutoverarbeiten)

        PalettenManager.PreparePrint(palette, belID, erfassungsart, BeleingartKennzeichen, belegnummer, belegart, druckAutoverarbeiten)

    End Sub

    ''' <summary>
    ''' For Belegarten flagged IstVKBeleg, the engine must be an MdeBuildAbfBelege with a Beleg
    ''' whose Belegart has USER_DruckPackzettel set; the helper then works from that Beleg's handle.
    ''' Belegarten flagged IstLagerbewegung use the target pallets passed in. In every other case no
    ''' helper is built and the method ends without action.
    ''' </summary>
    Public Sub PrepareFrachtzettel(ByVal zielPaletten As Paletten.PalettenCollectionBase)

        '//Versuchen nur bei relevanten Belegen durchzuführen
        Dim belegKennzeichen As String = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200471))

        ' This is a substring test on the property text. A Kennzeichen "AB" therefore also matches
        ' a property value "XABY".
        If Not belegKennzeichen.Contains(MdeBeleg.MdeBelegKennzeichen) Then
            Exit Sub
        End If

        Dim frachtzettelHelper As MdeFrachtzettelHelper = Nothing

        If ConversionHelper.ToBoolean(MdeBelegarten.MdeBelegArt(_man, MdeBeleg.MdeBelegKennzeichen).IstVKBeleg) Then
            Dim belObject As Beleg = Nothing
            Try
                ' An engine of another type throws on the cast, which leaves belObject Nothing.
                belObject = DirectCast(Me, MdeBuildAbfBelege).Beleg
            Catch ex As Exception
            End Try

            If belObject IsNot Nothing Then
                Dim where As String = String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(belObject.Kennzeichen))

                If ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_DruckPackzettel", "KHKVKBelegarten WITH (ReadUnCommitted)", where)) Then
                    frachtzettelHelper = New MdeFrachtzettelHelper(Man, belObject.Handle)
                End If
            End If


        ElseIf ConversionHelper.ToBoolean(MdeBelegarten.MdeBelegArt(_man, MdeBeleg.MdeBelegKennzeichen).IstLagerbewegung) Then
            frachtzettelHelper = New MdeFrachtzettelHelper(Man, zielPaletten)

        End If

        If frachtzettelHelper Is Nothing Then
            Exit Sub
        End If

        frachtzettelHelper.SetMdeBeleg(Me.MdeBeleg)
        frachtzettelHelper.PrepareFrachtzettel()

    End Sub

#End Region

#Region "Chargenanalysen updaten"

    ''' <summary>
    ''' Inserts one dalnoViaAnalysen row per batch analysis of every batch line.
    ''' </summary>
    Public Sub UpdateChargenAnalysen()

        ' Requires the Belegart flag MitChargenAnalysen and a sysobjects entry for the analyses
        ' table; otherwise no row is written.
        If ConversionHelper.ToBoolean(MdeBelegarten.MdeBelegArt(_man, Me.MdeBeleg.MdeBelegKennzeichen).MitChargenAnalysen) = False Then
            Exit Sub
        End If

        Dim where As String = "sysobjects.name = 'dalnoViaAnalysen'"
        If Not _man.MainDevice.GenericConnection.Lookup.RowExists("name", "sysobjects", where) Then
            Exit Sub
        End If

        Dim positionen As MdePositionen = Me.MdeBeleg.MdePositionen

        For Each mdePos As MdeBelegPosition In positionen
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                For Each mdePosRefCh As MdePositionRefCh In mdePosRef.MdePosRefChargen
                    For Each mdePosRefChAnalyse As MdePositionRefChAnalyse In mdePosRefCh.MdePosRefChargenAnalysen

                        'insert
                        Dim sSql As New StringBuilder()
                        ' Each INSERT fixes AnalysenReferenz to 'EMPTY', uses the current user and
                        ' time as status, and takes a newly numbered AnalysenID.
                        sSql.Append("INSERT INTO dalnoViaAnalysen")
                        sSql.Append(" (")
                        sSql.Append("  Mandant")
                        sSql.Append(", Artikelnummer")
                        sSql.Append(", Charge")
                        sSql.Append(", AnalysenReferenz")
                        sSql.Append(", MerkmalID")
                        sSql.Append(", Bezeichnung")
                        sSql.Append(", MerkmalGruppe")
                        sSql.Append(", IstwertNum")
                        sSql.Append(", SollwertNum")
                        sSql.Append(", ToleranzAbsolutMinNum")
                        sSql.Append(", ToleranzAbsolutMaxNum")
                        sSql.Append(", Bemerkungen")
                        sSql.Append(", Bearbeiter")
                        sSql.Append(", Datum")
                        sSql.Append(", StatusBearbeiter")
                        sSql.Append(", StatusDatum")
                        sSql.Append(", AnalysenID")
                        sSql.Append(" )")
                        sSql.Append(" VALUES")
                        sSql.Append(" (")
                        sSql.Append(_man.Id)
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(mdePos.Artikelnummer))
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(mdePosRefCh.Charge))
                        sSql.Append(", 'EMPTY'")
                        sSql.AppendFormat(", {0}", CStr(mdePosRefChAnalyse.MerkmalID))
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(mdePosRefChAnalyse.MerkmalBezeichnung))
                        sSql.AppendFormat(", {0}", CStr(mdePosRefChAnalyse.MerkmalGruppe))
                        'IstwertNum
                        If mdePosRefChAnalyse.Istwert.HasValue = True Then
                            ' Str always uses a period as the decimal separator and puts a leading
                            ' space before non-negative values, so 12.5 becomes " 12.5". Missing
                            ' values become NULL.
                            sSql.AppendFormat(", {0}", Str(mdePosRefChAnalyse.Istwert))
                        Else
                            sSql.Append(", NULL")
                        End If
                        'SollwertNum
                        If mdePosRefChAnalyse.Sollwert.HasValue = True Then
                            sSql.AppendFormat(", {0}", Str(mdePosRefChAnalyse.Sollwert))
                        Else
                            sSql.Append(", NULL")
                        End If
                        'ToleranzAbsolutMinNum
                        If mdePosRefChAnalyse.ToleranzAbsolutMin.HasValue = True Then
                            sSql.AppendFormat(", {0}", Str(mdePosRefChAnalyse.ToleranzAbsolutMin))
                        Else
                            sSql.Append(", NULL")
                        End If
                        'ToleranzAbsolutMaxNum
                        If mdePosRefChAnalyse.ToleranzAbsolutMax.HasValue = True Then
                            sSql.AppendFormat(", {0}", Str(mdePosRefChAnalyse.ToleranzAbsolutMax))
                        Else
                            sSql.Append(", NULL")
                        End If
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(mdePosRefChAnalyse.Bemerkungen))
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(mdePosRefChAnalyse.Bearbeiter))
                        sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(mdePosRefChAnalyse.Datum, True))
                        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(_man.Benutzer.Name))
                        sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Now, True))
                        ' A new number is drawn for every row, so N analyses consume N numbers.
                        sSql.AppendFormat(", {0}", ToolsPaletten.GetChargenTan(_man, "dalnoViaAnalysen", 1))
                        sSql.Append(" )")

                        Try
                            _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString)
                        Catch ex As Exception
                            ' When a later insert throws, rows already inserted for earlier
                            ' analyses are not removed here.
                            Throw
                        End Try

                    Next
                Next
            Next
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Copies this document's pallet movements into released follow-up documents of the Sollbeleg's
    ''' Belegart. For each follow-up Belegart with SollVersandeinheitenModus above 0, each article
    ''' reference is matched to a reference in a Sollbeleg of that Belegart. Every source pallet
    ''' position not yet present there is added with the same MengeBasis and a converted Menge, and
    ''' each changed Sollbeleg is saved once at the end. Exits when there is no Sollbeleg or no
    ''' pallets.
    ''' </summary>
    Public Sub AddPalettenToNextFreigabe()

        '// HF-103900 - Fehler beim Buchen der Online-Produktion mit MDE-VA11
        If Me.MdeBeleg.MdeSollbeleg() Is Nothing Then
            Exit Sub
        End If

        If Not Me.MitPaletten Then
            Exit Sub
        End If

        Dim einlagern As Boolean = ConversionHelper.ToBoolean(MdeBelegarten.MdeBelegArt(_man, Me.MdeBeleg.MdeBelegKennzeichen).IstKommissionierung)

        '// HF-103900 - Vorneliegende Belegarten sollen verwendet werden (abaFolgeReservierungHvlMdeBelegartKennzeichen-Eig weglassen)
        Dim mdeBelegartenHelper As New MdeBelegArtHelper()
        ' Looked up by the Sollbeleg's Kennzeichen, not by this document's; an empty result ends
        ' the method.
        Dim vorneliegendeBelegarten As Dictionary(Of String, MdeBelegart) = mdeBelegartenHelper.GetFolgeFreigabeMdeBelegarten(_man, Me.MdeBeleg.MdeSollbeleg().MdeBelegKennzeichen)

        If Not vorneliegendeBelegarten.Any() Then
            Exit Sub
        End If

        Dim basicFunctions As New MdeBasicFunctions()
        Dim quellMdePositionen As MdePositionen = Me.MdeBeleg.MdePositionen()

        '//Achtung! Füllen des Dictionary muss hier so erfolgen, nicht mit add(mdeBeleg.GetHashcode, mdeBeleg)
        Dim mdeBelegDictionary As New Dictionary(Of String, MdeBeleg)

        Try
            For Each vorneliegendeMdeBelegart As MdeBelegart In vorneliegendeBelegarten.Values

                If vorneliegendeMdeBelegart.SollVersandeinheitenModus <= 0 Then
                    Continue For
                End If

                ' Only article positions are considered, and within them every reference.
                For Each quellMdePosition As MdeBelegPosition In quellMdePositionen.Where(Function(x As MdeBelegPosition) x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)

                    For Each quellMdeRef As MdePositionReferenz In quellMdePosition.MdePosReferenzen

                        '//Referenz auf den Sollbeleg
                        Dim zielPosRef As MdePositionReferenz = basicFunctions.GetMdeSollBelegPosReferenz(Man, _
                                                                                                          String.Format("MdeBelegkennzeichen = {0}", SqlStrings.ToSqlString(vorneliegendeMdeBelegart.Kennzeichen)), _
                                                                                                          quellMdeRef.ReferenzBelId, _
                                                                                                          quellMdeRef.ReferenzBelPosId, _
                                                                                                          vorneliegendeMdeBelegart.Referenzfeld, _
                                                                                                          False)

                        '//Sollbelegreferenz nicht vorhanden oder Reservierung in Sollbeleg fehlt.
                        If zielPosRef Is Nothing Then
                            ' A reference without a matching Sollbeleg reference is skipped, and
                            ' no Sollbeleg is queued for saving on its behalf.
                            Continue For
                        End If

                        '//Bewegungen ohne Palette überspringen.
                        For Each quellRefPal As MdePositionRefPal In quellMdeRef.MdePosRefPaletten

                            '//alle Paletten (incl. Einlagerpaletten) the Sollposition zuweisen. Der RVB übernimmt die Rest-PalettenMenge ($(EINHEIT))
                            If quellRefPal.Palette Is Nothing Then
                                Continue For
                            End If

                            If quellRefPal.PalettePosition Is Nothing Then
                                Continue For
                            End If

                            Dim ziralPalettePosition As IPalettePosition = quellRefPal.PalettePosition
                            '//Soll bereits eine Bewegung mit diesem Key existieren, kann es sich nur um zwei gleichbehandelnde Paletten-Notizen handeln.
                            If zielPosRef.MdePosRefPaletten.Contains(ziralPalettePosition.ToString()) Then
                                Continue For
                            End If

                            '//Neue Bewegung im Sollbeleg anlegen.
                            Dim zielMdePosRefPal As MdePositionRefPal = zielPosRef.AddMdePositionPalette(ziralPalettePosition.Versandeinheit, _
                                                                                                         ziralPalettePosition.Belegjahr, _
                                                                                                         ziralPalettePosition.StID, _
                                                                                                         ziralPalettePosition.ReferenzStID)

                            '//Menge füllen und ggf. umrechnen.
                            zielMdePosRefPal.MengeBasis = ziralPalettePosition.MengeBasis

                            '//x_Quell.MengeBasis:=zielFreigabePos.MengeBasis=Artikel.MengeBasis
                            zielMdePosRefPal.Menge = quellMdePosition.ConvertBasisMenge(ziralPalettePosition.MengeBasis, CType(quellMdePosition.MengeArt, ArtikelMengenart))
                        Next

                        '//Key des Sollbelegs ermitteln
                        Dim mdeBelegKey As String = String.Format("{0}:{1}:{2}", zielPosRef.MachineID, zielPosRef.SessionId, zielPosRef.MdeBelID)

                        '//Sollbeleg der ZielPositionsreferenz hinzufügen, damit der später gespeichert werden kann.
                        If Not mdeBelegDictionary.ContainsKey(mdeBelegKey) Then
                            ' The key joins MachineID, SessionId and MdeBelID, for example
                            ' "M1:4:17", so several references into one Sollbeleg queue it only
                            ' once. Parent.Parent of the reference is stored as that MdeBeleg.
                            mdeBelegDictionary.Add(mdeBelegKey, zielPosRef.Parent.Parent)
                        End If

                    Next

                Next

            Next

            '//Alle Sollbelege mit Bewegungen speichern
            For Each vorneliegenderMdeBeleg As MdeBeleg In mdeBelegDictionary.Values
                ' Every queued Sollbeleg is saved in the standard mode; exceptions are rethrown to
                ' AfterOLSave.
                vorneliegenderMdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Prüft ob Rüstzeiten eingetragen werden müssen und erstellt diese.
    ''' </summary>
    Public Sub CreateMdeBelegRuestzeit()

        ' A setup time is written when the document has a Sollbeleg and ReferenzTyp "FA", or when
        ' the Belegart is PPS. Example: with a Sollbeleg, ReferenzTyp "LA" and a non-PPS Belegart,
        ' both parts are True, so the method exits. The VB Or operator evaluates both
        ' MdeSollbeleg() and ReferenzTyp even when the first is already True.
        If ((Me.MdeBeleg.MdeSollbeleg() Is Nothing) Or (Me.MdeBeleg.ReferenzTyp <> "FA")) AndAlso _
           (Not MdeBelegarten.MdeBelegartIstPPS(_man, Me.MdeBeleg.MdeBelegKennzeichen)) Then
            Exit Sub
        End If

        ' Nothing is written only when neither start nor end is a valid date. One valid value is
        ' enough, and the other column gets NULL.
        If ((Not DateTimeHelper.IsValidDate(ConversionHelper.ToDateTime(Me.MdeBeleg.MdeErfassungBeginn))) And (Not DateTimeHelper.IsValidDate(ConversionHelper.ToDateTime(Me.MdeBeleg.MdeErfassungEnde)))) Then
            Exit Sub
        End If

        'insert
        Dim sSql As New StringBuilder()
        ' The row links to FaBelID with position 0 and uses the capture start and end for both the
        ' capture columns and the date-time columns. It marks IstRuesten with -1 and IstEnde with
        ' 0, and uses the capture user as StatusBearbeiter.
        sSql.Append("INSERT INTO abaMdeRueckmeldungen")
        sSql.Append(" (")
        sSql.Append("  Mandant")
        sSql.Append(", MachineID")
        sSql.Append(", MdeRueckMeldungID")
        sSql.Append(", ReferenzBelID")
        sSql.Append(", ReferenzBelPosID")
        sSql.Append(", MdeErfasserStart")
        sSql.Append(", MdeErfasserEnde")
        sSql.Append(", Typ")
        sSql.Append(", IstRuesten")
        sSql.Append(", DatumZeitStart")
        sSql.Append(", DatumZeitEnde")
        sSql.Append(", StatusBearbeiter")
        sSql.Append(", StatusDatum")
        sSql.Append(", IstEnde")
        sSql.Append(" )")
        sSql.Append(" VALUES")
        sSql.Append(" (")
        sSql.Append(_man.Id)
        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(Me.MdeBeleg.MachineID))
        ' A new MdeRueckMeldungID is numbered for each insert.
        sSql.AppendFormat(", {0}", BasicFunctions.GetBelnetorTan(_man, "abaMdeRueckmeldungen", 1))
        sSql.AppendFormat(", {0}", Me.MdeBeleg.FaBelID)
        sSql.Append(", 0")
        If DateTimeHelper.IsValidDate(Me.MdeBeleg.MdeErfassungBeginn) Then
            sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Me.MdeBeleg.MdeErfassungBeginn, True))
        Else
            sSql.Append(", NULL")
        End If
        If DateTimeHelper.IsValidDate(Me.MdeBeleg.MdeErfassungEnde) Then
            sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Me.MdeBeleg.MdeErfassungEnde, True))
        Else
            sSql.Append(", NULL")
        End If
        'Rüsten
        sSql.AppendFormat(", {0}", 1S)
        sSql.Append(", -1")
        If DateTimeHelper.IsValidDate(Me.MdeBeleg.MdeErfassungBeginn) Then
            sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Me.MdeBeleg.MdeErfassungBeginn, True))
        Else
            sSql.Append(", NULL")
        End If
        If DateTimeHelper.IsValidDate(Me.MdeBeleg.MdeErfassungEnde) Then
            sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Me.MdeBeleg.MdeErfassungEnde, True))
        Else
            sSql.Append(", NULL")
        End If

        sSql.AppendFormat(", {0}", SqlStrings.ToSqlString(Me.MdeBeleg.MdeErfasser))  'StatusBearbeiter aus mdeBeleg.mdeErfasser übernommen
        sSql.AppendFormat(", {0}", DateTimeHelper.DateToAdo(Now, True))
        sSql.Append(", 0")
        sSql.Append(" )")

        Try
            _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql.ToString)
        Catch ex As Exception
            ' Exceptions propagate to BeforeOLSave.
            Throw
        End Try

    End Sub

#Region "sollbelegUpdate"

    ''' <summary>
    ''' Menge eines Sollbelegs updaten.
    ''' </summary>
    ''' <param name="sollBeleg">Zu updatender Sollbeleg.</param>
    Private Sub sollbelegUpdateMengeVerarbeitet(ByVal sollBeleg As MdeBeleg)

        Dim mdePos As MdeBelegPosition
        Dim mdeSollPos As MdeBelegPosition
        Dim iPosIndex1, iPosIndex2, iRefIndex1, iRefIndex2 As Integer
        Dim mdePosRef As MdePositionReferenz
        Dim mdeSollPosRef As MdePositionReferenz
        Dim menge As Decimal
        Dim vorhandeneMenge As Decimal
        Dim sSql As String
        Dim where As System.Text.StringBuilder = Nothing
        Dim isVerarbeitet As Boolean
        Dim istMitPositionsreferenzen As Boolean
        Dim posUpdate As Boolean = False

        ' Adds the quantity of each processed article reference to MengeVerarbeitet in the
        ' Sollbeleg rows. Each quantity is spread over matching Sollbeleg entries: each pass reads
        ' the open amount, Menge minus MengeVerarbeitet, from the database and takes at most that
        ' much, until nothing remains. Documents without a ReferenzBelId and follow-up documents
        ' are skipped. Exceptions are logged into Errors, and updates already executed stay in
        ' place.
        Try
            If Me.MdeBeleg Is Nothing Then
                Exit Sub
            End If

            If sollBeleg Is Nothing Then
                Exit Sub
            End If

            If Me.MdeBeleg.ReferenzBelId = 0 Then
                Exit Sub
            End If

            If Me.MdeBeleg.IstMdeFolgebeleg Then
                Exit Sub
            End If

            ' Decides which matching rule applies below: by Soll position alone, or by reference
            ' type, position and sub-position.
            istMitPositionsreferenzen = MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, Me.MdeBeleg.MdeBelegKennzeichen)

            Dim mdeIstPositionen As MdePositionen = Me.MdeBeleg.MdePositionen
            Dim mdeSollPositionen As MdePositionen = sollBeleg.MdePositionen

            For iPosIndex1 = 0 To mdeIstPositionen.Count - 1
                mdePos = mdeIstPositionen.Item(iPosIndex1)
                If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    Continue For
                End If

                For iRefIndex1 = 0 To mdePos.MdePosReferenzen.Count - 1
                    mdePosRef = mdePos.MdePosReferenzen.Item(iRefIndex1)

                    ' Only references already marked processed contribute, so the flags must be
                    ' set through UpdatePosReferenzStatus or UpdateBelegStatus before this runs.
                    If Not mdePosRef.IstVerarbeitet Then
                        Continue For
                    End If

                    If istMitPositionsreferenzen Then
                        ' With position references, entries without a positive ReferenzBelId and
                        ' ReferenzBelPosId cannot be matched and are skipped.
                        If (mdePosRef.ReferenzBelId <= 0) OrElse (mdePosRef.ReferenzBelPosId <= 0) Then
                            Continue For
                        End If
                    End If

                    menge = Decimal.Zero
                    menge = mdePosRef.Menge

                    posUpdate = False

                    Dim restMenge As Decimal = menge
                    ' Quantities of zero or below never enter the loop, so negative quantities,
                    ' such as those negated by prepareMdeBeleg, add nothing.
                    Do While restMenge > 0

                        isVerarbeitet = False

                        For iPosIndex2 = 0 To mdeSollPositionen.Count - 1
                            mdeSollPos = mdeSollPositionen.Item(iPosIndex2)
                            ' A position that names its Soll position matches only that one. A
                            ' position with SollbelegBelPosId 0 is compared with every article
                            ' position.
                            If mdePos.SollbelegBelPosId > 0 Then
                                If Not Object.Equals(mdeSollPos.MdeBelPosId, mdePos.SollbelegBelPosId) Then
                                    Continue For
                                End If
                            End If

                            If mdeSollPos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                                Continue For
                            End If

                            If Not istMitPositionsreferenzen Then

                                ' Without position references and without a SollbelegBelPosId, no
                                ' open amount is read and the first article Soll position receives
                                ' the whole quantity. For example, a reference of 10 adds 10
                                ' there, and because posUpdate stays False the loop ends.
                                If mdePos.SollbelegBelPosId > 0 Then
                                    If Object.Equals(mdePos.SollbelegBelPosId, mdeSollPos.MdeBelPosId) Then
                                        where = New System.Text.StringBuilder()
                                        where.AppendFormat("Mandant = {0}" & _
                                                           " AND MachineID = {1}" & _
                                                           " AND SessionID = {2}" & _
                                                           " AND MdeBelID = {3}" & _
                                                           " AND MdeBelPosId = {4}" & _
                                                           " AND IsNULL(MdeBelPosStID, 0) = {5}", _man.Id, _
                                                                                                  SqlStrings.ToSqlString(mdeSollPos.MachineID), _
                                                                                                  mdeSollPos.SessionId, _
                                                                                                  mdeSollPos.MdeBelID, _
                                                                                                  mdeSollPos.MdeBelPosId, _
                                                                                                  mdeSollPos.MdeBelPosStID)

                                        ' Example: with 10 to book and 6 open, the first pass
                                        ' books 6 and leaves 4. The next pass finds 0 open and, if
                                        ' no later Soll position has this MdeBelPosId and
                                        ' sub-position, books the remaining 4 on the same row.
                                        vorhandeneMenge = _man.MainDevice.GenericConnection.Lookup.GetDecimal("ISNULL(Menge, 0) - ISNULL(MengeVerarbeitet, 0)", "abaMdeBelegePositionen", where.ToString())
                                        If vorhandeneMenge > 0 Then
                                            If vorhandeneMenge > restMenge Then
                                                menge = restMenge
                                            Else
                                                menge = vorhandeneMenge
                                            End If

                                            restMenge -= menge
                                            isVerarbeitet = True
                                        Else
                                            Dim posNotFound As Boolean = False
                                            For iPosIndex2A As Integer = iPosIndex2 + 1 To mdeSollPositionen.Count - 1
                                                With mdeSollPositionen.Item(iPosIndex2A)
                                                    If Object.Equals(.MdeBelPosId, mdePosRef.MdeBelPosId) AndAlso _
                                                       Object.Equals(.MdeBelPosStID, mdePosRef.Parent.MdeBelPosStID) Then posNotFound = True
                                                End With
                                                If posNotFound Then Exit For
                                            Next
                                            If Not posNotFound Then
                                                menge = restMenge
                                                restMenge = Decimal.Zero

                                                isVerarbeitet = True
                                            End If
                                        End If
                                        posUpdate = True
                                    End If
                                End If


                                ' Without position references, every Soll position the loop
                                ' reaches is booked with the current menge.
                                If Not istMitPositionsreferenzen Then
                                    isVerarbeitet = True
                                End If

                                If isVerarbeitet Then
                                    where = New System.Text.StringBuilder()
                                    where.AppendFormat("Mandant = {0}" & _
                                                       " AND MachineID = {1}" & _
                                                       " AND SessionID = {2}" & _
                                                       " AND MdeBelID = {3}" & _
                                                       " AND MdeBelPosId = {4}" & _
                                                       " AND IsNULL(MdeBelPosStID, 0) = {5}", _man.Id, _
                                                                                              SqlStrings.ToSqlString(mdeSollPos.MachineID), _
                                                                                              mdeSollPos.SessionId, _
                                                                                              mdeSollPos.MdeBelID, _
                                                                                              mdeSollPos.MdeBelPosId, _
                                                                                              mdeSollPos.MdeBelPosStID)

                                    ' The UPDATE runs only when the row exists. It adds menge to
                                    ' the stored value rather than overwriting it, so the open
                                    ' amount read in the next pass already includes it.
                                    If _man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelPosId", "abaMdeBelegePositionen", where.ToString) Then
                                        sSql = "UPDATE abaMdeBelegePositionen"
                                        ' Str always writes a period as the decimal separator, so
                                        ' the statement text does not depend on the current
                                        ' culture.
                                        sSql += " SET MengeVerarbeitet = (IsNULL(MengeVerarbeitet,0)) + " & Str(menge)
                                        sSql += " FROM abaMdeBelegePositionen"
                                        sSql += " WHERE " & where.ToString()

                                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql)
                                    End If
                                End If

                            Else
                                For iRefIndex2 = 0 To mdeSollPos.MdePosReferenzen.Count - 1
                                    mdeSollPosRef = mdeSollPos.MdePosReferenzen.Item(iRefIndex2)


                                    ' A Soll reference matches on ReferenzTyp, ReferenzBelPosId
                                    ' and ReferenzBelPosStId, but the open amount is still read
                                    ' from its Soll position row.
                                    If String.Equals(mdeSollPosRef.ReferenzTyp, mdePosRef.ReferenzTyp) AndAlso _
                                       Object.Equals(mdeSollPosRef.ReferenzBelPosId, mdePosRef.ReferenzBelPosId) AndAlso _
                                       Object.Equals(mdeSollPosRef.ReferenzBelPosStId, mdePosRef.ReferenzBelPosStId) Then
                                        where = New System.Text.StringBuilder()
                                        where.AppendFormat("Mandant = {0}" & _
                                                           " AND MachineID = {1}" & _
                                                           " AND SessionID = {2}" & _
                                                           " AND MdeBelID = {3}" & _
                                                           " AND MdeBelPosId = {4}" & _
                                                           " AND IsNULL(MdeBelPosStID, 0) = {5}", _man.Id, _
                                                                                                  SqlStrings.ToSqlString(mdeSollPosRef.MachineID), _
                                                                                                  mdeSollPosRef.SessionId, _
                                                                                                  mdeSollPosRef.MdeBelID, _
                                                                                                  mdeSollPosRef.MdeBelPosId, _
                                                                                                  mdeSollPosRef.Parent.MdeBelPosStID)

                                        ' Example: 10 to book, Soll reference R1 on a position
                                        ' with 4 open, and R2 on a later position with 8 open. The
                                        ' first pass books 4 on R1. The second pass finds R1 empty
                                        ' but a later match, so it moves on and books 6 on R2.
                                        ' Without a later match, the whole remainder would go to
                                        ' the empty entry.
                                        vorhandeneMenge = _man.MainDevice.GenericConnection.Lookup.GetDecimal("ISNULL(Menge, 0) - ISNULL(MengeVerarbeitet, 0)", "abaMdeBelegePositionen", where.ToString())
                                        If vorhandeneMenge > 0 Then
                                            If vorhandeneMenge > restMenge Then
                                                menge = restMenge
                                            Else
                                                menge = vorhandeneMenge
                                            End If

                                            restMenge -= menge
                                            isVerarbeitet = True
                                        Else
                                            Dim posNotFound As Boolean = False
                                            For iPosIndex2A As Integer = iPosIndex2 + 1 To mdeSollPositionen.Count - 1
                                                With mdeSollPositionen.Item(iPosIndex2A)
                                                    For iRefIndex2A As Integer = 0 To .MdePosReferenzen.Count - 1
                                                        With .MdePosReferenzen.Item(iRefIndex2A)
                                                            If String.Equals(.ReferenzTyp, mdePosRef.ReferenzTyp) AndAlso _
                                                               Object.Equals(.ReferenzBelPosId, mdePosRef.ReferenzBelPosId) AndAlso _
                                                               Object.Equals(.ReferenzBelPosStId, mdePosRef.ReferenzBelPosStId) Then posNotFound = True
                                                        End With
                                                        If posNotFound Then Exit For
                                                    Next
                                                End With
                                                If posNotFound Then Exit For
                                            Next
                                            If Not posNotFound Then
                                                menge = restMenge
                                                restMenge = Decimal.Zero

                                                isVerarbeitet = True
                                            End If
                                        End If


                                        posUpdate = True
                                    End If

                                    If Not istMitPositionsreferenzen Then
                                        isVerarbeitet = True
                                    End If


                                    If isVerarbeitet Then
                                        where = New System.Text.StringBuilder()
                                        where.AppendFormat("Mandant = {0}" & _
                                                           " AND MachineID = {1}" & _
                                                           " AND SessionID = {2}" & _
                                                           " AND MdeBelID = {3}" & _
                                                           " AND MdeBelPosId = {4}" & _
                                                           " AND IsNULL(MdeBelPosStID, 0) = {5}", _man.Id, _
                                                                                                  SqlStrings.ToSqlString(mdeSollPosRef.MachineID), _
                                                                                                  mdeSollPosRef.SessionId, _
                                                                                                  mdeSollPosRef.MdeBelID, _
                                                                                                  mdeSollPosRef.MdeBelPosId, _
                                                                                                  mdeSollPosRef.Parent.MdeBelPosStID)

                                        If _man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelPosId", "abaMdeBelegePositionen", where.ToString) Then
                                            sSql = "UPDATE abaMdeBelegePositionen"
                                            sSql += " SET MengeVerarbeitet = (IsNULL(MengeVerarbeitet,0)) + " & Str(menge)
                                            sSql += " FROM abaMdeBelegePositionen"
                                            sSql += " WHERE " & where.ToString()

                                            _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql)
                                        End If

                                        ' The same amount is added to the reference row, matched
                                        ' down to ReferenzBelPosId and sub-position, so position
                                        ' and reference totals grow together.
                                        where = New System.Text.StringBuilder()
                                        where.AppendFormat("Mandant = {0}" & _
                                                           " AND MachineID = {1}" & _
                                                           " AND SessionID = {2}" & _
                                                           " AND MdeBelID = {3}" & _
                                                           " AND MdeBelPosId = {4}" & _
                                                           " AND ReferenzBelPosId = {5}" & _
                                                           " AND IsNULL(ReferenzBelPosStId, 0) = {6}", _man.Id, _
                                                                                                       SqlStrings.ToSqlString(mdeSollPosRef.MachineID), _
                                                                                                       mdeSollPosRef.SessionId, _
                                                                                                       mdeSollPosRef.MdeBelID, _
                                                                                                       mdeSollPosRef.MdeBelPosId, _
                                                                                                       mdeSollPosRef.ReferenzBelPosId, _
                                                                                                       mdeSollPosRef.ReferenzBelPosStId)

                                        If _man.MainDevice.GenericConnection.Lookup.RowExists("ReferenzBelPosId", "abaMdeBelegePositionenReferenz", where.ToString) Then
                                            sSql = "UPDATE abaMdeBelegePositionenReferenz"
                                            sSql += " SET MengeVerarbeitet = (IsNULL(MengeVerarbeitet,0)) + " & Str(menge)
                                            sSql += " FROM abaMdeBelegePositionenReferenz"
                                            sSql += " WHERE " & where.ToString()

                                            _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql)
                                        End If

                                    End If

                                    If isVerarbeitet Then
                                        Exit For
                                    End If
                                Next
                            End If

                            If isVerarbeitet Then
                                Exit For
                            End If

                        Next

                        ' When a pass touches no matching entry, the remainder is dropped. Without
                        ' this, the Do loop would never end for a quantity that matches nothing.
                        If Not posUpdate Then
                            menge = Decimal.Zero
                            restMenge = Decimal.Zero
                        End If

                    Loop

                Next


            Next

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Sets IstVerarbeitet and IstBearbeitet of the Sollbeleg from its current flags and its open
    ''' quantities. A Sollbeleg that is processed but not worked on is checked for rows where Menge
    ''' still exceeds MengeVerarbeitet: any such row makes both flags 0, none makes both -1. A
    ''' Sollbeleg already worked on gets both set to -1, and one with neither flag set is left
    ''' alone. Errors are logged into Errors.
    ''' </summary>
    Private Sub sollbelegUpdateBeendet(ByVal oMdeSollbeleg As MdeBeleg)
        Dim isVerarbeitet As Boolean = False
        Dim isBeendet As Boolean = False
        Dim iPosIndex1 As Integer
        Dim iRefIndex1 As Integer
        Dim oMDEPos As MdeBelegPosition
        Dim oMDEPosRef As MdePositionReferenz
        Dim oSQL As System.Text.StringBuilder
        Dim oRS As IGenericRecordset
        Dim hasMdeBelegPositionenReferenzen As Boolean

        Try
            '//Check ob es Sollbeleg vorhanden ist
            If oMdeSollbeleg Is Nothing Then
                Exit Sub
            End If

            '//Abbruchbedingung
            If Not oMdeSollbeleg.IstBearbeitet AndAlso oMdeSollbeleg.IstVerarbeitet Then
                isVerarbeitet = True
                isBeendet = True
            ElseIf oMdeSollbeleg.IstBearbeitet AndAlso oMdeSollbeleg.IstVerarbeitet Then
                isVerarbeitet = False
                isBeendet = False
            ElseIf Not oMdeSollbeleg.IstBearbeitet AndAlso Not oMdeSollbeleg.IstVerarbeitet Then
                Exit Sub
            End If

            '//Abbruchbedingung
            If isBeendet Then

                Dim allSollbelegeDictionary As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

                If oMdeSollbeleg.IstSammelbeleg Then

                    Dim sollPositionen As MdePositionen = oMdeSollbeleg.MdePositionen
                    For iPosIndex1 = 0 To sollPositionen.Count - 1
                        oMDEPos = sollPositionen.Item(iPosIndex1)

                        For iRefIndex1 = 0 To oMDEPos.MdePosReferenzen.Count - 1
                            oMDEPosRef = oMDEPos.MdePosReferenzen.Item(iRefIndex1)

                            ' A Sammelbeleg collects each distinct ReferenzBelId of its
                            ' references; duplicates are skipped.
                            If Not allSollbelegeDictionary.ContainsKey(oMDEPosRef.ReferenzBelId) Then
                                allSollbelegeDictionary.Add(oMDEPosRef.ReferenzBelId, oMDEPosRef.ReferenzBelId)
                            End If
                        Next
                    Next
                Else
                    allSollbelegeDictionary.Add(oMdeSollbeleg.ReferenzBelId, oMdeSollbeleg.ReferenzBelId)
                End If

                hasMdeBelegPositionenReferenzen = MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, oMdeSollbeleg.MdeBelegKennzeichen)

                Dim belegIDs As New StringBuilder

                For Each key As Integer In allSollbelegeDictionary.Keys
                    If Not String.IsNullOrEmpty(belegIDs.ToString) Then
                        belegIDs.Append(", ")
                    End If
                    belegIDs.Append(key)
                Next

                oSQL = New System.Text.StringBuilder

                ' With position references, both the position row and the reference row must still
                ' be open; otherwise only position rows count.
                If hasMdeBelegPositionenReferenzen Then
                    oSQL.Append("SELECT abaMdeBelegePositionenReferenz.Menge")
                    oSQL.Append(" , abaMdeBelegePositionenReferenz.MengeVerarbeitet")
                Else
                    oSQL.Append("SELECT abaMdeBelegePositionen.Menge")
                    oSQL.Append(" , abaMdeBelegePositionen.MengeVerarbeitet")
                End If

                oSQL.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")

                oSQL.Append(" INNER JOIN abaMdeBelegePositionen WITH(ReadUncommitted)")
                oSQL.Append("   ON (abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant)")
                oSQL.Append("   AND (abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID)")
                oSQL.Append("   AND (abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID)")
                oSQL.Append("   AND (abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID)")

                If hasMdeBelegPositionenReferenzen Then
                    oSQL.Append(" INNER JOIN abaMdeBelegePositionenReferenz WITH(ReadUncommitted)")
                    oSQL.Append("   ON (abaMdeBelegePositionenReferenz.Mandant = abaMdeBelegePositionen.Mandant)")
                    oSQL.Append("   AND (abaMdeBelegePositionenReferenz.MachineID = abaMdeBelegePositionen.MachineID)")
                    oSQL.Append("   AND (abaMdeBelegePositionenReferenz.SessionID = abaMdeBelegePositionen.SessionID)")
                    oSQL.Append("   AND (abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelegePositionen.MdeBelID)")
                    oSQL.Append("   AND (abaMdeBelegePositionenReferenz.MdeBelPosID = abaMdeBelegePositionen.MdeBelPosID)")
                End If

                oSQL.AppendFormat(" WHERE (abaMdeBelege.Mandant = {0})", _man.Id)
                oSQL.AppendFormat("   AND (abaMdeBelege.MachineID = {0})", SqlStrings.ToSqlString(oMdeSollbeleg.MachineID))
                oSQL.AppendFormat("   AND (abaMdeBelege.SessionID = {0})", oMdeSollbeleg.SessionId.ToString())
                oSQL.AppendFormat("   AND (abaMdeBelege.MdeBelID = {0})", oMdeSollbeleg.MdeBelID.ToString())
                ' Only rows of this exact Sollbeleg are read, identified by Mandant, MachineID,
                ' SessionID and MdeBelID, and only while it is flagged as a Sollbeleg with -1.
                oSQL.Append("   AND (abaMdeBelege.IstSollbeleg = -1)")

                oSQL.Append(" AND (ISNULL(abaMdeBelegePositionen.Menge, 0) > ISNULL(abaMdeBelegePositionen.MengeVerarbeitet, 0))")
                If hasMdeBelegPositionenReferenzen Then
                    oSQL.Append(" AND (ISNULL(abaMdeBelegePositionenReferenz.Menge, 0) > ISNULL(abaMdeBelegePositionenReferenz.MengeVerarbeitet, 0)) ")
                End If

                oRS = _man.MainDevice.GenericConnection.OpenRecordset(oSQL.ToString)
                ' BOF and EOF together mean the query returned no row, so nothing is open any
                ' more.
                If oRS.BOF And oRS.EOF Then
                    isBeendet = False
                    isVerarbeitet = False
                Else
                    isVerarbeitet = True
                    isBeendet = True
                End If
                ' The recordset is released before the UPDATE runs.
                ToolsErrors.DisposeRecordset(oRS)
            End If

            oSQL = New StringBuilder
            oSQL.Append("UPDATE abaMdeBelege")
            ' CShort(Not True) is 0 and CShort(Not False) is -1. Open quantities therefore store
            ' 0, and a fully processed Sollbeleg stores -1.
            oSQL.AppendFormat(" SET IstVerarbeitet = {0}", CShort(Not isVerarbeitet)) ' Minus(-) => Gegenteil
            oSQL.AppendFormat(", IstBearbeitet = {0}", CShort(Not isBeendet))
            oSQL.Append(" FROM abaMdeBelege")
            oSQL.AppendFormat(" WHERE (abaMdeBelege.Mandant = {0})", _man.Id)
            oSQL.AppendFormat(" AND (abaMdeBelege.MachineID = {0})", SqlStrings.ToSqlString(oMdeSollbeleg.MachineID))
            oSQL.AppendFormat(" AND (abaMdeBelege.SessionID = {0})", oMdeSollbeleg.SessionId.ToString())
            oSQL.AppendFormat(" AND (abaMdeBelege.MdeBelID = {0})", oMdeSollbeleg.MdeBelID.ToString())
            _man.MainDevice.GenericConnection.ExecuteNonQuery(oSQL.ToString)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Changes only the reference in memory; SaveBelegStatus writes it later. Exceptions, for
    ''' example from a Nothing reference, are logged into Errors.
    ''' </summary>
    Public Sub UpdatePosReferenzStatus(ByVal istVerarbeitet As Boolean, ByVal mdePosRef As MdePositionReferenz, ByVal belIdELBELOR As Integer, ByVal belegnummerELBELOR As String, ByVal belPosIdELBELOR As Integer)
        Try
            ' When not processed, the passed ELBELOR ids and number are ignored and cleared.
            If Not istVerarbeitet Then
                belIdELBELOR = 0
                belegnummerELBELOR = String.Empty
                belPosIdELBELOR = 0
            End If

            mdePosRef.IstVerarbeitet = istVerarbeitet
            mdePosRef.BelIdELBELOR = belIdELBELOR
            mdePosRef.BelegnummerELBELOR = belegnummerELBELOR
            mdePosRef.BelPosIdELBELOR = belPosIdELBELOR
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the outcome on the document in memory only: the ELBELOR id and number, the processed
    ''' flag, IstBearbeitet for inventory Belegarten, and a status of OK, error, or
    ''' automatic-processing error. Example: a call with istVerarbeitet False and id 500 stores 0
    ''' and an empty number instead. SaveBelegStatus persists the result.
    ''' </summary>
    Protected Sub UpdateBelegStatus(ByVal istVerarbeitet As Boolean, ByVal belIdELBELOR As Integer, ByVal belegnummerELBELOR As String)
        Try
            If Not istVerarbeitet Then
                belIdELBELOR = 0
                belegnummerELBELOR = String.Empty
            End If

            Me.MdeBeleg.BelIdELBELOR = belIdELBELOR
            Me.MdeBeleg.BelegnummerELBELOR = belegnummerELBELOR
            Me.MdeBeleg.IstVerarbeitet = istVerarbeitet

            '//bei Inventur IstBearbeitet setzen
            If MdeBelegarten.MdeBelegartIstInventur(Me.Man, Me.MdeBeleg.MdeBelegKennzeichen) Then
                Me.MdeBeleg.IstBearbeitet = istVerarbeitet
            End If

            If istVerarbeitet Then
                Me.MdeBeleg.lStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_OK
            Else
                ' Failures in automatic mode get their own status value, separate from interactive
                ' failures.
                If Me.AutoVerarbeiten Then
                    Me.MdeBeleg.lStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_FEHLER_AUTOVERARBEITEN
                Else
                    Me.MdeBeleg.lStatus = MdeEnum.MDE_BELEG_STATUS.MDE_BELEG_STATUS_FEHLER
                End If
            End If

            'Referenzen Updaten
            Dim iPos, iRef As Integer
            Dim mdePosTmp As MdeBelegPosition
            Dim mdePosRefTmp As MdePositionReferenz
            Dim mdePos As MdePositionen = Me.MdeBeleg.MdePositionen
            For iPos = 0 To mdePos.Count - 1
                mdePosTmp = mdePos.Item(iPos)
                For iRef = 0 To mdePosTmp.MdePosReferenzen.Count - 1
                    mdePosRefTmp = mdePosTmp.MdePosReferenzen.Item(iRef)

                    ' Every reference takes the head's BelIdELBELOR and number.
                    mdePosRefTmp.BelIdELBELOR = belIdELBELOR
                    mdePosRefTmp.BelegnummerELBELOR = belegnummerELBELOR

                    ' Processed references keep their flag and BelPosIdELBELOR only when the head is
                    ' processed too; otherwise both are reset.
                    If mdePosRefTmp.IstVerarbeitet And istVerarbeitet Then
                        Continue For
                    End If

                    mdePosRefTmp.IstVerarbeitet = False
                    mdePosRefTmp.BelPosIdELBELOR = 0
                Next
                mdePosRefTmp = Nothing
            Next
            mdePosTmp = Nothing
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' An empty hook; a derived engine overrides it when it needs a step before Execute.
    ''' </summary>
    Public Overridable Sub Prepare() Implements IMdeBuildEngine.Prepare
    End Sub

    ''' <summary>
    ''' Each concrete engine does its posting here, after Initialize.
    ''' </summary>
    Public MustOverride Sub Execute() Implements IMdeBuildEngine.Execute


#Region "New IMdeBuildEngine"

    ''' <summary>
    ''' The constructor sets no state; all state comes from Initialize.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "OwnMeter"

    Private _useOwnMeter As Boolean = False

    ''' <summary>
    ''' Only stored here; nothing in this class branches on it.
    ''' </summary>
    Public Property UseOwnMeter() As Boolean Implements IMdeBuildEngine.UseOwnMeter
        Get
            Return _useOwnMeter
        End Get
        Set(ByVal value As Boolean)
            _useOwnMeter = value
        End Set
    End Property

#End Region

#Region "unbemerkte Controls"

    ''' <summary>
    ''' 0 when no PalettenManager exists, otherwise the manager's print job id.
    ''' </summary>
    Public ReadOnly Property PalettenDruckJobId() As Integer
        Get
            If Not _palettenManager Is Nothing Then
                Return _palettenManager.PalettenDruckJobId
            End If
            Return 0
        End Get
    End Property

#End Region

End Class
