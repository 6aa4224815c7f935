' Exposes batch-management business objects to COM clients through thin facade classes: an
' analysis record, a batch print job, a collection of print jobs and a planned production batch.
' Each facade keeps one private business object and forwards its members to it. At the boundary,
' COM interface arguments are cast with DirectCast to the concrete interop classes and unwrapped
' with their GetRealObject. Business objects handed back are wrapped in newly created facades.
' Because of those casts, arguments must be facades built by this interop layer; another
' implementation of the same COM interface throws InvalidCastException. Nullable numbers and dates
' cross the boundary as wrapper objects holding copies, so a client has to assign a changed
' wrapper back through the setter.
Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

''' <summary>
''' COM facade over the analysis business object. With ClassInterfaceType.None, COM clients see only
''' _dalnoViaAnalyse. Existing clients create and bind the class by this ProgId and Guid, so these
''' must stay unchanged.
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.dalnoViaAnalyse"),
System.Runtime.InteropServices.Guid("833DBA5E-4183-4EE5-BADD-79246B03CC48"),
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._dalnoViaAnalyse))>
Public Class dalnoViaAnalyse
  Implements obdeDor.dalnoViaAnalyse

  Private Const ConvertNullValue As Boolean = False

  ''' <summary>
  ''' The business object that the members of this facade read and write. Only the constructors set
  ''' it, so a facade stays bound to one analysis object for its whole life.
  ''' </summary>
  Private _realObject As RVB.Chargen.dalnoViaAnalyse

#Region "CTor/ Instanzierung"

  Public Sub New()
    MyBase.New()
    ' COM activation needs this public parameterless constructor, so a facade created from COM
    ' gets a fresh business object of its own.
    _realObject = New RVB.Chargen.dalnoViaAnalyse()
  End Sub

  ''' <summary>
  ''' Ctor to instantiate interop object with realObject
  ''' </summary>
  Public Sub New(ByVal realObject As RVB.Chargen.dalnoViaAnalyse)
    MyBase.New()
    ' Binds the facade to an existing business object instead of creating one. Passing Nothing
    ' makes every later member call that touches the object fail with NullReferenceException.
    _realObject = realObject
  End Sub

  ''' <summary>
  ''' Interne Methode zum liefern der eigentlich gekapselten Instanz für die interne Kommunikation der Fassade
  ''' </summary>
  Public Function GetRealObject() As RVB.Chargen.dalnoViaAnalyse
    ' Other facades call this to unwrap an argument, as CopyValues does with its source; it
    ' returns the field as it is.
    Return _realObject
  End Function

#End Region

