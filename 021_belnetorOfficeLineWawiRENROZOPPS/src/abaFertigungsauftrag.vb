' Wraps manufacturing orders for scheduling. abaFertigungsauftrag holds an order by its BelID and
' loads its Beleg when selected, optionally under an exclusive multi-user lock; it mirrors dates
' and quantity between the loaded Beleg and local fields. ArtikelFaTerminierungsZeiten reads
' buffer and replenishment times for the order's article or variant from client properties and
' article tables, and derives a duration in days. ArtikelFaTerminierungsConfig stores a settings
' object in each Beleg's GarritixProperties, spreading it from the top-level Beleg down through
' the structure. When the settings are read, per-Beleg flags are laid over them, and DeleteConfig
' removes everything again recursively.
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Data

Public Class abaFertigungsauftrag
    Implements IDisposable

    ''' <summary>
    ''' Only the two-argument constructor sets this; the other constructors leave it Nothing.
    ''' </summary>
    Private _man As Mandant

    Public ReadOnly Property Man As Mandant
        Get
            Return _man
        End Get
    End Property

    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Created on first access. Dispose clears it and drops it, so a later access starts with a
    ''' fresh, empty instance.
    ''' </summary>
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Private _faBelID As Int32
    Public Property FaBelID As Integer
        Get
            Return _faBelID
        End Get
        Set(value As Integer)
            _faBelID = value
        End Set
    End Property

    Private _faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
    ''' <summary>
    ''' The getter never returns Nothing: it creates a Beleg from the current Man on first use, and
    ''' the setter replaces Nothing with a new one. Elsewhere the class treats BelegHandle &gt; 0 as
    ''' "order loaded".
    ''' </summary>
    Public Property FaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
        Get
            If (_faBeleg Is Nothing) Then
                _faBeleg = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Me.Man)
            End If
            Return _faBeleg
        End Get
        Friend Set(value As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
            _faBeleg = value
            If (_faBeleg Is Nothing) Then
                _faBeleg = New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Me.Man)
            End If

        End Set
    End Property

    Private _artikelnummer As String
    Public ReadOnly Property Artikelnummer As String
        Get
            Return _artikelnummer
        End Get
    End Property
    Private _auspraegungid As Int32
    Public ReadOnly Property AuspraegungId As Int32
        Get
            Return _auspraegungid
        End Get
    End Property

    Private _sollstarttermin As Date
    ''' <summary>
    ''' Before loading, only the local field is used. After loading, reads come from the Beleg and
    ''' writes go to both. LoadFa does not copy values set earlier into the Beleg, so they stay
    ''' local only.
    ''' </summary>
    Public Property SollStarttermin As Date
        Get
            If FaBeleg.BelegHandle > 0 Then
                Return FaBeleg.SollStarttermin
            Else
                Return _sollstarttermin
            End If
        End Get
        Set(value As Date)
            If FaBeleg.BelegHandle > 0 Then
                FaBeleg.SollStarttermin = value
            End If
            _sollstarttermin = value
        End Set
    End Property

    Private _sollendtermin As Date
    ''' <summary>
    ''' Same read/write pattern as SollStarttermin.
    ''' </summary>
    Public Property SollEndtermin As Date
        Get
            If FaBeleg.BelegHandle > 0 Then
                Return FaBeleg.SollEndtermin
            Else
                Return _sollendtermin
            End If
        End Get
        Set(value As Date)
            If FaBeleg.BelegHandle > 0 Then
                FaBeleg.SollEndtermin = value
            End If
            _sollendtermin = value
        End Set
    End Property

    Private _fertigungsmenge As Decimal
    ''' <summary>
    ''' Same read/write pattern as SollStarttermin. Restmenge reads the local field, so only values
    ''' written through this setter count there.
    ''' </summary>
    Public Property Fertigungsmenge As Decimal
        Get
            If FaBeleg.BelegHandle > 0 Then
                Return FaBeleg.Fertigungsmenge
            Else
                Return _fertigungsmenge
            End If
        End Get
        Set(value As Decimal)
            If FaBeleg.BelegHandle > 0 Then
                FaBeleg.Fertigungsmenge = value
            End If
            _fertigungsmenge = value
        End Set
    End Property

    Private _verursacher As String
    Public Property Verursacher As String
        Get
            Return _verursacher
        End Get
        Set(value As String)
            _verursacher = value
        End Set
    End Property

    Private _isSelected As Boolean
    Public ReadOnly Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
    End Property

    Private _restmenge As Decimal
    ''' <summary>
    ''' Computed from the two local fields, not from the loaded Beleg. For example, _fertigungsmenge
    ''' 10 and _istmenge 4 give 6. The result goes negative when IstMenge exceeds the quantity.
    ''' </summary>
    Public ReadOnly Property Restmenge As Decimal
        Get
            Return _fertigungsmenge - _istmenge
        End Get
    End Property

    Private _istmenge As Decimal
    Public Property IstMenge As Decimal
        Get
            Return _istmenge
        End Get
        Set(value As Decimal)
            _istmenge = value
        End Set
    End Property

    Private _lPosType As Integer
    Public ReadOnly Property lPosType As Integer
        Get
            Return 1 ' Item
        End Get
    End Property


    Private _lfdNr As Integer
    Public Property LfdNr As Integer
        Get
            Return _lfdNr
        End Get
        Set(value As Integer)
            _lfdNr = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves FaBelID at 0, so SetSelected(True) throws until FaBelID is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Rejects a missing client and any BelID of zero or below before storing either value.
    ''' </summary>
    Public Sub New(ByVal Man As Mandant, ByVal faBelID As Integer)
        If Man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        If faBelID <= 0 Then
            Throw New ArgumentNullException("Fertigungsauftrag - BelID")
        End If
        _man = Man
        _faBelID = faBelID
    End Sub

    ''' <summary>
    ''' Validates the BelID as the other constructor does, but leaves Man as Nothing.
    ''' </summary>
    Public Sub New(ByVal faBelID As Integer)
        If faBelID <= 0 Then
            Throw New ArgumentNullException("Fertigungsauftrag - BelID")
        End If
        _faBelID = faBelID
    End Sub

    Private _collectionKey As String
    ''' <summary>
    ''' When empty, the key is built once from LfdNr and then cached. Changing LfdNr afterwards does
    ''' not change an already computed key.
    ''' </summary>
    Public Property CollectionKey As String
        Get
            If String.IsNullOrEmpty(_collectionKey) Then
                _collectionKey = LfdNr.ToString
            End If
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    Private _dezimalstellenLager As Int16


    ''' <summary>
    ''' Stays 0 until LoadFa runs successfully.
    ''' </summary>
    Public ReadOnly Property DezimalstellenLager As Int16
        Get
            Return _dezimalstellenLager
        End Get
    End Property

    ''' <summary>
    ''' Loads the Beleg for _faBelID at most once. It first releases any leftover lock, then
    ''' optionally takes an exclusive lock named "Fertigungsauftrag" keyed by the BelID, then loads
    ''' the Beleg. Finally it caches the article number, the variant handle and the article's
    ''' decimal places from Khkartikel.
    ''' </summary>
    Private Sub LoadFa(ByVal mitSemaphoe As Boolean)
        ' An already loaded order returns at once, keeping its current lock and cached article
        ' data.
        If FaBeleg.BelegHandle > 0 Then Exit Sub

        Try
            ' Any lock still held is released before a new one is requested, so at most one lock
            ' is taken per load.
            If Not _faSemaphore Is Nothing Then
                DisposeSemaphore(_faSemaphore)
            End If

            ' Without a requested lock, the Beleg is loaded with no multi-user protection. A
            ' failed lock request throws its LockDescription before any load is attempted.
            If _faBelID > 0 And mitSemaphoe Then
                Dim sem As Semaphore = Man.MultiUserServiceMain.AquireSemaphore("Fertigungsauftrag", _faBelID.ToString, SemaphoreLockMode.Exclusive)
                If sem.Failed Then
                    Throw New OfficeLineException(sem.LockDescription)
                Else
                    _faSemaphore = sem
                End If
            End If

            ' A failed load raises error 25020 with the Beleg's error summary, and the article
            ' fields are left untouched.
            If Not FaBeleg.Load(_faBelID) Then
                Throw New OfficeLineException(25020, FaBeleg.Errors.GetDescriptionSummary)
            Else
                _artikelnummer = FaBeleg.Artikelnummer
                _auspraegungid = FaBeleg.AuspraegungsHandle

                ' The article number is quoted through ToSqlString before it goes into the WHERE
                ' clause.
                Dim where As String = String.Format("Mandant={0} and Artikelnummer={1}", _man.Id, SqlStrings.ToSqlString(FaBeleg.Artikelnummer))
                _dezimalstellenLager = CType(_man.MainDevice.GenericConnection.Lookup.GetString("Dezimalstellenlager", "Khkartikel With (ReadUncommitted)", where), Int16)
            End If
        Catch ex As Exception
            ' Rethrows the original exception unchanged, so callers see the error from the
            ' semaphore, the load or the lookup.
            Throw
        End Try
    End Sub

    Private _faSemaphore As Semaphore
    Public ReadOnly Property FaSemaphore As Semaphore
        Get
            Return _faSemaphore
        End Get
    End Property

    ''' <summary>
    ''' Selecting needs a positive BelID and a successful load. _isSelected is written only after
    ''' LoadFa returns, so a failed load leaves the flag unchanged. Deselecting only clears the
    ''' flag; the lock and the Beleg stay until Dispose.
    ''' </summary>
    Public Sub SetSelected(ByVal value As Boolean, ByVal mitSemaphore As Boolean)
        If value = True Then
            If _faBelID <= 0 Then
                Throw New OfficeLineException("kein Fertigungsauftrag angegeben.")
            End If
            LoadFa(mitSemaphore)
        End If
        _isSelected = value
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only the first call does any cleanup: it releases the lock, drops the Beleg reference and
    ''' clears the errors. The flag is set even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not Me._faSemaphore Is Nothing Then
                    DisposeSemaphore(_faSemaphore)
                    _faSemaphore = Nothing
                End If

                If Not _faBeleg Is Nothing Then
                    _faBeleg = Nothing
                End If

                If Not _errors Is Nothing Then
                    _errors.Clear()
                    _errors = Nothing
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Computes scheduling times for the article of one order. All values are read once in the
''' constructor, so later changes to the Beleg or to the article data are not picked up.
''' </summary>
Public Class ArtikelFaTerminierungsZeiten

#Region "Memeber"

  Private _faBeleg As Fertigungsauftrag.Beleg
  Private _man As Mandant
  Private _pufferzeitVorManProp As Int16
  Private _pufferzeitNachManProp As Int16
  Private _pufferzeitVorArtikel As Int16
  Private _pufferzeitNachArtikel As Int16
  Private _wiederbeschaffungszeit As Int16
  Private _wiederbeschaffungszeitProMenge As Decimal
  ''' <summary>
  ''' Set only when the per-quantity calculation runs. It tells DurationDays that the client buffers
  ''' are already included in _wiederbeschaffungszeit.
  ''' </summary>
  Private _manPropPufferInWiederbeschaffungszeit As Boolean

  Private _collectionKey As Integer

#End Region

#Region "Properties"

    Public ReadOnly Property PufferzeitVorManProp As Int16
        Get
            Return _pufferzeitVorManProp
        End Get
    End Property

    Public ReadOnly Property PufferzeitNachManProp As Int16
        Get
            Return _pufferzeitNachManProp
        End Get
    End Property

  Public ReadOnly Property PufferzeitVorArtikel As Int16
        Get
            Return _pufferzeitVorArtikel
        End Get
    End Property

  Public ReadOnly Property PufferzeitNachArtikel As Int16
        Get
            Return _pufferzeitNachArtikel
        End Get
    End Property

  ''' <summary>
  ''' A positive article value wins; otherwise the client property applies. For example, article 0
  ''' with client 3 gives 3, and article 2 with client 3 gives 2.
  ''' </summary>
  Public ReadOnly Property PufferzeitVorUse As Int16
        Get
            If _pufferzeitVorArtikel > 0 Then
                Return _pufferzeitVorArtikel
            Else
                Return _pufferzeitVorManProp
            End If
        End Get
    End Property

  ''' <summary>
  ''' Same rule as PufferzeitVorUse, applied to the buffer after.
  ''' </summary>
  Public ReadOnly Property PufferzeitNachUse As Int16
        Get
            If _pufferzeitNachArtikel > 0 Then
                Return _pufferzeitNachArtikel
            Else
                Return _pufferzeitNachManProp
            End If
        End Get
    End Property

  Public ReadOnly Property Wiederbeschaffungszeit As Int16
        Get
            Return _wiederbeschaffungszeit
        End Get
    End Property

  Public ReadOnly Property WiederbeschaffungszeitProMenge As Decimal
        Get
            Return _wiederbeschaffungszeitProMenge
        End Get
    End Property

  ''' <summary>
  ''' A key that is not positive falls back to the Beleg handle. While that handle is also 0, the
  ''' fallback is evaluated again on each read.
  ''' </summary>
  Public Property CollectionKey As Integer
        Get
            If Not _collectionKey > 0 Then
                _collectionKey = _faBeleg.BelegHandle
            End If
            Return _collectionKey
        End Get
        Set(value As Integer)
            _collectionKey = value
        End Set
    End Property

  Public ReadOnly Property DurationDays As Integer
        Get
            ' Example: buffer before 2, replenishment 5, buffer after 1 gives 8. In the
            ' per-quantity case, _wiederbeschaffungszeit already contains the client buffers,
            ' so only the article buffers are added on top.
            If _manPropPufferInWiederbeschaffungszeit Then
                Return _pufferzeitVorArtikel + _wiederbeschaffungszeit + _pufferzeitNachArtikel
            End If
            Return PufferzeitVorUse + _wiederbeschaffungszeit + PufferzeitNachUse
        End Get
    End Property

