' Gives COM clients access to an inner abaArtikelAnalysenMerkmal object by passing every method
' and property through to the instance held in _realObject. Incoming COM arguments are converted
' on the way in: error collections and Mandant objects are unwrapped to their inner objects with
' GetRealObject, strings pass through COMInteropHelper.HandleString, nullable wrappers are
' unpacked, and Ja/Nein or mode texts are mapped to booleans and enum values. Outgoing values take
' the reverse path, and child objects and nullable values are put into new interop wrappers on
' each read. The wrapper keeps no data of its own. Every change therefore lands in the inner
' object and is seen by any other wrapper built around that same instance.
Option Explicit On

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

    '''<summary>
    '''Schnittstelle für abaArtikelAnalysenMerkmal
    '''</summary>
    <Global.System.Runtime.InteropServices.ProgId("obdeDor.abaArtikelAnalysenMerkmal")>
    <Global.System.Runtime.InteropServices.Guid("aa881a09-e334-4ce4-b486-30af869d393b")>
    <Global.System.Runtime.InteropServices.ClassInterface(Global.System.Runtime.InteropServices.ClassInterfaceType.None)>
    <Global.System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaArtikelAnalysenMerkmal))>
    Public Class abaArtikelAnalysenMerkmal
        Implements obdeDor.abaArtikelAnalysenMerkmal

        ''' <summary>
        ''' Read by each nullable getter below. While it is False, both branches return the wrapper,
        ''' so a COM caller receives an abaNullableCur or abaNullableDate object even when the
        ''' stored field is Nothing.
        ''' </summary>
        Const ConvertNullValue As Boolean = False

        ''' <summary>
        ''' Holds all the data that the properties read and write, and receives every method call.
        ''' It is set by a constructor and never reassigned in this class.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaArtikelAnalysenMerkmal

#Region "Constructors"

        ''' <summary>
        ''' COM activation through the ProgId uses this parameterless constructor, so each
        ''' COM-created instance starts with its own fresh inner object.
        ''' </summary>
        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaArtikelAnalysenMerkmal
        End Sub

        ''' <summary>
        ''' Wraps an existing inner object instead of creating one, so .NET code such as
        ''' abaArtikelAnalysenMerkmalBew.oArtAnalysenMerkmal can hand it to COM while both sides
        ''' share the same state. Nothing is not checked here and would make every later member
        ''' fail.
        ''' </summary>
        Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaArtikelAnalysenMerkmal)
            _realObject = realObject
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Lets other wrappers reach the inner object; CopyValues in this class relies on it to
        ''' unwrap its source argument.
        ''' </summary>
        Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaArtikelAnalysenMerkmal
            Return _realObject
        End Function

        ''' <summary>
        ''' oErrors must be the concrete Renlarex ErrorCollection wrapper. Any other implementation
        ''' fails the DirectCast, and Nothing fails on GetRealObject before the inner Delete runs.
        ''' </summary>
        Function bDelete(sArtikelnummer As String, lAuspraegungID As Integer, lMerkmalID As Integer, oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bDelete
            ' Only the article number goes through HandleString. The two integer ids are forwarded
            ' unchanged, and the inner Delete receives the same three key values that bLoad takes.
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikelnummer)
            Return _realObject.Delete(sArtikelnummer, lAuspraegungID, lMerkmalID, DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
        End Function

        ''' <summary>
        ''' oMan must be the concrete Renlarex Mandant wrapper, for the same cast reason as oErrors.
        ''' </summary>
        Function bInitialize(oMan As OLSysIInterop90.Mandant) As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bInitialize
            Return _realObject.Initialize(DirectCast(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
        End Function

        Function bLoad(sArtikelnummer As String, lAuspraegungID As Integer, lMerkmalID As Integer, oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bLoad
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikelnummer)
            ' Load receives a fixed True between the key values and the error collection, so COM
            ' callers cannot choose that argument. The key is handled as in bDelete, and oErrors
            ' has the same cast requirement.
            Return _realObject.Load(sArtikelnummer, lAuspraegungID, lMerkmalID, True, DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
        End Function

        Function bSave(oErrors As OLSysIInterop90.ErrorCollection) As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bSave
            ' Save takes no key arguments, so it acts on whatever state the properties and bLoad
            ' have left in the inner object. Its Boolean result is returned as is.
            Return _realObject.Save(DirectCast(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
        End Function

        Sub Clear() Implements obdeDor.abaArtikelAnalysenMerkmal.Clear
            ' Calls the inner Clear with no argument, whereas the wrapper for
            ' abaArtikelAnalysenMerkmalBewertung passes True.
            _realObject.Clear()
        End Sub

        Sub CopyValues(oSource As obdeDor.abaArtikelAnalysenMerkmal, bOnlyInfos As Boolean) Implements obdeDor.abaArtikelAnalysenMerkmal.CopyValues
            ' oSource must be an instance of this wrapper class. CType throws InvalidCastException
            ' for any other implementation of the COM interface, and Nothing fails on
            ' GetRealObject. bOnlyInfos is forwarded unchanged to the inner CopyValues.
            _realObject.CopyValues(CType(oSource, belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop.abaArtikelAnalysenMerkmal).GetRealObject, bOnlyInfos)
        End Sub

        Sub Dispose() Implements obdeDor.abaArtikelAnalysenMerkmal.Dispose
            ' Only the inner object is disposed; this wrapper holds nothing else of its own to
            ' release.
            _realObject.Dispose()
        End Sub

#End Region

#Region "Properties"

        Property sArtikelnummer As String Implements obdeDor.abaArtikelAnalysenMerkmal.sArtikelnummer
            Get
                Return _realObject.Artikelnummer
            End Get
            Set(value As String)
                ' Unlike the text properties further down, this setter calls HandleString even
                ' when value is Nothing.
                Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
                _realObject.Artikelnummer = value
            End Set
        End Property

        Property lAuspraegungId As Integer Implements obdeDor.abaArtikelAnalysenMerkmal.lAuspraegungId
            Get
                Return _realObject.AuspraegungId
            End Get
            Set(value As Integer)
                _realObject.AuspraegungId = value
            End Set
        End Property

        Property lMerkmalID As Integer Implements obdeDor.abaArtikelAnalysenMerkmal.lMerkmalID
            Get
                Return _realObject.MerkmalID
            End Get
            Set(value As Integer)
                _realObject.MerkmalID = value
            End Set
        End Property

        Property bAktiv As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bAktiv
            Get
                Return _realObject.Aktiv
            End Get
            Set(value As Boolean)
                _realObject.Aktiv = value
            End Set
        End Property

        Property nAnalyseIntervall As Short Implements obdeDor.abaArtikelAnalysenMerkmal.nAnalyseIntervall
            Get
                Return _realObject.AnalyseIntervall
            End Get
            Set(value As Short)
                _realObject.AnalyseIntervall = value
            End Set
        End Property

        Property nAnalyseIntervallCounter As Short Implements obdeDor.abaArtikelAnalysenMerkmal.nAnalyseIntervallCounter
            Get
                Return _realObject.AnalyseIntervallCounter
            End Get
            Set(value As Short)
                _realObject.AnalyseIntervallCounter = value
            End Set
        End Property

        ReadOnly Property oAnalysenMerkmal As obdeDor.abaAnalysenMerkmal Implements obdeDor.abaArtikelAnalysenMerkmal.oAnalysenMerkmal
            Get
                ' Each read builds a new wrapper around what the inner object currently returns
                ' from abaAnalysenMerkmal. Two reads therefore yield different COM objects even
                ' when they wrap the same inner instance.
                Return New abaAnalysenMerkmal(_realObject.abaAnalysenMerkmal)
            End Get
        End Property

        ReadOnly Property oWiederholungsTypen As obdeDor.abaWiederholungsTypen Implements obdeDor.abaArtikelAnalysenMerkmal.oWiederholungsTypen
            Get
                ' Same as oAnalysenMerkmal: a fresh abaWiederholungsTypen wrapper on every read,
                ' with nothing cached in this class.
                Return New abaWiederholungsTypen(_realObject.WiederholungsTypen)
            End Get
        End Property

        Property bDirty As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bDirty
            Get
                Return _realObject.Dirty
            End Get
            Set(value As Boolean)
                ' Writable from COM, so a caller can set or clear the inner Dirty flag directly;
                ' nothing in this wrapper changes it on its own.
                _realObject.Dirty = value
            End Set
        End Property

        Property sSollwertText As String Implements obdeDor.abaArtikelAnalysenMerkmal.sSollwertText
            Get
                Return _realObject.SollwertText
            End Get
            Set(value As String)
                ' Nothing is stored directly and skips HandleString, which lets a COM caller clear
                ' the text; any other string goes through HandleString first. The two tolerance
                ' text setters below follow the same pattern.
                If value Is Nothing Then
                    _realObject.SollwertText = Nothing
                Else
                    Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
                    _realObject.SollwertText = value
                End If
            End Set
        End Property

        Property sToleranzAbsolutMaxText As String Implements obdeDor.abaArtikelAnalysenMerkmal.sToleranzAbsolutMaxText
            Get
                Return _realObject.ToleranzAbsolutMaxText
            End Get
            Set(value As String)
                If value Is Nothing Then
                    _realObject.ToleranzAbsolutMaxText = Nothing
                Else
                    Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
                    _realObject.ToleranzAbsolutMaxText = value
                End If
            End Set
        End Property

        Property sToleranzAbsolutMinText As String Implements obdeDor.abaArtikelAnalysenMerkmal.sToleranzAbsolutMinText
            Get
                Return _realObject.ToleranzAbsolutMinText
            End Get
            Set(value As String)
                If value Is Nothing Then
                    _realObject.ToleranzAbsolutMinText = Nothing
                Else
                    Renlarex.Core.Tools.COMInteropHelper.HandleString(value)
                    _realObject.ToleranzAbsolutMinText = value
                End If
            End Set
        End Property

        Property oNcSollwertNum As draroRel.abaNullableCur Implements obdeDor.abaArtikelAnalysenMerkmal.oNcSollwertNum
            Get
                ' Constructed from SollwertNum whether or not it holds a value, so the COM side
                ' checks bHasValue on the returned wrapper rather than testing it for Nothing.
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.SollwertNum)
                If Not _realObject.SollwertNum Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableCur)
                ' Any exception during the cast or assignment is passed on to the COM caller, and
                ' the property keeps its previous value. This applies equally to every nullable
                ' setter in this class.
                Try
                    ' value must be the concrete Basic.Interop.abaNullableCur, because any other
                    ' implementation fails this cast. Nothing passes the cast but then fails on
                    ' bHasValue, so a COM caller clears the field by passing a wrapper whose
                    ' bHasValue is False, not Nothing.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur)
                    ' When bHasValue is True, only the unwrapped Value is stored; otherwise the
                    ' object from GetRealObject is assigned as it is, carrying the absent value
                    ' into SollwertNum.
                    If tmp.bHasValue Then
                        _realObject.SollwertNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject.Value
                    Else
                        _realObject.SollwertNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property oNcToleranzAbsolutMaxNum As draroRel.abaNullableCur Implements obdeDor.abaArtikelAnalysenMerkmal.oNcToleranzAbsolutMaxNum
            Get
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMaxNum)
                If Not _realObject.ToleranzAbsolutMaxNum Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableCur)
                Try
                    ' Same cast and Nothing rules as oNcSollwertNum, applied to the upper
                    ' tolerance value.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur)
                    If tmp.bHasValue Then
                        _realObject.ToleranzAbsolutMaxNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject.Value
                    Else
                        _realObject.ToleranzAbsolutMaxNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property oNcToleranzAbsolutMinNum As draroRel.abaNullableCur Implements obdeDor.abaArtikelAnalysenMerkmal.oNcToleranzAbsolutMinNum
            Get
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMinNum)
                If Not _realObject.ToleranzAbsolutMinNum Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableCur)
                Try
                    ' Same cast and Nothing rules as oNcSollwertNum, applied to the lower
                    ' tolerance value.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur)
                    If tmp.bHasValue Then
                        _realObject.ToleranzAbsolutMinNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject.Value
                    Else
                        _realObject.ToleranzAbsolutMinNum = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property oNdtSollwertDate As draroRel.abaNullableDate Implements obdeDor.abaArtikelAnalysenMerkmal.oNdtSollwertDate
            Get
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.SollwertDate)
                If Not _realObject.SollwertDate Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableDate)
                Try
                    ' Date counterpart of the numeric setters: value must be the concrete
                    ' Basic.Interop.abaNullableDate, and a wrapper with bHasValue False is how
                    ' SollwertDate is emptied.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate)
                    If tmp.bHasValue Then
                        _realObject.SollwertDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject.Value
                    Else
                        _realObject.SollwertDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property oNdtToleranzAbsolutMaxDate As draroRel.abaNullableDate Implements obdeDor.abaArtikelAnalysenMerkmal.oNdtToleranzAbsolutMaxDate
            Get
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMaxDate)
                If Not _realObject.ToleranzAbsolutMaxDate Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableDate)
                Try
                    ' Same rules as oNdtSollwertDate for the upper tolerance date.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate)
                    If tmp.bHasValue Then
                        _realObject.ToleranzAbsolutMaxDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject.Value
                    Else
                        _realObject.ToleranzAbsolutMaxDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property oNdtToleranzAbsolutMinDate As draroRel.abaNullableDate Implements obdeDor.abaArtikelAnalysenMerkmal.oNdtToleranzAbsolutMinDate
            Get
                Dim result As New belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMinDate)
                If Not _realObject.ToleranzAbsolutMinDate Is Nothing Then
                    Return result
                Else
                    If ConvertNullValue = False Then
                        Return result
                    End If
                End If
            End Get
            Set(value As draroRel.abaNullableDate)
                Try
                    ' Same rules as oNdtSollwertDate for the lower tolerance date.
                    Dim tmp = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate)
                    If tmp.bHasValue Then
                        _realObject.ToleranzAbsolutMinDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject.Value
                    Else
                        _realObject.ToleranzAbsolutMinDate = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject
                    End If
                Catch ex As Exception
                    System.Diagnostics.Debug.Assert(True, ex.Message)
                    Throw
                End Try
            End Set
        End Property

        Property sMde As String Implements obdeDor.abaArtikelAnalysenMerkmal.sMde
            Get
                ' Maps the flag to the display texts "Ja" and "Nein"; the getter returns nothing
                ' else.
                If _realObject.Mde = True Then
                    Return "Ja"
                Else
                    Return "Nein"
                End If
            End Get
            Set(value As String)
                ' Only a value equal to "Ja" sets Mde. "Nein", Nothing and any unrecognised text
                ' all clear it without an error, unlike the mode setters below, which ignore case
                ' and throw on unknown text.
                _realObject.Mde = value = "Ja"
            End Set
        End Property

        Property sVeerbbar As String Implements obdeDor.abaArtikelAnalysenMerkmal.sVeerbbar
            Get
                If _realObject.Vererbbar = True Then
                    Return "Ja"
                Else
                    Return "Nein"
                End If
            End Get
            Set(value As String)
                ' Same Ja/Nein mapping as sMde, written to the inner Vererbbar flag: "Ja" stores
                ' True, and "Nein" or any other text stores False.
                _realObject.Vererbbar = value = "Ja"
            End Set
        End Property

        Property bMitBelegdruck As Boolean Implements obdeDor.abaArtikelAnalysenMerkmal.bMitBelegdruck
            Get
                Return _realObject.MitBelegdruck
            End Get
            Set(value As Boolean)
                _realObject.MitBelegdruck = value
            End Set
        End Property

        Property lAnalyseIntervallModus As obdeDor.AnalyseIntervallModus Implements obdeDor.abaArtikelAnalysenMerkmal.lAnalyseIntervallModus
            Get
                ' The enum value passes straight between the COM enum and the inner property with
                ' no check here. A value that the string form below cannot name can be stored this
                ' way, and reading sAnalyseIntervallModus would then throw.
                Return _realObject.AnalyseIntervallModus
            End Get
            Set(value As obdeDor.AnalyseIntervallModus)
                _realObject.AnalyseIntervallModus = value
            End Set
        End Property

        Property sAnalyseIntervallModus As String Implements obdeDor.abaArtikelAnalysenMerkmal.sAnalyseIntervallModus
            Get
                ' Three modes have texts: Length reads as "Anzahl", Timespan as "Tage" and Stunden
                ' as "Stunden". Any other stored value makes the read throw
                ' ArgumentOutOfRangeException instead of returning a default.
                If _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Length Then
                    Return "Anzahl"
                ElseIf _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Timespan Then
                    Return "Tage"
                ElseIf _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Stunden Then
                    Return "Stunden"
                Else
                    Throw New ArgumentOutOfRangeException(String.Format("AnalyseIntervallModus '{0}' nicht unterstützt", _realObject.AnalyseIntervallModus))
                End If
            End Get
            Set(value As String)
                ' Matching ignores case under the invariant culture, so "tage" or "TAGE" both
                ' select Timespan. Nothing matches none of the three texts and reaches the throw,
                ' leaving the stored mode unchanged.
                If String.Equals(value, "Anzahl", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Length
                ElseIf String.Equals(value, "Tage", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Timespan
                ElseIf String.Equals(value, "Stunden", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.AnalyseIntervallModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.AnalyseIntervallModus.Stunden
                Else
                    Throw New ArgumentOutOfRangeException(String.Format("AnalyseIntervallModus '{0}' nicht unterstützt", value))
                End If
            End Set
        End Property

        Property lPflichtwertModus As obdeDor.PflichtwertModus Implements obdeDor.abaArtikelAnalysenMerkmal.lPflichtwertModus
            Get
                Return _realObject.PflichtwertModus
            End Get
            Set(value As obdeDor.PflichtwertModus)
                ' Passed through without a check, like lAnalyseIntervallModus, so
                ' sPflichtwertModus throws on read if the stored value is outside its three known
                ' modes.
                _realObject.PflichtwertModus = value
            End Set
        End Property

        Property sPflichtwertModus As String Implements obdeDor.abaArtikelAnalysenMerkmal.sPflichtwertModus
            Get
                ' Texts round-trip with the setter: NotSet reads as "Kein Pflichtwert", Mandatory
                ' as "Pflichtwert" and InTolerance as "In Toleranz"; any other value throws.
                If _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.NotSet Then
                    Return "Kein Pflichtwert"
                ElseIf _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.Mandatory Then
                    Return "Pflichtwert"
                ElseIf _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.InTolerance Then
                    Return "In Toleranz"
                Else
                    Throw New ArgumentOutOfRangeException(String.Format("PflichtwertModus '{0}' nicht unterstützt", _realObject.PflichtwertModus))
                End If
            End Get
            Set(value As String)
                ' Each text is compared as a whole, so "Kein Pflichtwert" never matches the
                ' shorter "Pflichtwert" test and the order of the checks does not matter. Case is
                ' ignored, and unknown text throws without changing PflichtwertModus.
                If String.Equals(value, "Kein Pflichtwert", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.NotSet
                ElseIf String.Equals(value, "Pflichtwert", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.Mandatory
                ElseIf String.Equals(value, "In Toleranz", StringComparison.InvariantCultureIgnoreCase) Then
                    _realObject.PflichtwertModus = belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum.PflichtwertModus.InTolerance
                Else
                    Throw New ArgumentOutOfRangeException(String.Format("PflichtwertModus '{0}' nicht unterstützt", value))
                End If
            End Set
        End Property

        Property nAnzeigeIndex As Short Implements obdeDor.abaArtikelAnalysenMerkmal.nAnzeigeIndex
            Get
                Return _realObject.AnzeigeIndex
            End Get
            Set(value As Short)
                _realObject.AnzeigeIndex = value
            End Set
        End Property

#End Region

    End Class

End Namespace