#Region "Funktionen"

  Public Function bDelete(ByVal lAnalysenID As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor._dalnoViaAnalyse.bDelete
    ' oErrors must be the Renlarex interop ErrorCollection. Any other implementation fails the
    ' DirectCast, and Nothing fails at GetRealObject. The Boolean result comes straight from the
    ' business object, and error details go into the wrapped collection.
    Return _realObject.Delete(lAnalysenID, DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject())
  End Function

  Public Function bInitialize(ByVal oMan As OLSysIInterop90.Mandant) As Boolean Implements obdeDor._dalnoViaAnalyse.bInitialize
    ' The client object must be the Renlarex interop Mandant, which is cast and unwrapped like the
    ' error collection in bDelete; the Boolean result is the business object's own.
    Return _realObject.Initialize(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
  End Function

  Public Function bLoad(ByVal lAnalysenID As Integer, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor._dalnoViaAnalyse.bLoad
    ' The ID is passed on unchanged, and the same cast and unwrap rule for the error collection
    ' applies as in bDelete.
    Return _realObject.Load(lAnalysenID, DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject())
  End Function

  Public Function bSave(ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor._dalnoViaAnalyse.bSave
    ' No ID is passed, so what gets saved is whatever state earlier property sets or loads left in
    ' the wrapped object.
    Return _realObject.Save(DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject())
  End Function

  Public Sub Clear() Implements obdeDor._dalnoViaAnalyse.Clear
    ' Clear goes to the business object only; the facade keeps the same wrapped instance
    ' afterwards.
    _realObject.Clear()
  End Sub

  Public Sub CopyValues(ByVal oSource As obdeDor.dalnoViaAnalyse, ByVal bOnlyInfos As Boolean) Implements obdeDor._dalnoViaAnalyse.CopyValues
    ' oSource must be a facade of this very class, because its business object is unwrapped with
    ' DirectCast; bOnlyInfos is handed on unchanged.
    _realObject.CopyValues(DirectCast(oSource, dalnoViaAnalyse).GetRealObject(), bOnlyInfos)
  End Sub

  Public Sub RecalcBewertung() Implements obdeDor._dalnoViaAnalyse.RecalcBewertung
    ' The recalculation happens in the business object. Read oNcBewertung afterwards to get a
    ' wrapper with the new value, because wrappers read earlier hold copies.
    _realObject.RecalcBewertung()
  End Sub

  Public Sub RefreshMerkmalSollwerte(ByVal lMerkmalID As Integer) Implements obdeDor._dalnoViaAnalyse.RefreshMerkmalSollwerte
    ' The argument is passed on as given; this call neither reads nor sets the lMerkmalID property
    ' of the facade.
    _realObject.RefreshMerkmalSollwerte(lMerkmalID)
  End Sub

  Public Sub Dispose() Implements obdeDor._dalnoViaAnalyse.Dispose
    ' The facade holds no resources of its own and keeps its reference after this call, so any
    ' member used later still reaches the disposed business object.
    _realObject.Dispose()
  End Sub

#End Region

#Region "Eigenschaften"

  Public ReadOnly Property lAnalysenID() As Integer Implements obdeDor._dalnoViaAnalyse.lAnalysenID
    Get
      ' Read-only for COM: a client cannot assign the ID through this facade.
      Return _realObject.AnalysenID
    End Get
  End Property

  Public Property lMerkmalGruppe() As Integer Implements obdeDor._dalnoViaAnalyse.lMerkmalGruppe
    Get
      Return _realObject.MerkmalGruppe
    End Get
    Set(ByVal value As Integer)
      ' Integer properties such as MerkmalGruppe, MerkmalID, AuspraegungID and WiederholungsID go
      ' through without any conversion, unlike the string setters.
      _realObject.MerkmalGruppe = value
    End Set
  End Property

  Public Property lMerkmalID() As Integer Implements obdeDor._dalnoViaAnalyse.lMerkmalID
    Get
      Return _realObject.MerkmalID
    End Get
    Set(ByVal value As Integer)
      _realObject.MerkmalID = value
    End Set
  End Property

  Public ReadOnly Property oAnalysenMerkmal() As obdeDor.abaAnalysenMerkmal Implements obdeDor._dalnoViaAnalyse.oAnalysenMerkmal
    Get
      ' A new facade is built on every read, so two reads give two distinct COM objects around the
      ' business object's current abaAnalysenMerkmal. Compare their contents, not the references.
      Return New abaAnalysenMerkmal(_realObject.abaAnalysenMerkmal)
    End Get
  End Property

  Public Property sAnalysenReferenz() As String Implements obdeDor._dalnoViaAnalyse.sAnalysenReferenz
    Get
      Return _realObject.AnalysenReferenz
    End Get
    Set(ByVal value As String)
      ' Every plain string setter here calls COMInteropHelper.HandleString on the value first and
      ' then stores it. The four Text setters further down skip that call when the value is
      ' Nothing.
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.AnalysenReferenz = value
    End Set
  End Property

  Public Property sAnalysenReferenzBezeichnung() As String Implements obdeDor._dalnoViaAnalyse.sAnalysenReferenzBezeichnung
    Get
      Return _realObject.AnalysenReferenzBezeichnung
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.AnalysenReferenzBezeichnung = value
    End Set
  End Property

  Public Property sArtikelnummer() As String Implements obdeDor._dalnoViaAnalyse.sArtikelnummer
    Get
      Return _realObject.Artikelnummer
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.Artikelnummer = value
    End Set
  End Property

  Public Property lAuspraegungId() As Integer Implements obdeDor._dalnoViaAnalyse.lAuspraegungId
    Get
      Return _realObject.AuspraegungID
    End Get
    Set(ByVal value As Integer)
      _realObject.AuspraegungID = value
    End Set
  End Property

  Public Property sBearbeiter() As String Implements obdeDor._dalnoViaAnalyse.sBearbeiter
    Get
      Return _realObject.Bearbeiter
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.Bearbeiter = value
    End Set
  End Property

  Public Property sBemerkungen() As String Implements obdeDor._dalnoViaAnalyse.sBemerkungen
    Get
      Return _realObject.Bemerkungen
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.Bemerkungen = value
    End Set
  End Property

  Public Property sBezeichnung() As String Implements obdeDor._dalnoViaAnalyse.sBezeichnung
    Get
      Return _realObject.Bezeichnung
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.Bezeichnung = value
    End Set
  End Property

  Public Property sCharge() As String Implements obdeDor._dalnoViaAnalyse.sCharge
    Get
      Return _realObject.Charge
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.Charge = value
    End Set
  End Property

  Public Property dtDatum() As Date Implements obdeDor._dalnoViaAnalyse.dtDatum
    Get
      Return _realObject.Datum
    End Get
    Set(ByVal value As Date)
      ' Datum is a plain Date, so COM cannot store an empty value here, unlike the oNdt properties
      ' below, whose wrapper can carry an empty value.
      _realObject.Datum = value
    End Set
  End Property

  Public Property sProbenPalette() As String Implements obdeDor._dalnoViaAnalyse.sProbenPalette
    Get
      Return _realObject.ProbenPalette
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.ProbenPalette = value
    End Set
  End Property

  Public Property sProbenQuelle() As String Implements obdeDor._dalnoViaAnalyse.sProbenQuelle
    Get
      Return _realObject.ProbenQuelle
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.ProbenQuelle = value
    End Set
  End Property

  Public Property dtStatusDatum() As Date Implements obdeDor._dalnoViaAnalyse.dtStatusDatum
    Get
      Return _realObject.StatusDatum
    End Get
    Set(ByVal value As Date)
      _realObject.StatusDatum = value
    End Set
  End Property

  Public Property sStatusBearbeiter() As String Implements obdeDor._dalnoViaAnalyse.sStatusBearbeiter
    Get
      Return _realObject.StatusBearbeiter
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.StatusBearbeiter = value
    End Set
  End Property

  Public Property lWiederholungsID() As Integer Implements obdeDor._dalnoViaAnalyse.lWiederholungsID
    Get
      Return _realObject.WiederholungsID
    End Get
    Set(ByVal value As Integer)
      _realObject.WiederholungsID = value
    End Set
  End Property

  Public Property sWiederholungsTyp() As String Implements obdeDor._dalnoViaAnalyse.sWiederholungsTyp
    Get
      Return _realObject.WiederholungsTyp
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.WiederholungsTyp = value
    End Set
  End Property

  Public Property bDirty() As Boolean Implements obdeDor._dalnoViaAnalyse.bDirty
    Get
      Return _realObject.Dirty
    End Get
    Set(ByVal value As Boolean)
      ' Writable from COM, so a client can set the business object's Dirty flag directly;
      ' abaSollCharge only lets COM read its flag.
      _realObject.Dirty = value
    End Set
  End Property

  Public Property sIstwertText() As String Implements obdeDor._dalnoViaAnalyse.sIstwertText
    Get
      Return _realObject.IstwertText
    End Get
    Set(ByVal value As String)
      ' Nothing is stored as it is, without calling HandleString, so a COM client can clear this
      ' text; any other string goes through HandleString first.
      If value Is Nothing Then
        _realObject.IstwertText = Nothing
      Else
        Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
        _realObject.IstwertText = value
      End If
    End Set
  End Property

  Public Property sSollwertText() As String Implements obdeDor._dalnoViaAnalyse.sSollwertText
    Get
      Return _realObject.SollwertText
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        _realObject.SollwertText = Nothing
      Else
        Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
        _realObject.SollwertText = value
      End If
    End Set
  End Property

  Public Property sToleranzAbsolutMaxText() As String Implements obdeDor._dalnoViaAnalyse.sToleranzAbsolutMaxText
    Get
      Return _realObject.ToleranzAbsolutMaxText
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        _realObject.ToleranzAbsolutMaxText = Nothing
      Else
        Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
        _realObject.ToleranzAbsolutMaxText = value
      End If
    End Set
  End Property

  Public Property sToleranzAbsolutMinText() As String Implements obdeDor._dalnoViaAnalyse.sToleranzAbsolutMinText
    Get
      Return _realObject.ToleranzAbsolutMinText
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        _realObject.ToleranzAbsolutMinText = Nothing
      Else
        Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
        _realObject.ToleranzAbsolutMinText = value
      End If
    End Set
  End Property

  Public Property sIstwertOperator() As String Implements obdeDor._dalnoViaAnalyse.sIstwertOperator
    Get
      Return _realObject.IstwertOperator
    End Get
    Set(ByVal value As String)
      Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
      _realObject.IstwertOperator = value
    End Set
  End Property

  Public Property oNcIstwertNum() As draroRel.abaNullableCur Implements obdeDor._dalnoViaAnalyse.oNcIstwertNum
    Get
      ' The wrapper is built from a copy of the Decimal? value, so changing the returned wrapper
      ' does not change the analysis. The client has to assign the wrapper back through this
      ' property's setter.
      Dim oWert As New RVB.Basic.Interop.abaNullableCur(_realObject.IstwertNum)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableCur)
      ' Any exception while unwrapping or assigning is passed on, so a failed write gives the COM
      ' caller the error and skips the assignment. Passing Nothing fails at bHasValue and leaves
      ' the stored value as it was, so to clear the value pass a wrapper whose bHasValue is False.
      ' Every nullable setter in this class follows the same pattern.
      Try
        ' Only RVB.Basic.Interop.abaNullableCur is accepted; any other implementation of the COM
        ' interface fails this cast.
        Dim oWert As RVB.Basic.Interop.abaNullableCur = DirectCast(value, RVB.Basic.Interop.abaNullableCur)
        If oWert.bHasValue Then
          ' With a value, a new Decimal? is built from the inner value, so a wrapper holding 12.5
          ' stores 12.5. Without a value, the wrapper's inner Decimal? is assigned as it is.
          _realObject.IstwertNum = New Nullable(Of Decimal)(DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject().Value)
        Else
          _realObject.IstwertNum = DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNcSollwertNum() As draroRel.abaNullableCur Implements obdeDor._dalnoViaAnalyse.oNcSollwertNum
    Get
      ' Same copy-and-write-back rule as oNcIstwertNum, here for SollwertNum.
      Dim oWert As New RVB.Basic.Interop.abaNullableCur(_realObject.SollwertNum)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableCur)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableCur = DirectCast(value, RVB.Basic.Interop.abaNullableCur)
        If oWert.bHasValue Then
          _realObject.SollwertNum = New Nullable(Of Decimal)(DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject().Value)
        Else
          _realObject.SollwertNum = DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNdtIstwertDate() As draroRel.abaNullableDate Implements obdeDor._dalnoViaAnalyse.oNdtIstwertDate
    Get
      ' Dates use the abaNullableDate wrapper under the same rules; each get returns a new wrapper
      ' holding a copy of IstwertDate.
      Dim oWert As New RVB.Basic.Interop.abaNullableDate(_realObject.IstwertDate)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableDate)
      Try
        ' Only RVB.Basic.Interop.abaNullableDate is accepted here, just as the Cur setters accept
        ' only their own concrete wrapper.
        Dim oWert As RVB.Basic.Interop.abaNullableDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate)
        If oWert.bHasValue Then
          _realObject.IstwertDate = New Nullable(Of Date)(DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject().Value)
        Else
          _realObject.IstwertDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  ''' <summary>
  ''' A separate method for the COM let form of assigning oNvIstwertNum. It runs the same code as
  ''' that property's setter, so both ways of assigning from COM end up in IstwertNum.
  ''' </summary>
  Public Sub let_oNvIstwertNum(ByVal Param As draroRel.abaNullableVar) Implements obdeDor._dalnoViaAnalyse.let_oNvIstwertNum
    Try
      Dim oWert As RVB.Basic.Interop.abaNullableVar = DirectCast(Param, RVB.Basic.Interop.abaNullableVar)
      If oWert.bHasValue Then
        ' DirectCast does no numeric conversion, so the wrapped value must already be a Decimal or
        ' empty. A wrapper holding Integer 5 or Double 5.0 throws InvalidCastException, while
        ' Decimal 5 is stored as 5.
        _realObject.IstwertNum = DirectCast(DirectCast(Param, RVB.Basic.Interop.abaNullableVar).GetRealObject(), Decimal?)
      Else
        _realObject.IstwertNum = DirectCast(DirectCast(Param, RVB.Basic.Interop.abaNullableVar).GetRealObject(), Decimal?)
      End If
    Catch ex As Exception
      Debug.Assert(True, ex.Message)
      Throw
    End Try
  End Sub

  Public Property oNvIstwertNum() As draroRel.abaNullableVar Implements obdeDor._dalnoViaAnalyse.oNvIstwertNum
    Get
      ' oNvIstwertNum and oNcIstwertNum both read and write IstwertNum, so a value assigned
      ' through one shows up in the next read of the other.
      Dim oWert As New RVB.Basic.Interop.abaNullableVar(_realObject.IstwertNum)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableVar)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableVar = DirectCast(value, RVB.Basic.Interop.abaNullableVar)
        If oWert.bHasValue Then
          ' Same cast rule as let_oNvIstwertNum: only a Decimal or an empty value gets through.
          _realObject.IstwertNum = DirectCast(DirectCast(value, RVB.Basic.Interop.abaNullableVar).GetRealObject(), Decimal?)
        Else
          _realObject.IstwertNum = DirectCast(DirectCast(value, RVB.Basic.Interop.abaNullableVar).GetRealObject(), Decimal?)
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNcToleranzAbsolutMaxNum() As draroRel.abaNullableCur Implements obdeDor._dalnoViaAnalyse.oNcToleranzAbsolutMaxNum
    Get
      ' The tolerance bounds follow the same pattern. Minimum and maximum are stored
      ' independently, and the facade does not compare them with each other.
      Dim oWert As New RVB.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMaxNum)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableCur)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableCur = DirectCast(value, RVB.Basic.Interop.abaNullableCur)
        If oWert.bHasValue Then
          _realObject.ToleranzAbsolutMaxNum = New Nullable(Of Decimal)(DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject().Value)
        Else
          _realObject.ToleranzAbsolutMaxNum = DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNcToleranzAbsolutMinNum() As draroRel.abaNullableCur Implements obdeDor._dalnoViaAnalyse.oNcToleranzAbsolutMinNum
    Get
      Dim oWert As New RVB.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMinNum)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableCur)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableCur = DirectCast(value, RVB.Basic.Interop.abaNullableCur)
        If oWert.bHasValue Then
          _realObject.ToleranzAbsolutMinNum = New Nullable(Of Decimal)(DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject().Value)
        Else
          _realObject.ToleranzAbsolutMinNum = DirectCast(value, RVB.Basic.Interop.abaNullableCur).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNdtSollwertDate() As draroRel.abaNullableDate Implements obdeDor._dalnoViaAnalyse.oNdtSollwertDate
    Get
      Dim oWert As New RVB.Basic.Interop.abaNullableDate(_realObject.SollwertDate)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableDate)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate)
        If oWert.bHasValue Then
          _realObject.SollwertDate = New Nullable(Of Date)(DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject().Value)
        Else
          _realObject.SollwertDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNdtToleranzAbsolutMaxDate() As draroRel.abaNullableDate Implements obdeDor._dalnoViaAnalyse.oNdtToleranzAbsolutMaxDate
    Get
      ' Each date bound gets its own copy wrapper on read and the same has-value split on write as
      ' IstwertDate.
      Dim oWert As New RVB.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMaxDate)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableDate)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate)
        If oWert.bHasValue Then
          _realObject.ToleranzAbsolutMaxDate = New Nullable(Of Date)(DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject().Value)
        Else
          _realObject.ToleranzAbsolutMaxDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public Property oNdtToleranzAbsolutMinDate() As draroRel.abaNullableDate Implements obdeDor._dalnoViaAnalyse.oNdtToleranzAbsolutMinDate
    Get
      Dim oWert As New RVB.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMinDate)
      Return oWert
    End Get
    Set(ByVal value As draroRel.abaNullableDate)
      Try
        Dim oWert As RVB.Basic.Interop.abaNullableDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate)
        If oWert.bHasValue Then
          _realObject.ToleranzAbsolutMinDate = New Nullable(Of Date)(DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject().Value)
        Else
          _realObject.ToleranzAbsolutMinDate = DirectCast(value, RVB.Basic.Interop.abaNullableDate).GetRealObject()
        End If
      Catch ex As Exception
        Debug.Assert(True, ex.Message)
        Throw
      End Try
    End Set
  End Property

  Public ReadOnly Property oNcBewertung() As draroRel.abaNullableCur Implements obdeDor._dalnoViaAnalyse.oNcBewertung
    Get
      ' Read-only for COM. Each read wraps a copy of the current Bewertung, so a wrapper taken
      ' before RecalcBewertung keeps the old value.
      Dim oWert As New RVB.Basic.Interop.abaNullableCur(_realObject.Bewertung)
      Return oWert
    End Get
  End Property

  Public ReadOnly Property oNvIstAusserToleranz() As draroRel.abaNullableVar Implements obdeDor._dalnoViaAnalyse.oNvIstAusserToleranz
    Get
      ' Read-only for COM and exposed through the Variant wrapper rather than a typed one.
      Dim oWert As New RVB.Basic.Interop.abaNullableVar(_realObject.IstAusserToleranz)
      Return oWert
    End Get
  End Property