#End Region

#Region "Konstruktor"

  ''' <summary>
  ''' The order of steps matters. Client buffers are read first, then the article times, then the
  ''' variant override if configured, and last the optional per-quantity recalculation, which uses
  ''' the values read before it.
  ''' </summary>
  Public Sub New(man As Mandant, faBeleg As Fertigungsauftrag.Beleg)
        _man = man
        _faBeleg = faBeleg

        '--- Manprops  ---

        'Vorlaufzeit *zusätzlich* (kein Ersatz) zur Standard-Vorlaufzeit (Eigenschaft des Auftrags, die bereits z.B. aus dem Artikel mit übernommen wurde)
        _pufferzeitVorManProp = ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207815))
        'Nachlaufzeit
        _pufferzeitNachManProp = ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207816))
        'Artikel/Variante  (Mandantenparameter Wiederbeschaffungszeiten)
        Dim WiederbeschaffungszeitVerwendung As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.FaTerminierungWiederbeschaffungszeitVerwendung = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207813)), belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.FaTerminierungWiederbeschaffungszeitVerwendung)



        Dim where As New System.Text.StringBuilder
        ' Every article lookup below uses this client-and-article filter.
        where.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id, SqlStrings.ToSqlString(faBeleg.Artikelnummer))

        '--- Artikeldaten lesen ---

      _pufferzeitVorArtikel = _man.MainDevice.GenericConnection.Lookup.GetInt16("USER_PpsTerminierungPufferzeitVor", "ELBELORArtikel WITH (ReadUnCommitted)", where.ToString)
      _pufferzeitNachArtikel = _man.MainDevice.GenericConnection.Lookup.GetInt16("USER_PpsTerminierungPufferzeitNach", "ELBELORArtikel WITH (ReadUnCommitted)", where.ToString)
      ' Article replenishment time. The variant branch below can overwrite it; the per-quantity
      ' value always comes from the article.
      _wiederbeschaffungszeit = _man.MainDevice.GenericConnection.Lookup.GetInt16("USER_PpsWiederbeschaffungszeit", "ELBELORArtikel WITH (ReadUnCommitted)", where.ToString)
      _wiederbeschaffungszeitProMenge = _man.MainDevice.GenericConnection.Lookup.GetDecimal("USER_PpsWiederbeschaffungszeitProMenge", "ELBELORArtikel WITH (ReadUnCommitted)", where.ToString)


        '--- Artikel - Variante - Wiederbeschaffungszeit lesen ---
        If (WiederbeschaffungszeitVerwendung = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.FaTerminierungWiederbeschaffungszeitVerwendung.AusVariante) Then
            ' Only the replenishment time is replaced by the variant's value. Buffers and the
            ' per-quantity base still come from the article row.
            where = New System.Text.StringBuilder
            where.AppendFormat("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", _man.Id, SqlStrings.ToSqlString(faBeleg.Artikelnummer), faBeleg.AuspraegungsHandle)
            _wiederbeschaffungszeit = _man.MainDevice.GenericConnection.Lookup.GetInt16("Wiederbeschaffungszeit", "ELBELORArtikelVarianten WITH (ReadUnCommitted)", where.ToString)
        End If


        '--- Wiederbeschaffungszeit pro Menge? ---

      If _wiederbeschaffungszeitProMenge > 0 Then

        ' When the base quantity equals the order quantity, the time is kept unchanged and the
        ' flag stays False, so DurationDays still adds the chosen buffers normally.
        If _wiederbeschaffungszeitProMenge = faBeleg.Fertigungsmenge Then

          '--- keine Berechnung erforderlich, weil die Zeit bereits dem Wert gleich ist

        Else

          '--- Berechnung der Wiederbeschaffungszeit des Artikels:
          '--- Fertigungsmenge geteilt durch die Wiederbeschaffzeit pro Menge, zuzüglich Pufferzeiten, aufgerundet:

          Dim neueWiederbeschaffungszeit As Decimal = 0

          '--- Man-Prop 250207813 (USER_PpsTerminierungsAnsatzWiederbeschaffungszeit) ---
          '--- absolute Menge oder Summe (F / S)?  F: Formel, S: Summe

          If WiederbeschaffungszeitVerwendung = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.FaTerminierungWiederbeschaffungszeitVerwendung.Summe Then
                ' In Summe mode the base time is kept as is. Client buffers and rounding up still
                ' apply below.
                neueWiederbeschaffungszeit = _wiederbeschaffungszeit           'Man-Prop "ZE pro Menge" wird defakto ausgeschaltet bzw. wirkt nicht mehr, wenn der Wert "Summe" ist.
            Else
                ' Scales the time linearly with the quantity. For example, time 10, base quantity
                ' 4 and order quantity 6 give 10 / 4 * 6 = 15.
                neueWiederbeschaffungszeit = (_wiederbeschaffungszeit / _wiederbeschaffungszeitProMenge) * faBeleg.Fertigungsmenge
            End If

            ' The client buffers are folded in here, which is why DurationDays then adds only the
            ' article buffers. Continuing the example with buffers 1 and 2: 15 + 3 = 18.
            neueWiederbeschaffungszeit = neueWiederbeschaffungszeit + (_pufferzeitVorManProp + _pufferzeitNachManProp)
            _manPropPufferInWiederbeschaffungszeit = True

            ' Any fraction rounds up to the next whole day. For example, 6.67 becomes 7, while 18
            ' stays 18. A result above Int16 range makes Convert.ToInt16 throw an
            ' OverflowException.
            If Fix(neueWiederbeschaffungszeit) <> neueWiederbeschaffungszeit Then
                _wiederbeschaffungszeit = Convert.ToInt16(Fix(neueWiederbeschaffungszeit) + 1)
            Else
                _wiederbeschaffungszeit = Convert.ToInt16(neueWiederbeschaffungszeit)
            End If

        End If

      End If

    End Sub

#End Region

End Class

''' <summary>
''' Scheduling settings stored per Beleg in GarritixProperties under the belnetorTerminierungsConfig
''' resource key.
''' </summary>
Public Class ArtikelFaTerminierungsConfig

    ''' <summary>
    ''' Set to True when client property 250207813 converts to False.
    ''' </summary>
    Public IgnoreTerminierung As Boolean = False
    ' Verschiebung der Fa Sollstart/Endtermine
    Public SollStartShiftDays As Integer = 0
    ''' <summary>
    ''' Filled in InitTerminierungsConfig as the whole-day difference between the Beleg's current
    ''' target dates and the dates stored in ELBELORPpsFaBelege.
    ''' </summary>
    Public SollEndShiftDays As Integer = 0

    ''' <summary>
    ''' The BelegHandle recorded at init time, set only when a stored row was found.
    ''' </summary>
    Public InitialBelegHandle As Integer

    'Checkbox auf dem Formular - aus den Man-Config. Prop. heraus
    Public TermTrotzAG As Boolean

    Public TermMitUnterauftraege As Boolean = False
    Public TermMitOberauftraege As Boolean = False
    Public TermMitParallelauftraege As Boolean = False
    Public TermMitBegonneneAuftraege As Boolean = False


    ''' <summary>
    ''' True when InitTerminierungsConfig found no stored row for the Beleg's handle.
    ''' </summary>
    Public NewBeleg As Boolean

    ''' <summary>
    ''' Applies the given config to one Beleg or, with mitStructure, to the whole order tree. It
    ''' sets IgnoreTerminierung from the client property before distributing.
    ''' </summary>
    Public Shared Sub SetTerminierungsConfig(ByVal man As Mandant, ByVal faBeleg As Fertigungsauftrag.Beleg, ByVal config As ArtikelFaTerminierungsConfig _
                                             , ByVal mitStructure As Boolean)
        ' Only switches scheduling off; a True property does not reset a flag that is already set.
        If CInt(ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250207813))) = 0 Then
            config.IgnoreTerminierung = True
        End If

        'Terminierung wird auf gesamte Struktur ausgeführt. Startpunkt ist Top-Level
        Dim topLevelBeleg As Fertigungsauftrag.Beleg = faBeleg
        ' Climbs the ParentBeleg chain to the root, so structure-wide settings always cover every
        ' order in the tree and not just the branch below faBeleg.
        If mitStructure Then
            Do While topLevelBeleg.ParentBeleg IsNot Nothing
                topLevelBeleg = topLevelBeleg.ParentBeleg
            Loop
        End If
        setTerminierungsConfigInternal(man, topLevelBeleg, config, mitStructure)
    End Sub


    ''' <summary>
    ''' Visits children depth-first before assigning the Beleg itself, so every Beleg below the
    ''' starting one receives the same config argument.
    ''' </summary>
    Private Shared Sub setTerminierungsConfigInternal(ByVal man As Mandant, ByVal faBeleg As Fertigungsauftrag.Beleg, ByVal config As ArtikelFaTerminierungsConfig _
                                         , ByVal mitStructure As Boolean)

        If mitStructure Then
            For Each strBel As Fertigungsauftrag.Beleg In faBeleg.Belege
                setTerminierungsConfigInternal(man, strBel, config, mitStructure)
            Next
        End If

        faBeleg.GarritixProperties.ObjectValues(My.Resources.belnetorTerminierungsConfig) = config
    End Sub


    ''' <summary>
    ''' On first access, creates the config for this Beleg and spreads it through the whole
    ''' structure. It then returns the stored config after laying over any per-Beleg flags, which
    ''' are written straight into the returned object.
    ''' </summary>
    Public Shared Function GetTerminierungsConfig(ByVal man As Mandant, ByVal faBeleg As Fertigungsauftrag.Beleg) As ArtikelFaTerminierungsConfig
        Dim config As ArtikelFaTerminierungsConfig

        ' Init stores the new config before Set reads it back through DirectCast, so this order of
        ' calls is required.
        If Not faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTerminierungsConfig) Then
            InitTerminierungsConfig(man, faBeleg)
            SetTerminierungsConfig(man, faBeleg, DirectCast(faBeleg.GarritixProperties.ObjectValues(My.Resources.belnetorTerminierungsConfig), ArtikelFaTerminierungsConfig), True)
        End If

        config = DirectCast(faBeleg.GarritixProperties.ObjectValues(My.Resources.belnetorTerminierungsConfig), ArtikelFaTerminierungsConfig)

        ' Each flag is copied from its own short parameter only when present; otherwise the stored
        ' value stays. The three checks below follow the same pattern.
        If faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTermMitUnterauftraege) Then
            config.TermMitUnterauftraege = ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.belnetorTermMitUnterauftraege))
        End If

        If faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTermMitOberauftraege) Then
            config.TermMitOberauftraege = ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.belnetorTermMitOberauftraege))
        End If

        If faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTermMitParallelauftraege) Then
            config.TermMitParallelauftraege = ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.belnetorTermMitParallelauftraege))
        End If

        If faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTermMitBegonneneAuftraege) Then
            config.TermMitBegonneneAuftraege = ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.belnetorTermMitBegonneneAuftraege))
        End If

        Return config
    End Function

    ''' <summary>
    ''' Returns early if a config already exists. Otherwise it creates one with client-property
    ''' defaults, stores it, and then compares the Beleg's target dates with the row saved in the
    ''' database.
    ''' </summary>
    Public Shared Sub InitTerminierungsConfig(ByVal man As Mandant, ByVal faBeleg As Fertigungsauftrag.Beleg)

        'Initialisierungsfunktion der Terminierungs-Config.
        'Sofern *kein* Eintrag im GARRITIX.Properties "belnetorTerminierungsConfig" erfolgt ist (sollte die Normalerweise einheitlich über den ausgewählten Status erfolgen):

        If faBeleg.GarritixProperties.ExistParameter(My.Resources.belnetorTerminierungsConfig) Then
            Exit Sub
        End If

        ' Field initializers give all structure flags False and both shifts 0 until set below.
        Dim config As New ArtikelFaTerminierungsConfig

        ' Same rule as in SetTerminierungsConfig, evaluated here for the new config.
        If CInt(ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250207813))) = 0 Then
            config.IgnoreTerminierung = True
        End If

        'Checkbox auf dem Formular - übernahme aus der Config. Prop.
        config.TermTrotzAG = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250207817))

        ' The config is stored before the database read, so it stays attached even if the query
        ' throws.
        faBeleg.GarritixProperties.ObjectValues(My.Resources.belnetorTerminierungsConfig) = config

        ' The Beleg handle becomes the BelId filter; a handle without a stored row lands in the
        ' Else branch.
        Dim sql As String = String.Format("SELECT Sollstarttermin, Sollendtermin FROM ELBELORPpsFaBelege WHERE Mandant = {0} AND BelId = {1}",
            man.Id, faBeleg.BelegHandle)


        Using rd = man.MainDevice.GenericConnection.ExecuteReader(sql)
            ' Shifts are current minus stored, converted with CInt. For example, a stored end date
            ' of the 3rd and a current end date of the 5th give SollEndShiftDays = 2.
            If rd.Read Then
                Dim sDatum = ConversionHelper.ToDateTime(rd("Sollstarttermin"))
                Dim eDatum = ConversionHelper.ToDateTime(rd("Sollendtermin"))
                config.SollEndShiftDays = CInt((faBeleg.SollEndtermin - eDatum).TotalDays)
                config.SollStartShiftDays = CInt((faBeleg.SollStarttermin - sDatum).TotalDays)
                config.InitialBelegHandle = faBeleg.BelegHandle
            Else
                ' The shifts and InitialBelegHandle stay at 0 for a Beleg that is not yet saved.
                config.NewBeleg = True
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Recurses into the child Belege first, then removes the config and the four flag parameters
    ''' from this Beleg. It walks down only, so the parent orders keep theirs.
    ''' </summary>
    Public Shared Sub DeleteConfig(ByVal man As Mandant, ByVal fabeleg As Fertigungsauftrag.Beleg)

        For Each sfa As Fertigungsauftrag.Beleg In fabeleg.Belege
            DeleteConfig(man, sfa)
        Next

        fabeleg.GarritixProperties.RemoveParameter(My.Resources.belnetorTerminierungsConfig)

        fabeleg.GarritixProperties.RemoveParameter(My.Resources.belnetorTermMitUnterauftraege)
        fabeleg.GarritixProperties.RemoveParameter(My.Resources.belnetorTermMitOberauftraege)
        fabeleg.GarritixProperties.RemoveParameter(My.Resources.belnetorTermMitParallelauftraege)
        fabeleg.GarritixProperties.RemoveParameter(My.Resources.belnetorTermMitBegonneneAuftraege)
    End Sub


End Class
