' Holds one record with hierarchy ids, packaging counts and quantities kept as strings, a
' Mengenart code that starts at -1, a serial number, an SSCC code and two Fehler fields, plus
' user-defined fields; a list type stores copies. The caller fills an instance and passes it to
' the list's Add, which copies every typed field into a new instance, so the caller may clear and
' reuse its own. The user-defined field collection is shared between source and copy, and clear
' replaces rather than empties it, so a stored copy keeps its values.
Imports System
Imports Renlarex.OfficeLine.Engine
<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL190

#Region "Felder"
    Private _mIL_Belegezaehler As Int16
    Private _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' Both hierarchy ids are plain strings; nothing here checks that HierarchieStammID names an
    ''' existing HierarchieID.
    ''' </summary>
    Private _mIL_HierarchieID As String = String.Empty
    Private _mIL_HierarchieStammID As String = String.Empty
    ''' <summary>
    ''' This and the quantity fields up to Mengeneinheit are strings, so values are carried as
    ''' given, with no numeric parsing or range check in this class; empty string is their cleared
    ''' value.
    ''' </summary>
    Private _mIL_AnzahlPackstuecke As String = String.Empty
    Private _mIL_VerpackungsartBezeichnung As String = String.Empty
    Private _mIL_Mengebestellt As String = String.Empty
    Private _mIL_MengeproVerpackung As String = String.Empty
    Private _mIL_AnzahlVerbraucherHandelseinheit As String = String.Empty
    Private _mIL_Mengeneinheit As String = String.Empty
    ''' <summary>
    ''' Starts at -1 and clear sets it back to -1, so a fresh or cleared record reads -1 rather than
    ''' 0.
    ''' </summary>
    Private _mIL_Mengenart As Int16 = -1
    Private _mIL_Seriennummer As String = String.Empty
    Private _mIL_SSCCCode As String = String.Empty
    Private _mIL_Fehlernummer As Integer
    Private _mIL_Fehlertext As String = String.Empty

    ''' <summary>
    ''' Left Nothing until the UserProperties getter or clear creates it.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Restores the same values as the field initializers, including -1 for Mengenart, except that
    ''' the collection becomes a new empty object instead of Nothing.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = 0
        _mIL_VERSION = String.Empty
        _mIL_HierarchieID = String.Empty
        _mIL_HierarchieStammID = String.Empty
        _mIL_AnzahlPackstuecke = String.Empty
        _mIL_VerpackungsartBezeichnung = String.Empty
        _mIL_Mengebestellt = String.Empty
        _mIL_MengeproVerpackung = String.Empty
        _mIL_AnzahlVerbraucherHandelseinheit = String.Empty
        _mIL_Mengeneinheit = String.Empty
        _mIL_Mengenart = -1
        _mIL_Seriennummer = String.Empty
        _mIL_SSCCCode = String.Empty
        _mIL_Fehlernummer = 0
        _mIL_Fehlertext = String.Empty
        _mcolUserProperties = New UserDefinedFieldCollection()
    End Sub

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Int16 holds -32768..32767; converting a larger Integer such as 40000 throws
    ''' OverflowException at the caller.
    ''' </summary>
    Public Property IL_Belegezaehler() As Int16
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mIL_Belegezaehler = value
        End Set
    End Property

    Public Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal value As String)
            _mIL_VERSION = value
        End Set
    End Property

    Public Property IL_HierarchieID() As String
        Get
            Return _mIL_HierarchieID
        End Get
        Set(ByVal value As String)
            _mIL_HierarchieID = value
        End Set
    End Property

    Public Property IL_HierarchieStammID() As String
        Get
            Return _mIL_HierarchieStammID
        End Get
        Set(ByVal value As String)
            _mIL_HierarchieStammID = value
        End Set
    End Property
    Public Property IL_AnzahlPackstuecke() As String
        Get
            Return _mIL_AnzahlPackstuecke
        End Get
        Set(ByVal value As String)
            _mIL_AnzahlPackstuecke = value
        End Set
    End Property

    Public Property IL_VerpackungsartBezeichnung() As String
        Get
            Return _mIL_VerpackungsartBezeichnung
        End Get
        Set(ByVal value As String)
            _mIL_VerpackungsartBezeichnung = value
        End Set
    End Property

    Public Property IL_Mengebestellt() As String
        Get
            Return _mIL_Mengebestellt
        End Get
        Set(ByVal value As String)
            _mIL_Mengebestellt = value
        End Set
    End Property
    Public Property IL_MengeproVerpackung() As String
        Get
            Return _mIL_MengeproVerpackung
        End Get
        Set(ByVal value As String)
            _mIL_MengeproVerpackung = value
        End Set
    End Property
    Public Property IL_AnzahlVerbraucherHandelseinheit() As String
        Get
            Return _mIL_AnzahlVerbraucherHandelseinheit
        End Get
        Set(ByVal value As String)
            _mIL_AnzahlVerbraucherHandelseinheit = value
        End Set
    End Property
    Public Property IL_Mengeneinheit() As String
        Get
            Return _mIL_Mengeneinheit
        End Get
        Set(ByVal value As String)
            _mIL_Mengeneinheit = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores any Int16, so -1 and every other value pass through unchecked.
    ''' </summary>
    Public Property IL_Mengenart() As Int16
        Get
            Return _mIL_Mengenart
        End Get
        Set(ByVal value As Int16)
            _mIL_Mengenart = value
        End Set
    End Property
    Public Property IL_Seriennummer() As String
        Get
            Return _mIL_Seriennummer
        End Get
        Set(ByVal value As String)
            _mIL_Seriennummer = value
        End Set
    End Property
    Public Property IL_SSCCCode() As String
        Get
            Return _mIL_SSCCCode
        End Get
        Set(ByVal value As String)
            _mIL_SSCCCode = value
        End Set
    End Property
    Public Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIL_Fehlernummer = value
        End Set
    End Property

    Public Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIL_Fehlertext = value
        End Set
    End Property

    ''' <summary>
    ''' The getter creates an empty collection when none exists, so it never returns Nothing; the
    ''' setter keeps the given reference, so the passed collection stays shared.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get

            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection()
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)

            _mcolUserProperties = Nothing
            _mcolUserProperties = value

        End Set
    End Property

    ''' <summary>
    ''' Get returns DBNull.Value for a name not in the collection; Set updates only an existing
    ''' field and ignores an unknown name.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object

        Get
            Dim ret As Object = DBNull.Value

            If UserProperties.Contains(name) Then
                ret = UserProperties(name).Value

            End If

            Return ret
        End Get
        Set(ByVal value As Object)

            If UserProperties.Contains(name) Then
                UserProperties(name).Value = value

            End If
        End Set
    End Property

#End Region

End Class

<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL190col : Inherits List(Of EDI_IL190)


    ''' <summary>
    ''' Copies fifteen scalar fields into a fresh instance, so later changes to the argument do not
    ''' alter the stored item; ByRef is never used to reassign the caller's variable. This hides
    ''' List(Of T).Add, so AddRange, Insert or a base-typed reference add the instance itself. A
    ''' Nothing argument throws at the first property read.
    ''' </summary>
    Public Sub Add(ByRef ILx As EDI_IL190)
        Dim ILxx As New EDI_IL190
        ILxx.IL_Belegezaehler = ILx.IL_Belegezaehler
        ILxx.IL_VERSION = ILx.IL_VERSION
        ILxx.IL_HierarchieID = ILx.IL_HierarchieID
        ILxx.IL_HierarchieStammID = ILx.IL_HierarchieStammID
        ILxx.IL_AnzahlPackstuecke = ILx.IL_AnzahlPackstuecke
        ILxx.IL_VerpackungsartBezeichnung = ILx.IL_VerpackungsartBezeichnung
        ILxx.IL_Mengebestellt = ILx.IL_Mengebestellt
        ILxx.IL_MengeproVerpackung = ILx.IL_MengeproVerpackung
        ILxx.IL_AnzahlVerbraucherHandelseinheit = ILx.IL_AnzahlVerbraucherHandelseinheit
        ILxx.IL_Mengeneinheit = ILx.IL_Mengeneinheit
        ' A source that was never set still carries -1 here, so the copy keeps that start value
        ' instead of 0.
        ILxx.IL_Mengenart = ILx.IL_Mengenart
        ILxx.IL_Seriennummer = ILx.IL_Seriennummer
        ILxx.IL_SSCCCode = ILx.IL_SSCCCode
        ILxx.IL_Fehlernummer = ILx.IL_Fehlernummer
        ILxx.IL_Fehlertext = ILx.IL_Fehlertext
        ' Reading ILx.UserProperties creates a collection on the source if it had none; both
        ' records then hold that one object, so indexer writes on either show in both.
        ILxx.UserProperties = ILx.UserProperties
        MyBase.Add(ILxx)
    End Sub
End Class