#End Region

End Class

''' <summary>
''' Print job facade for one batch: COM can read its settings, and bIstGedruckt is the only value it
''' can change.
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.abaChargeDruck"),
System.Runtime.InteropServices.Guid("2E1914C4-9FB9-4625-9766-B843BD1016A7"),
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaChargeDruck))>
Public Class abaChargeDruck
  Implements obdeDor.abaChargeDruck

  ''' <summary>
  ''' Only the constructors set this; the properties and ToString read from or write to this print
  ''' job.
  ''' </summary>
  Private _realObject As ChargeDruck

#Region "CTor/ Instanzierung"

  Public Sub New()
    MyBase.New()
    ' COM activation creates a new ChargeDruck. Since only bIstGedruckt is writable here, COM
    ' alone can change no other setting of such a facade.
    _realObject = New ChargeDruck()
  End Sub

  '''<summary>
  ''' Ctor to instantiate interop object with realObject
  '''</summary>
  Public Sub New(ByVal realObject As ChargeDruck)
    MyBase.New()
    ' Used by abaChargeDruckCollection.oItemByKey to wrap stored print jobs for COM.
    _realObject = realObject
  End Sub

  ''' <summary>
  ''' Interne Methode zum liefern der eigentlich gekapselten Instanz für die interne
  ''' Kommunikation der Fassade
  ''' </summary>
  Public Function GetRealObject() As ChargeDruck
    ' Used by the collection's Add and AddWithKey to store the print job itself rather than this
    ' facade.
    Return Me._realObject
  End Function

