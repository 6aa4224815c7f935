' Two COM-visible wrappers let COM clients work with Chargen.abaAnalysenMerkmalKto records and
' with the loading, saving, deleting and SQL-clause functions of the Chargen data layer.
' abaAnalysenMerkmalKto holds one real record and forwards every property and method to it,
' converting types on the way. Incoming strings pass through COMInteropHelper.HandleString.
' Nullable numbers and dates travel inside Basic.Interop abaNullableCur and abaNullableDate
' wrappers, and the two mode enums can also be read and written as fixed German texts.
' abaAnalysenMerkmalKtoDataProvider unwraps its COM arguments with GetRealObject, calls shared
' Chargen members, and wraps any loaded record again. Each wrapper-typed argument must be the
' concrete .NET wrapper class, because each one is cast with CType before it is unwrapped.
Imports Renlarex.OfficeLine.Interop90
Imports Renlarex.Core.Tools

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
''' <summary>
''' COM clients create this class by its ProgId and see only the members of the default interface
''' _abaAnalysenMerkmalKto, because ClassInterfaceType.None suppresses an automatic class interface.
''' The Guid is the registered class id, so changing it or the ProgId breaks existing COM callers.
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.abaAnalysenMerkmalKto"), System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaAnalysenMerkmalKto)), System.Runtime.InteropServices.Guid("514d817c-9365-4cf3-be2d-9689f3c2b881"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class abaAnalysenMerkmalKto
    Implements obdeDor.abaAnalysenMerkmalKto


    ''' <summary>
    ''' Every property and method reads and writes this record, and the wrapper keeps no state of
    ''' its own. Two wrappers built on the same record therefore see each other's changes. The field
    ''' is never checked for Nothing, so passing Nothing to the second constructor makes the first
    ''' member access fail.
    ''' </summary>
    Private _realObject As Chargen.abaAnalysenMerkmalKto

#Region " Konstanten "
    ' Declarations
    ' Flag für Konvertierung von DBNull. Wert siehe in der Originaldatei "abaAnalysenMerkmalKto.vb" in der Zeile: "Private Const ConvertNullValue As Boolean = ?"
    Private Const ConvertNullValue As Boolean = False ' Attribut: CAN NULL
#End Region

#Region " Konstruktoren "
    Public Sub New()
        ' An instance created through COM starts with a fresh record from the parameterless
        ' Chargen constructor, not shared with any other wrapper.
        _realObject = New Chargen.abaAnalysenMerkmalKto()
    End Sub

    ''' <summary>
    ''' Used when .NET code already holds a record, as LoadKontoMerkmal does. The reference is
    ''' stored as given, so this wrapper and that code share one record.
    ''' </summary>
    Public Sub New(ByVal realObject As Chargen.abaAnalysenMerkmalKto)
        _realObject = realObject
    End Sub

    ''' <summary>
    ''' CopyValues and the data provider call this after casting a COM argument to this class. That
    ''' is how .NET code reaches the record behind a COM reference.
    ''' </summary>
    Public Function GetRealObject() As Chargen.abaAnalysenMerkmalKto
        Return _realObject
    End Function
#End Region

