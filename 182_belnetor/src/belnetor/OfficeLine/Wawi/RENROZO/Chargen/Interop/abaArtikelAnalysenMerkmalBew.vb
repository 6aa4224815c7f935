' Gives COM clients access to an inner abaArtikelAnalysenMerkmalBewertung object, passing each
' member through to the instance in _realObject. Records are addressed by a single lID passed to
' bLoad and bDelete, while the article number and the two ids are plain properties. Error
' collections and Mandant objects are unwrapped to their inner objects, strings pass through
' COMInteropHelper.HandleString, and nullable values travel in Basic.Interop wrappers.
' oArtAnalysenMerkmal hands out the related inner object through the abaArtikelAnalysenMerkmal
' wrapper, so both wrappers act on shared inner state.
Option Explicit On
Option Strict On


Imports Renlarex.Core.Tools

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
   '''<summary>
   '''Schnittstelle für abaArtAnalysenMerkmalBew
   '''</summary>
	 <Global.System.Runtime.InteropServices.ProgId("obdeDor.abaArtAnalysenMerkmalBew")>  _
	 <Global.System.Runtime.InteropServices.Guid("153adab8-dc37-45c5-bf7e-81242d478111")>  _
	 <Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.None)>  _
	 <Global.System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaArtAnalysenMerkmalBew))>  _
  Public Class abaArtikelAnalysenMerkmalBew
    Implements obdeDor.abaArtAnalysenMerkmalBew

    ''' <summary>
    ''' Same role as in the abaArtikelAnalysenMerkmal wrapper: while it is False, the nullable
    ''' getters return a wrapper even for a field that is Nothing.
    ''' </summary>
    Private Const ConvertNullValue As Boolean = False

    ''' <summary>
    ''' All the state of this wrapper lives here. It is set by a constructor and not reassigned in
    ''' this class.
    ''' </summary>
    Private _realObject As abaArtikelAnalysenMerkmalBewertung

    #Region "Constructors"

    Public Sub New()
      _realObject = New abaArtikelAnalysenMerkmalBewertung
    End Sub

    ''' <summary>
    ''' Takes an existing inner object so .NET code can expose it to COM without copying; COM
    ''' activation uses the parameterless constructor above.
    ''' </summary>
    Public Sub New(realObject As abaArtikelAnalysenMerkmalBewertung)
      _realObject = realObject
    End Sub

    #End Region

    #Region "Methods"

    Public Function GetRealObject() As abaArtikelAnalysenMerkmalBewertung
      Return _realObject
    End Function

    ''' <summary>
    ''' oErrors must be the concrete Renlarex ErrorCollection wrapper. Any other implementation throws
    ''' InvalidCastException, and Nothing fails before the inner Delete runs.
    ''' </summary>
    Public Function bDelete(lID As Int32, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtAnalysenMerkmalBew.bDelete
      Return _realObject.Delete(lID, CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
    End Function

    Public Function bInitialize(ByVal oMan As OLSysIInterop90.Mandant) As Boolean Implements obdeDor.abaArtAnalysenMerkmalBew.bInitialize
      Return _realObject.Initialize(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
    End Function

    Public Function bLoad(lID As Int32, ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtAnalysenMerkmalBew.bLoad
      ' Load is keyed by the id alone and, unlike bLoad in the other wrapper, takes no extra flag;
      ' oErrors has the same cast requirement as in bDelete.
      Return _realObject.Load(lID, CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
    End Function

    Public Function bSave(ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtAnalysenMerkmalBew.bSave
      Return _realObject.Save(CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
    End Function

    Public Sub Clear() Implements obdeDor.abaArtAnalysenMerkmalBew.Clear
      ' Clear is always called with True, and COM callers cannot pass a different value.
      _realObject.Clear(True)
    End Sub

    Sub CopyValues(oSource As obdeDor.abaArtAnalysenMerkmalBew, ByVal bOnlyInfos As Boolean) Implements obdeDor.abaArtAnalysenMerkmalBew.CopyValues
      ' oSource must be an instance of this wrapper class, or CType throws InvalidCastException.
      ' bOnlyInfos reaches the inner CopyValues unchanged.
      _realObject.CopyValues(CType(oSource, Interop.abaArtikelAnalysenMerkmalBew).GetRealObject, bOnlyInfos)
    End Sub

    Public Sub Dispose() Implements obdeDor.abaArtAnalysenMerkmalBew.Dispose
      _realObject.Dispose()
    End Sub

    #End Region

#Region "Properties"

    ''' <summary>
    ''' Read-only on the COM side, so a caller selects a record only through the lID argument of
    ''' bLoad and bDelete.
    ''' </summary>
    ReadOnly Property lID As Integer Implements obdeDor.abaArtAnalysenMerkmalBew.lID
      Get
        Return _realObject.ID
      End Get
    End Property

    Public Property sArtikelnummer As String Implements obdeDor.abaArtAnalysenMerkmalBew.sArtikelnummer
      Get
        Return _realObject.Artikelnummer
      End Get
      Set(value As String)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
        _realObject.Artikelnummer = value
      End Set
    End Property

    Public Property lAuspraegungId As Integer Implements obdeDor.abaArtAnalysenMerkmalBew.lAuspraegungId
      Get
        Return _realObject.AuspraegungId
      End Get
      Set(value As Integer)
        _realObject.AuspraegungId = value
      End Set
    End Property

    Public Property lMerkmalID As Integer Implements obdeDor.abaArtAnalysenMerkmalBew.lMerkmalID
      Get
        Return _realObject.MerkmalId
      End Get
      Set(value As Integer)
        _realObject.MerkmalId = value
      End Set
    End Property

    Public ReadOnly Property oArtAnalysenMerkmal As obdeDor.abaArtikelAnalysenMerkmal Implements obdeDor.abaArtAnalysenMerkmalBew.oArtAnalysenMerkmal
      Get
        ' Built with the wrapping constructor of abaArtikelAnalysenMerkmal, so edits through the
        ' returned object change the inner object this instance returned. A new wrapper is made on
        ' every read.
        Return New abaArtikelAnalysenMerkmal(_realObject.abaArtikelAnalysenMerkmal)
      End Get
    End Property

    Public Property bDirty As Boolean Implements obdeDor.abaArtAnalysenMerkmalBew.bDirty
      Get
        Return _realObject.Dirty
      End Get
      Set(value As Boolean)
        _realObject.Dirty = value
      End Set
    End Property

    Property sOperator As String Implements obdeDor.abaArtAnalysenMerkmalBew.sOperator
      Get
        Return _realObject.VergleichsOperator
      End Get
      Set(value As String)
        ' Nothing is stored as is and skips HandleString, while other strings go through it first.
        ' No list of allowed operators is checked here, and sWertText below follows the same
        ' pattern.
        If value Is Nothing Then
          _realObject.VergleichsOperator = Nothing
        Else
          Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
          _realObject.VergleichsOperator = value
        End If
      End Set
    End Property

    Property sWertText As String Implements obdeDor.abaArtAnalysenMerkmalBew.sWertText
      Get
        Return _realObject.WertText
      End Get
      Set(value As String)
        If value Is Nothing Then
          _realObject.WertText = Nothing
        Else
          Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
          _realObject.WertText = value
        End If
      End Set
    End Property

    Property oNcWertNum As draroRel.abaNullableCur Implements obdeDor.abaArtAnalysenMerkmalBew.oNcWertNum
      Get
        ' The wrapper is returned whether or not WertNum holds a value, so COM callers test
        ' bHasValue on it instead of comparing it with Nothing.
        Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.WertNum)
        If Not _realObject.WertNum Is Nothing Then
          Return result
        Else
          If ConvertNullValue = False Then
            Return result
          End If
        End If
      End Get
      Set(value As draroRel.abaNullableCur)
        ' Exceptions from the cast or assignment are caught and rethrown. The caller gets the
        ' error, and WertNum keeps its previous value. oNdtWertDate behaves the same way.
        Try
          ' value must be the concrete Basic.Interop.abaNullableCur. Nothing passes DirectCast but
          ' fails on bHasValue, so clearing WertNum takes a wrapper with bHasValue False.
          Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur)
          If tmp.bHasValue Then
            _realObject.WertNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject.Value
          Else
            _realObject.WertNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject
          End If
        Catch ex As Exception
          System.Diagnostics.Debug.Assert(True, ex.Message)
          Throw
        End Try
      End Set
    End Property

    Property oNdtWertDate As draroRel.abaNullableDate Implements obdeDor.abaArtAnalysenMerkmalBew.oNdtWertDate
      Get
        Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.WertDate)
        If Not _realObject.WertDate Is Nothing Then
          Return result
        Else
          If ConvertNullValue = False Then
            Return result
          End If
        End If
      End Get
      Set(value As draroRel.abaNullableDate)
        Try
          ' Same rules with abaNullableDate: a wrapper holding a date stores its Value, and an
          ' empty wrapper empties WertDate.
          Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate)
          If tmp.bHasValue Then
            _realObject.WertDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject.Value
          Else
            _realObject.WertDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject
          End If

        Catch ex As Exception
          System.Diagnostics.Debug.Assert(True, ex.Message)
          Throw
        End Try
      End Set
    End Property

    ''' <summary>
    ''' The Decimal is handed through in both directions with no rounding or range check in this
    ''' class.
    ''' </summary>
    Public Property cBewertung As Decimal Implements obdeDor.abaArtAnalysenMerkmalBew.cBewertung
      Get
        Return _realObject.Bewertung
      End Get
      Set(value As Decimal)
        _realObject.Bewertung = value
      End Set
    End Property

#End Region

  End Class

End Namespace