#End Region

#Region "Properties lesen"

  Public ReadOnly Property sArtikelnummer() As String Implements obdeDor._abaChargeDruck.sArtikelnummer
    Get
      Return _realObject.Artikelnummer
    End Get
  End Property

  Public ReadOnly Property lAuspraegungId() As Integer Implements obdeDor._abaChargeDruck.lAuspraegungId
    Get
      Return _realObject.AuspraegungID
    End Get
  End Property

  Public ReadOnly Property sCharge() As String Implements obdeDor._abaChargeDruck.sCharge
    Get
      Return _realObject.Charge
    End Get
  End Property

  Public ReadOnly Property bDruckMitVorschau() As Boolean Implements obdeDor._abaChargeDruck.bDruckMitVorschau
    Get
      Return _realObject.DruckMitVorschau
    End Get
  End Property

  Public ReadOnly Property lDruckJobID() As Integer Implements obdeDor._abaChargeDruck.lDruckJobID
    Get
      Return _realObject.DruckJobID
    End Get
  End Property

  Public ReadOnly Property nAnzahlEtiketten() As Short Implements obdeDor._abaChargeDruck.nAnzahlEtiketten
    Get
      ' Short in .NET, which COM sees as a 16-bit integer, so the value is limited to 32767.
      Return _realObject.AnzahlEtiketten
    End Get
  End Property

  Public ReadOnly Property sBericht() As String Implements obdeDor._abaChargeDruck.sBericht
    Get
      Return _realObject.Bericht
    End Get
  End Property

  Public ReadOnly Property sDrucker() As String Implements obdeDor._abaChargeDruck.sDrucker
    Get
      Return _realObject.Drucker
    End Get
  End Property

  Public Shadows Function ToString() As String Implements obdeDor._abaChargeDruck.ToString
    ' Shadows hides Object.ToString instead of overriding it. This text reaches COM clients and
    ' callers typed as abaChargeDruck, while a call through an Object reference still runs
    ' Object.ToString.
    Return _realObject.ToString()
  End Function