#Region " Eigenschaften "
    ''' <summary>
    ''' The incoming COM string goes through COMInteropHelper.HandleString before it is stored. The
    ''' other plain string setters below follow the same order.
    ''' </summary>
    Public Property sKto() As String Implements obdeDor.abaAnalysenMerkmalKto.sKto
        Get
            Return _realObject.Konto
        End Get
        Set(ByVal Value As String)
            COMInteropHelper.HandleString(Value)
            _realObject.Konto = Value
        End Set
    End Property

    Public Property sKtoGruppe() As String Implements obdeDor.abaAnalysenMerkmalKto.sKtoGruppe
        Get
            Return _realObject.KontoGruppe
        End Get
        Set(ByVal Value As String)
            COMInteropHelper.HandleString(Value)
            _realObject.KontoGruppe = Value
        End Set
    End Property

    Public Property sArtikelnummer() As String Implements obdeDor.abaAnalysenMerkmalKto.sArtikelnummer
        Get
            Return _realObject.Artikelnummer
        End Get
        Set(ByVal Value As String)
            COMInteropHelper.HandleString(Value)
            _realObject.Artikelnummer = Value
        End Set
    End Property

    Public Property sArtikelGruppe() As String Implements obdeDor.abaAnalysenMerkmalKto.sArtikelGruppe
        Get
            Return _realObject.ArtikelGruppe
        End Get
        Set(ByVal Value As String)
            COMInteropHelper.HandleString(Value)
            _realObject.ArtikelGruppe = Value
        End Set
    End Property

    ''' <summary>
    ''' The integer passes through unchanged in both directions, with no range check in this
    ''' wrapper.
    ''' </summary>
    Public Property lAuspraegungId() As Integer Implements obdeDor.abaAnalysenMerkmalKto.lAuspraegungId
        Get
            Return _realObject.AuspraegungId
        End Get
        Set(ByVal Value As Integer)
            _realObject.AuspraegungId = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only for COM. The position id is changed through SetBelPosID, not through a setter.
    ''' </summary>
    Public ReadOnly Property lBelPosID() As Integer Implements obdeDor.abaAnalysenMerkmalKto.lBelPosID
        Get
            Return _realObject.BelPosId
        End Get
    End Property

    ''' <summary>
    ''' The record's enum is returned as the COM enum type, and that conversion keeps the numeric
    ''' value, so both enums must stay numbered alike. The value is set through Initialize or
    ''' SetAbfBereich.
    ''' </summary>
    Public ReadOnly Property lAbfBereich() As obdeDor.AnalysenMerkmaleAbfBereich Implements obdeDor.abaAnalysenMerkmalKto.lAbfBereich
        Get
            Return _realObject.AbfBereich
        End Get
    End Property

    Public ReadOnly Property oAnalysenMerkmal() As obdeDor.abaAnalysenMerkmal Implements obdeDor.abaAnalysenMerkmalKto.oAnalysenMerkmal
        Get
            ' A new abaAnalysenMerkmal wrapper is built on each read, so two reads never return
            ' the same COM object even though both wrap the record's feature. A missing feature
            ' stays Nothing instead of producing a wrapper around nothing.
            If _realObject.AnalysenMerkmal Is Nothing Then
                Return Nothing
            Else
                Return New abaAnalysenMerkmal(_realObject.AnalysenMerkmal)
            End If
        End Get
    End Property


    Public Property sSollwertText() As String Implements obdeDor.abaAnalysenMerkmalKto.sSollwertText
        Get
            Return _realObject.SollwertText
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored directly and skips HandleString, so a cleared text reaches the
            ' record as Nothing. Any other value is handled like the plain string setters.
            If Value Is Nothing Then
                _realObject.SollwertText = Nothing
            Else
                COMInteropHelper.HandleString(Value)
                _realObject.SollwertText = Value
            End If
        End Set
    End Property

    Public Property sToleranzAbsolutMaxText() As String Implements obdeDor.abaAnalysenMerkmalKto.sToleranzAbsolutMaxText
        Get
            Return _realObject.ToleranzAbsolutMaxText
        End Get
        Set(ByVal Value As String)
            ' Same Nothing handling as sSollwertText, applied to the upper absolute tolerance
            ' text.
            If Value Is Nothing Then
                _realObject.ToleranzAbsolutMaxText = Nothing
            Else
                COMInteropHelper.HandleString(Value)
                _realObject.ToleranzAbsolutMaxText = Value
            End If
        End Set
    End Property

    Public Property sToleranzAbsolutMinText() As String Implements obdeDor.abaAnalysenMerkmalKto.sToleranzAbsolutMinText
        Get
            Return _realObject.ToleranzAbsolutMinText
        End Get
        Set(ByVal Value As String)
            ' Same Nothing handling as sSollwertText, applied to the lower absolute tolerance
            ' text.
            If Value Is Nothing Then
                _realObject.ToleranzAbsolutMinText = Nothing
            Else
                COMInteropHelper.HandleString(Value)
                _realObject.ToleranzAbsolutMinText = Value
            End If
        End Set
    End Property

    Public Property oNcSollwertNum() As draroRel.abaNullableCur Implements obdeDor.abaAnalysenMerkmalKto.oNcSollwertNum
        Get
            ' The record's nullable number is always wrapped in a new abaNullableCur, with or
            ' without a value. COM callers must therefore test bHasValue instead of comparing the
            ' result with Nothing.
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.SollwertNum)

            If _realObject.SollwertNum.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableCur)
            ' Value must be the concrete Basic.Interop.abaNullableCur. Any exception in this
            ' block, from a wrong type or a Nothing argument, is passed on. The field then keeps
            ' its previous value and the caller gets the error.
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableCur = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur)

                ' With a value, the plain number is stored. Without one, the empty nullable from
                ' GetRealObject is stored, which clears the field. Example: a wrapper holding 12.5
                ' stores 12.5, and an empty wrapper leaves SollwertNum with HasValue False.
                If val.bHasValue Then
                    _realObject.SollwertNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject().Value
                Else
                    _realObject.SollwertNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                ' Throw without an argument rethrows the caught exception with its original stack
                ' trace, so COM callers see the real cause.
                Throw
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Same rules as oNcSollwertNum: the getter never returns Nothing, and a failing assignment
    ''' leaves the old value and raises the error.
    ''' </summary>
    Public Property oNcToleranzAbsolutMaxNum() As draroRel.abaNullableCur Implements obdeDor.abaAnalysenMerkmalKto.oNcToleranzAbsolutMaxNum
        Get
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMaxNum)

            If _realObject.ToleranzAbsolutMaxNum.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableCur)
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableCur = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur)

                ' Same branch as in oNcSollwertNum. The number is stored when bHasValue is True;
                ' otherwise the empty nullable is stored and clears the upper tolerance.
                If val.bHasValue Then
                    _realObject.ToleranzAbsolutMaxNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject().Value
                Else
                    _realObject.ToleranzAbsolutMaxNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same rules as oNcSollwertNum: the getter never returns Nothing, and a failing assignment
    ''' leaves the old value and raises the error.
    ''' </summary>
    Public Property oNcToleranzAbsolutMinNum() As draroRel.abaNullableCur Implements obdeDor.abaAnalysenMerkmalKto.oNcToleranzAbsolutMinNum
        Get
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableCur(_realObject.ToleranzAbsolutMinNum)

            If _realObject.ToleranzAbsolutMinNum.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableCur)
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableCur = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur)

                ' Same branch as in oNcSollwertNum. The number is stored when bHasValue is True;
                ' otherwise the empty nullable is stored and clears the lower tolerance.
                If val.bHasValue Then
                    _realObject.ToleranzAbsolutMinNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject().Value
                Else
                    _realObject.ToleranzAbsolutMinNum = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableCur).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Date counterpart of oNcSollwertNum. Value must be the concrete
    ''' Basic.Interop.abaNullableDate, and an empty one clears the field. Any exception is passed on
    ''' and the old value stays.
    ''' </summary>
    Public Property oNdtSollwertDate() As draroRel.abaNullableDate Implements obdeDor.abaAnalysenMerkmalKto.oNdtSollwertDate
        Get
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.SollwertDate)

            If _realObject.SollwertDate.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableDate)
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate)

                ' Example: a wrapper holding a date stores that date. An empty wrapper stores an
                ' empty nullable, after which SollwertDate.HasValue is False.
                If val.bHasValue Then
                    _realObject.SollwertDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject().Value
                Else
                    _realObject.SollwertDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Upper absolute tolerance as a date, built and assigned like oNdtSollwertDate. Every read
    ''' returns a new wrapper, never Nothing. An assignment must pass the concrete
    ''' Basic.Interop.abaNullableDate, or it throws and the field keeps its value.
    ''' </summary>
    Public Property oNdtToleranzAbsolutMaxDate() As draroRel.abaNullableDate Implements obdeDor.abaAnalysenMerkmalKto.oNdtToleranzAbsolutMaxDate
        Get
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMaxDate)

            If _realObject.ToleranzAbsolutMaxDate.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableDate)
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate)

                If val.bHasValue Then
                    _realObject.ToleranzAbsolutMaxDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject().Value
                Else
                    _realObject.ToleranzAbsolutMaxDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Lower absolute tolerance as a date, with the same rules as oNdtToleranzAbsolutMaxDate: a new
    ''' wrapper on every read, and a cast that throws for any other implementation before the field
    ''' is touched.
    ''' </summary>
    Public Property oNdtToleranzAbsolutMinDate() As draroRel.abaNullableDate Implements obdeDor.abaAnalysenMerkmalKto.oNdtToleranzAbsolutMinDate
        Get
            Dim result As New Wawi.RENROZO.Basic.Interop.abaNullableDate(_realObject.ToleranzAbsolutMinDate)

            If _realObject.ToleranzAbsolutMinDate.HasValue Then
                Return result
            Else
                Dim defaultValueNotSupported As Boolean = False

                Return result
            End If
        End Get
        Set(ByVal Value As draroRel.abaNullableDate)
            Try
                Dim val As Wawi.RENROZO.Basic.Interop.abaNullableDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate)

                If val.bHasValue Then
                    _realObject.ToleranzAbsolutMinDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject().Value
                Else
                    _realObject.ToleranzAbsolutMinDate = CType(Value, Wawi.RENROZO.Basic.Interop.abaNullableDate).GetRealObject()
                End If

            Catch exc As Exception
                Debug.Assert(True, exc.Message)
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The Boolean passes through unchanged in both directions.
    ''' </summary>
    Public Property bDruckMerkmal() As Boolean Implements obdeDor.abaAnalysenMerkmalKto.bDruckMerkmal
        Get
            Return _realObject.DruckMerkmal
        End Get
        Set(ByVal Value As Boolean)
            _realObject.DruckMerkmal = Value
        End Set
    End Property