#End Region

#Region "Properties schreiben"

  Public Property bIstGedruckt() As Boolean Implements obdeDor._abaChargeDruck.bIstGedruckt
    Get
      Return _realObject.IstGedruckt
    End Get
    Set(ByVal value As Boolean)
      ' Goes straight to IstGedruckt without any check in the facade.
      _realObject.IstGedruckt = value
    End Set
  End Property

#End Region

End Class

''' <summary>
'''  Kollektion von Chargendrucken
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.abaChargeDruckCol"),
System.Runtime.InteropServices.Guid("7B617230-8399-4A6F-A208-2359C15A3BB3"),
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaChargeDruckCol))>
Public Class abaChargeDruckCollection
  Inherits Renlarex.OfficeLine.Interop90.VBCollectionBase(Of abaChargeDruck, ChargeDruck)

  Implements obdeDor.abaChargeDruckCol
  Implements System.Collections.IEnumerable

  ''' <summary>
  ''' The real collection that Count, Add, Remove and the key lookups work on; the overrides at the
  ''' end give the base class access to it.
  ''' </summary>
  Private _realObject As ChargeDruckCollection

#Region "CTor / Instanzierung"

  ''' <summary>
  ''' Instanziiert eine neue Instanz mit einer neuen Expertenkollektion
  ''' </summary>
  Public Sub New()

    MyBase.New()

    ' Starts with a new, empty ChargeDruckCollection owned by this facade.
    _realObject = New ChargeDruckCollection()

  End Sub

  ''' <summary>
  ''' Instanziiert das Interopobjekt mit einer Expertenkollektion
  ''' </summary>
  Public Sub New(ByVal realObject As ChargeDruckCollection)

    MyBase.New()

    ' Wraps an existing collection, so adds and removes through COM change that same collection.
    _realObject = realObject

  End Sub

#End Region

#Region "IEnumerable"

  Public Function GetEnumerator1() As System.Collections.IEnumerator _
                    Implements obdeDor._abaChargeDruckCol.GetEnumerator
    ' COM's GetEnumerator maps here. The name GetEnumerator1 avoids a clash with the public
    ' GetEnumerator below, and all three enumerator members end in the base class's GetEnumerator.
    Return MyBase.GetEnumerator()
  End Function


  ' Wichtig, IEnumerable.GetEnumerator wirf Fehler bei neuer .NET Kollektion wenn nicht überschrieben
  Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator _
      Implements System.Collections.IEnumerable.GetEnumerator
    Return Me.GetEnumerator1()
  End Function

  Public Overloads Function GetEnumerator() As System.Collections.IEnumerator
    ' Shadows the base method for callers typed as this class, yet returns the same base
    ' enumerator through GetEnumerator1.
    Return GetEnumerator1()
  End Function

#End Region

#Region "Eigenschaften"

  Public Overloads ReadOnly Property Item(ByVal index As Integer) As obdeDor.abaChargeDruck _
    Implements obdeDor._abaChargeDruckCol.Item
    Get
      ' The Integer index is converted to Object, so the call binds to the base class's Item that
      ' takes Object, and that Item produces the element COM receives.
      Return MyBase.Item(CType(index, Object))
    End Get
  End Property