#End Region

#Region " Methoden "
    Public Sub Initialize(ByVal man As OLSysIInterop90.Mandant, ByVal lAbfBereich As obdeDor.AnalysenMerkmaleAbfBereich) Implements obdeDor.abaAnalysenMerkmalKto.Initialize
        ' Both arguments are translated before forwarding. man must be the concrete Mandant
        ' wrapper so that its real object can be handed on, and any other implementation throws
        ' InvalidCastException. The COM enum is cast to the Chargen enum by numeric value.
        _realObject.Initialize(CType(man, Mandant).GetRealObject, CType(lAbfBereich, Chargen.abaEnum.AnalysenMerkmaleAbfBereich))
    End Sub

    '**********************************************************************************************************
    ' Function: SetMerkmalId
    ' Input   : lMerkmalId: Long
    ' Function: Setzt die Id des zugeordneten Merkmals (d. h. die Zuordnung des Merkmals zum Bauteil bleibt bestehen).
    '**********************************************************************************************************
    Public Sub SetMerkmalId(ByVal lMerkmalId As Integer) Implements obdeDor.abaAnalysenMerkmalKto.SetMerkmalId
        _realObject.SetMerkmalId(lMerkmalId)
    End Sub

    '**********************************************************************************************************
    ' Function: SetMerkmalIdByBezeichnung
    ' Input   : sBez: String
    ' Function: Versucht, das Merkmal (d. h. die Merkmalsvorlage) über die Bezeichnung zu finden.
    '           Das oAnalysenMerkmal Objekt wird im alten (abaIChargen) Interface niemals angelegt, nur verwaltet!
    '**********************************************************************************************************
    Public Sub SetMerkmalIdByBezeichnung(ByVal s As String) Implements obdeDor.abaAnalysenMerkmalKto.SetMerkmalIdByBezeichnung
        ' The name goes through HandleString, like the other incoming strings, before the record
        ' searches for the feature by it.
        COMInteropHelper.HandleString(s)
        _realObject.SetMerkmalIdByBezeichnung(s)
    End Sub

    '**********************************************************************************************************
    ' Sub: SetId
    ' Input   : lNewId: Long
    ' Function: Setzt die Id des Objekts.
    '           *Nur einmalig aufrufbar*
    '           Das oAnalysenMerkmal Objekt wird im alten (abaIChargen) Interface niemals angelegt, nur verwaltet!
    '**********************************************************************************************************
    Public Sub SetId(ByVal lNewId As Integer) Implements obdeDor.abaAnalysenMerkmalKto.SetId
        _realObject.SetId(lNewId)
    End Sub

    '**********************************************************************************************************
    ' Sub: SetBelPosID
    ' Input   : belPosID: Long, stID: Long
    ' Function: Setzt oder initialisiert die Belegposition und die BauteilID des Objekts.
    '**********************************************************************************************************
    Public Sub SetBelPosID(ByVal belPosID As Integer, ByVal stID As Integer) Implements obdeDor.abaAnalysenMerkmalKto.SetBelPosID
        _realObject.SetBelPosId(belPosID, stID)
    End Sub

    Public Sub SetAbfBereich(ByVal lAbfBereich As obdeDor.AnalysenMerkmaleAbfBereich) Implements obdeDor.abaAnalysenMerkmalKto.SetAbfBereich
        ' The COM enum is passed on without the explicit CType to the Chargen enum that Initialize
        ' uses.
        _realObject.SetAbfBereich(lAbfBereich)
    End Sub


    '**********************************************************************************************************
    ' Sub: Clear
    ' Function: Initialisiert alle Eigenschaften der Objekte mit "ungefüllt".
    '           Benötigt das Initialisieren nicht, werden alle Eigenschaften aus dem Datenbankfeld ins
    '           Objekt gelesen.
    '**********************************************************************************************************
    Public Sub Clear() Implements obdeDor.abaAnalysenMerkmalKto.Clear
        _realObject.Clear()
    End Sub

    Public Sub CopyValues(ByVal man As OLSysIInterop90.Mandant, ByVal sourceObject As obdeDor.abaAnalysenMerkmalKto) Implements obdeDor.abaAnalysenMerkmalKto.CopyValues
        ' sourceObject must be this concrete class so that its record can be unwrapped. The call
        ' runs on this wrapper's record, with the unwrapped source and the Mandant's real object
        ' as arguments.
        _realObject.CopyValues(CType(man, Mandant).GetRealObject, CType(sourceObject, abaAnalysenMerkmalKto).GetRealObject())
    End Sub

    ''' <summary>
    ''' Read-only for COM. The id is assigned through SetId.
    ''' </summary>
    Public ReadOnly Property lID() As Integer Implements obdeDor.abaAnalysenMerkmalKto.lID
        Get
            Return _realObject.Id
        End Get
    End Property

    Public ReadOnly Property lStID() As Integer Implements obdeDor.abaAnalysenMerkmalKto.lStID
        Get
            Return _realObject.StId
        End Get
    End Property

    ''' <summary>
    ''' The Short passes through unchanged in both directions. This wrapper does not check it
    ''' against nAnalyseIntervallCounter.
    ''' </summary>
    Public Property nAnalyseIntervall() As Short Implements obdeDor.abaAnalysenMerkmalKto.nAnalyseIntervall
        Get
            Return _realObject.AnalyseIntervall
        End Get
        Set(ByVal value As Short)
            _realObject.AnalyseIntervall = value
        End Set
    End Property

    Public Property nAnalyseIntervallCounter() As Short Implements obdeDor.abaAnalysenMerkmalKto.nAnalyseIntervallCounter
        Get
            Return _realObject.AnalyseIntervallCounter
        End Get
        Set(ByVal value As Short)
            _realObject.AnalyseIntervallCounter = value
        End Set
    End Property


    ''' <summary>
    ''' The numeric enum value is handed to the record without a range check here. A number outside
    ''' the three known modes can therefore reach the record and later make the
    ''' sAnalyseIntervallModus getter throw.
    ''' </summary>
    Public Property lAnalyseIntervallModus() As obdeDor.AnalyseIntervallModus Implements obdeDor.abaAnalysenMerkmalKto.lAnalyseIntervallModus
        Get
            Return _realObject.AnalyseIntervallModus
        End Get
        Set(ByVal value As obdeDor.AnalyseIntervallModus)
            _realObject.AnalyseIntervallModus = value
        End Set
    End Property

    Public Property sAnalyseIntervallModus() As String Implements obdeDor.abaAnalysenMerkmalKto.sAnalyseIntervallModus
        Get
            ' The three known modes map to fixed texts. Any other stored value throws
            ' ArgumentOutOfRangeException, for example a number set through lAnalyseIntervallModus
            ' that matches none of them.
            If _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusAnzahl Then
                Return "Anzahl"
            ElseIf _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusTage Then
                Return "Tage"
            ElseIf _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusStunden Then
                Return "Stunden"
            Else
                Throw New ArgumentOutOfRangeException(String.Format("AnalyseIntervallModus '{0}' nicht unterstützt", _realObject.AnalyseIntervallModus))
            End If
        End Get
        Set(ByVal value As String)
            ' Matching ignores case under the invariant culture, so "tage" or "TAGE" select
            ' modusTage. Nothing, or text with extra spaces such as "Tage ", matches no branch and
            ' throws before the mode is changed.
            If String.Equals(value, "Anzahl", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusAnzahl
            ElseIf String.Equals(value, "Tage", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusTage
            ElseIf String.Equals(value, "Stunden", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.AnalyseIntervallModus = Chargen.abaEnum.AnalyseIntervallModus.modusStunden
            Else
                Throw New ArgumentOutOfRangeException(String.Format("AnalyseIntervallModus '{0}' nicht unterstützt", value))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Like lAnalyseIntervallModus, the numeric value passes through both ways with no range check
    ''' in this wrapper.
    ''' </summary>
    Public Property lPflichtwertModus() As obdeDor.PflichtwertModus Implements obdeDor.abaAnalysenMerkmalKto.lPflichtwertModus
        Get
            Return _realObject.PflichtwertModus
        End Get
        Set(ByVal value As obdeDor.PflichtwertModus)
            _realObject.PflichtwertModus = value
        End Set
    End Property


    Public Property sPflichtwertModus() As String Implements obdeDor.abaAnalysenMerkmalKto.sPflichtwertModus
        Get
            ' The three known modes map to fixed texts, and any other stored value throws
            ' ArgumentOutOfRangeException instead of returning text.
            If _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusKeinPflichtwert Then
                Return "Kein Pflichtwert"
            ElseIf _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusPflichtwert Then
                Return "Pflichtwert"
            ElseIf _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusInToleranz Then
                Return "In Toleranz"
            Else
                Throw New ArgumentOutOfRangeException(String.Format("PflichtwertModus '{0}' nicht unterstützt", _realObject.PflichtwertModus))
            End If
        End Get
        Set(ByVal value As String)
            ' Case-insensitive, invariant-culture matching, so "in toleranz" selects
            ' modusInToleranz. The spaces must match exactly, so "KeinPflichtwert" throws and the
            ' mode stays unchanged.
            If String.Equals(value, "Kein Pflichtwert", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusKeinPflichtwert
            ElseIf String.Equals(value, "Pflichtwert", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusPflichtwert
            ElseIf String.Equals(value, "In Toleranz", StringComparison.InvariantCultureIgnoreCase) Then
                _realObject.PflichtwertModus = Chargen.abaEnum.PflichtwertModus.modusInToleranz
            Else
                Throw New ArgumentOutOfRangeException(String.Format("PflichtwertModus '{0}' nicht unterstützt", value))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Read-only, taken straight from the record. The key is computed and kept by the record, not
    ''' by this wrapper.
    ''' </summary>
    Public ReadOnly Property sCollectionKey() As String Implements obdeDor.abaAnalysenMerkmalKto.sCollectionKey
        Get
            Return _realObject.CollectionKey
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Registered for COM the same way as abaAnalysenMerkmalKto, exposing only the default interface
''' _abaAnalysenMerkmalKtoDtPr.
''' </summary>
<System.Runtime.InteropServices.ProgId("obdeDor.abaAnalysenMerkmalKtoDtPr"), System.Runtime.InteropServices.ComDefaultInterface(GetType(obdeDor._abaAnalysenMerkmalKtoDtPr)), System.Runtime.InteropServices.Guid("eb40ecc2-621e-4b80-b61c-d88dfd28f903"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class abaAnalysenMerkmalKtoDataProvider
    Implements obdeDor.abaAnalysenMerkmalKtoDtPr

    Private _realObject As Chargen.AnalysenMerkmalKtoDataProvider

    Public Sub New()
        _realObject = New Chargen.AnalysenMerkmalKtoDataProvider()
    End Sub

    Public Sub New(ByVal realObject As Chargen.AnalysenMerkmalKtoDataProvider)
        _realObject = realObject
    End Sub

    ''' <summary>
    ''' Returns the wrapped Chargen provider for .NET code that needs it.
    ''' </summary>
    Public Function GetRealObject() As Chargen.AnalysenMerkmalKtoDataProvider
        Return _realObject
    End Function

    Public Sub DeleteKtoMerkmal(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmal As obdeDor.abaAnalysenMerkmalKto) Implements obdeDor.abaAnalysenMerkmalKtoDtPr.DeleteKtoMerkmal
        ' Each COM argument is cast to its concrete wrapper and unwrapped before the shared
        ' Chargen method runs. An object from another implementation therefore fails with
        ' InvalidCastException before anything is deleted.
        Chargen.AnalysenMerkmalKtoDataProvider.DeleteKtoMerkmal(CType(oMan, Mandant).GetRealObject, CType(oKtoMerkmal, abaAnalysenMerkmalKto).GetRealObject())
    End Sub

    Public Sub DeleteKtoMerkmale(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmale As obdeDor.abaAnalysenMerkmaleKto) Implements obdeDor.abaAnalysenMerkmalKtoDtPr.DeleteKtoMerkmale
        ' oKtoMerkmale must be the concrete abaAnalysenMerkmaleKto wrapper, whose real collection
        ' is handed on whole to the shared delete.
        Chargen.AnalysenMerkmalKtoDataProvider.DeleteKtoMerkmale(CType(oMan, Mandant).GetRealObject, CType(oKtoMerkmale, abaAnalysenMerkmaleKto).GetRealObject())
    End Sub

    Public Sub SaveKtoMerkmal(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmal As obdeDor.abaAnalysenMerkmalKto) Implements obdeDor.abaAnalysenMerkmalKtoDtPr.SaveKtoMerkmal
        ' The record behind the wrapper is saved. Because COM callers and this wrapper share that
        ' record, any state the save writes back onto it is visible through the same wrapper.
        Chargen.AnalysenMerkmalKtoDataProvider.SaveKtoMerkmal(CType(oMan, Mandant).GetRealObject, CType(oKtoMerkmal, abaAnalysenMerkmalKto).GetRealObject())
    End Sub

    Public Sub SaveKtoMerkmale(ByVal oMan As OLSysIInterop90.Mandant, ByVal oKtoMerkmale As obdeDor.abaAnalysenMerkmaleKto) Implements obdeDor.abaAnalysenMerkmalKtoDtPr.SaveKtoMerkmale
        ' The same unwrapping as the single save, applied to the concrete abaAnalysenMerkmaleKto
        ' collection wrapper.
        Chargen.AnalysenMerkmalKtoDataProvider.SaveKtoMerkmale(CType(oMan, Mandant).GetRealObject, CType(oKtoMerkmale, abaAnalysenMerkmaleKto).GetRealObject())
    End Sub

    Public Function LoadKontoMerkmal(ByVal man As OLSysIInterop90.Mandant, ByVal lID As Integer) As obdeDor.abaAnalysenMerkmalKto Implements obdeDor.abaAnalysenMerkmalKtoDtPr.LoadKontoMerkmal
        Dim result As Chargen.abaAnalysenMerkmalKto = Chargen.AnalysenMerkmalKtoDataProvider.LoadKontoMerkmal(CType(man, Mandant).GetRealObject, lID)
        ' The Chargen loader's Nothing is passed on as Nothing, so COM callers must test the
        ' result. A found record is wrapped in a new abaAnalysenMerkmalKto that shares it.
        If result Is Nothing Then
            Return Nothing
        Else
            Return New abaAnalysenMerkmalKto(result)
        End If
    End Function

    Public Function gsKtoMerkmaleClause(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKtoGruppe As String, ByVal sKto As String, ByVal sArtikelGruppe As String, ByVal sArtikel As String, ByVal lAuspraegungId As Integer, ByVal bOhnePlatzhalter As Boolean, Optional ByVal sTableName As String = "") As String Implements obdeDor.abaAnalysenMerkmalKtoDtPr.gsKtoMerkmaleClause
        ' The five string arguments, including the optional table name, pass through HandleString
        ' first. The id and the placeholder flag go through unchanged.
        COMInteropHelper.HandleString(sKtoGruppe)
        COMInteropHelper.HandleString(sKto)
        COMInteropHelper.HandleString(sArtikelGruppe)
        COMInteropHelper.HandleString(sArtikel)
        COMInteropHelper.HandleString(sTableName)
        ' Assigning to the function name sets the return value. The clause text comes entirely
        ' from Chargen.AnalysenMerkmalKtoSql.KtoMerkmaleClause, evaluated with the Mandant's real
        ' object.
        gsKtoMerkmaleClause = Chargen.AnalysenMerkmalKtoSql.KtoMerkmaleClause(CType(oMan, Mandant).GetRealObject, sKtoGruppe, sKto, sArtikelGruppe, sArtikel, lAuspraegungId, bOhnePlatzhalter, sTableName)
    End Function
End Class

End Namespace