#End Region

#Region "Properties lesen"

  ''' <summary>
  ''' Interne Methode zum liefern der eigentlich gekapselten Kollektion
  ''' </summary>
  Public Function GetRealObject() As ChargeDruckCollection
    Return _realObject
  End Function

#End Region

#Region "Funktionen"

#Region "Elementzugriff"

  Public Sub Add(ByVal item As obdeDor.abaChargeDruck) Implements obdeDor._abaChargeDruckCol.Add
    ' The item must be this assembly's abaChargeDruck facade. Only its ChargeDruck is stored, so
    ' the facade passed in is not kept, and oItemByKey later returns a new one.
    _realObject.Add(DirectCast(item, abaChargeDruck).GetRealObject())
  End Sub

  Public Sub AddWithKey(ByVal item As obdeDor.abaChargeDruck, ByVal key As String) Implements obdeDor._abaChargeDruckCol.AddWithKey
    ' The key is written onto the print job itself before the add, so the job carries this key
    ' even if the following Add call throws.
    DirectCast(item, abaChargeDruck).GetRealObject().CollectionKey = key
    _realObject.Add(DirectCast(item, abaChargeDruck).GetRealObject())
  End Sub

  '''<summary>
  ''' <p>Liefert die Anzahl der Elemente in der Kollektion</p>
  '''</summary>
  Public ReadOnly Property Count() As Integer Implements obdeDor._abaChargeDruckCol.Count
    Get
      ' Counted on the real collection, so it includes elements that .NET code added to the same
      ' collection.
      Return _realObject.Count
    End Get
  End Property

  '''<summary>
  ''' <p>Liefert in der Kollektion ein Element, das anhand seines Key benannt wird</p>
  '''</summary>
  Public Function oItemByKey(ByVal key As String) As obdeDor.abaChargeDruck Implements obdeDor._abaChargeDruckCol.oItemByKey
    ' Looks the job up through the real collection's String indexer and wraps it in a new facade,
    ' so two lookups of the same key give two distinct COM objects.
    Return New abaChargeDruck(_realObject(key))
  End Function

  Public Sub Remove(ByVal index As Integer) Implements obdeDor._abaChargeDruckCol.Remove
    ' The index goes straight to RemoveAt without conversion, so the real collection's index base
    ' and range checks apply.
    _realObject.RemoveAt(index)
  End Sub

  Public Function bExists(ByVal sKey As String) As Object Implements obdeDor._abaChargeDruckCol.bExists
    ' The declared result is Object, so COM receives the result of Contains boxed in a Variant
    ' rather than as a typed Boolean.
    Return _realObject.Contains(sKey)
  End Function

  Public Function ContinuousPrintingPossible() As Boolean Implements obdeDor._abaChargeDruckCol.ContinuousPrintingPossible
    ' The decision is left entirely to the real collection; the facade adds nothing.
    Return _realObject.ContinuousPrintingPossible()
  End Function

#End Region

#Region "Basisklasse"

  Protected Overrides ReadOnly Property GetRealEnumerator() As System.Collections.IEnumerator
    Get
      ' Hands the base class the real collection's own enumerator.
      Return _realObject.GetEnumerator()
    End Get
  End Property

  Protected Overrides ReadOnly Property GetRealItem(ByVal index As String) As ChargeDruck
    Get
      ' The index arrives as text. CInt turns "2" into 2 and rounds halves to even, so "2.5" gives
      ' 2 and "3.5" gives 4. Text that is not a number throws InvalidCastException.
      Renlarex.Core.Tools.COMInteropHelper.HandleString(index)
      Return _realObject(CInt(index))
    End Get
  End Property

  Protected Overrides ReadOnly Property GetRealList() As IList(Of ChargeDruck)
    Get
      If _realObject Is Nothing Then _realObject = Nothing
      ' Exposes the real collection to the base class as IList(Of ChargeDruck).
      Return _realObject
    End Get
  End Property

#End Region

#End Region

End Class

''' <summary>
''' Container für geplante Chargen einer Fertigung
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.abaSollCharge"),
    System.Runtime.InteropServices.Guid("BCA2507C-5091-4693-A24D-44F9C4013005"),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
    System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaSollCharge))> _
Public Class abaSollCharge
  Implements obdeDor.abaSollCharge

#Region "CTor/ Instanzierung"

  ''' <summary>
  ''' Instanziiert eine neue Instanz und legt eine neue Expertenklasse an
  ''' </summary>
  Public Sub New()
    MyBase.New()
    ' COM activation starts with a default-constructed business object; Initialize later swaps it
    ' for one built from its arguments.
    _realObject = New RVB.Chargen.abaSollCharge()
  End Sub

  ''' <summary>
  ''' Instanziiert eine Interopklasse für eine vorhandene Expertenklasse
  ''' </summary>
  ''' <param name="realObject">Expertenklasse</param>
  Public Sub New(ByVal realObject As RVB.Chargen.abaSollCharge)
    MyBase.New()
    ' Wraps an existing planned batch as given. If it is Nothing, every later member except
    ' Initialize and GetRealObject fails with NullReferenceException.
    _realObject = realObject
  End Sub

  ''' <summary>
  ''' Interne Methode zum liefern der eigentlich gekapselten Instanz für die interne
  ''' Kommunikation der Fassade
  ''' </summary>
  Public Function GetRealObject() As RVB.Chargen.abaSollCharge
    Return _realObject
  End Function

#End Region

#Region "Eigenschaften"

  'Variablen und Eigenschaften

  Private _realObject As RVB.Chargen.abaSollCharge

  ''' <summary>
  ''' Read-only for COM, unlike bDirty in dalnoViaAnalyse.
  ''' </summary>
  Public ReadOnly Property Dirty() As Boolean Implements obdeDor._abaSollCharge.Dirty
    Get
      Return _realObject.Dirty
    End Get
  End Property

  Public Property Charge() As String Implements obdeDor._abaSollCharge.Charge
    Get
      Return _realObject.Charge
    End Get
    Set(ByVal value As String)
      ' Unlike the string setters in dalnoViaAnalyse, this one passes the value on without
      ' HandleString.
      _realObject.Charge = value
    End Set
  End Property

  Public ReadOnly Property FaBelegPosition() As OLPpsIFa90.FaBelegPosition Implements obdeDor._abaSollCharge.FaBelegPosition
    Get
      ' A new production order position facade is built on every read, so two reads never return
      ' the same COM object.
      Return New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBelegPosition(_realObject.FaBelegPosition)
    End Get
  End Property

  ''' <summary>
  ''' Replaces the wrapped object as a whole with one built from the client and the production order
  ''' position. Values set earlier through Charge or Menge are lost, and any reference obtained
  ''' earlier from GetRealObject still points to the old object. If either argument is Nothing or
  ''' not the Renlarex interop implementation, the cast or GetRealObject throws before the assignment,
  ''' so the previous object stays in place.
  ''' </summary>
  Public Sub Initialize(ByVal man As OLSysIInterop90.Mandant, ByVal faPos As OLPpsIFa90.FaBelegPosition) Implements obdeDor._abaSollCharge.Initialize
    _realObject = New RVB.Chargen.abaSollCharge(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(),
                                                DirectCast(faPos, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBelegPosition).GetRealObject())
  End Sub

  Public Property Menge() As Decimal Implements obdeDor._abaSollCharge.Menge
    Get
      Return _realObject.Menge
    End Get
    Set(ByVal value As Decimal)
      ' Passed through unchanged in both directions, with no range or unit check in the facade;
      ' Mengeneinheit stays read-only for COM.
      _realObject.Menge = value
    End Set
  End Property

  Public ReadOnly Property FreigabeStatus() As draroRel.abaFREIGABE_STATUS Implements obdeDor._abaSollCharge.FreigabeStatus
    Get
      ' The business object's status is returned as the COM enum type draroRel.abaFREIGABE_STATUS.
      Return _realObject.FreigabeStatus
    End Get
  End Property

  Public ReadOnly Property FreigabeStatusFarbe() As Integer Implements obdeDor._abaSollCharge.FreigabeStatusFarbe
    Get
      Return _realObject.FreigabeStatusFarbe
    End Get
  End Property

  Public ReadOnly Property FreigabeStatusText() As String Implements obdeDor._abaSollCharge.FreigabeStatusText
    Get
      Return _realObject.FreigabeStatusText
    End Get
  End Property

  Public ReadOnly Property Mengeneinheit() As String Implements obdeDor._abaSollCharge.Mengeneinheit
    Get
      Return _realObject.Mengeneinheit
    End Get
  End Property

  Public ReadOnly Property Verfallsdatum() As Date Implements obdeDor._abaSollCharge.Verfallsdatum
    Get
      ' A plain Date, so COM always gets a date value here; there is no nullable wrapper as there
      ' is in dalnoViaAnalyse.
      Return _realObject.Verfallsdatum
    End Get
  End Property

  Public ReadOnly Property PosType() As Integer Implements obdeDor._abaSollCharge.PosType
    Get
      Return _realObject.PosType
    End Get
  End Property

#End Region

End Class

End Namespace
