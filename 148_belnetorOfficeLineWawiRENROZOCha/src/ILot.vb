' Exposes a single Lot to COM clients, with each property reading from or writing to the wrapped
' Lot. String setters first hand the value to COMInteropHelper.HandleString, while Date and
' Integer setters assign directly. The wrapped Lot is reachable through GetRealObject, which is
' how the XML helper's ImportLot and the lot collection's Add unwrap an ILot. Clone and
' SchemaInstances return new wrappers around objects taken from the Lot.
Imports System.Xml
Imports Renlarex.Core.Tools

''' <summary>
''' Interop Model Klasse für Lot.
''' Bereitstellung als .NET - COM Objekt für den use in Unmanaged C++ oder Programmen mit COM-Schnittstelle
''' </summary>
''' <remarks> </remarks>
<System.Runtime.InteropServices.ProgId("dalveVo.ILot"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(dalveVo._ILot)), _
System.Runtime.InteropServices.Guid("a69bf0ce-c386-4d0a-96f8-e7c4fce180bc")> _
Public Class ILot
    Implements dalveVo.ILot

#Region " Private Variables "

    ''' <summary>
    ''' Only assigned in the constructors; the constructor that takes a Lot stores that reference,
    ''' so edits through this wrapper reach every other holder of the same Lot.
    ''' </summary>
    Private _realobject As Lot

#End Region

#Region " Constructor / Destructor "

    ''' <summary>
    ''' Standardkonstruktor.
    ''' </summary>
    ''' <remarks>
    ''' Das zugehörige XMlElement wird neu erstellt.
    ''' </remarks>
    Public Sub New()
        _realobject = New Lot()
    End Sub

    ''' <summary>
    ''' Basiskonstruktor.
    ''' </summary>
    ''' <remarks> </remarks>
    Public Sub New(ByVal realObject As Lot)
        _realobject = realObject
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the wrapped Lot itself, so callers that unwrap an ILot work on the same data the COM
    ''' client edits.
    ''' </summary>
    Public ReadOnly Property GetRealObject As Lot
        Get
            Return _realobject
        End Get
    End Property

    ''' <summary>
    ''' Bezeichnung des Artikels
    ''' </summary>
    Public Property ArtikelBezeichnung As String Implements dalveVo._ILot.ArtikelBezeichnung
        Get
            ' Reads the Lot's ProductName, the same member behind the ProductName property:
            ' setting ArtikelBezeichnung to "Wurst" makes ProductName return "Wurst" as well.
            Return _realobject.ProductName
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.ProductName = value
        End Set
    End Property

    ''' <summary>
    ''' Artikelnummer des Artikels
    ''' </summary>
    Public Property Artikelnummer As String Implements dalveVo._ILot.Artikelnummer
        Get
            Return _realobject.Artikelnummer
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.Artikelnummer = value
        End Set
    End Property

    ''' <summary>
    ''' Mindesthaltbarkeitsdatum der Charge
    ''' </summary>
    Public Property BestBeforeDate As Date Implements dalveVo._ILot.BestBeforeDate
        Get
            ' Passed through unchanged in both directions; unlike the string properties, no
            ' HandleString call is made.
            Return _realobject.BestBeforeDate
        End Get
        Set(value As Date)
            _realobject.BestBeforeDate = value
        End Set
    End Property

    ''' <summary>
    ''' Bessere Chargenkennung
    ''' </summary>
    Public Property Charge As String Implements dalveVo._ILot.Charge
        Get
            Return _realobject.Charge
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.Charge = value
        End Set
    End Property

    ''' <summary>
    ''' Zugnummer bzw. Transaktionsnummer (optional) des Chargentransfers
    ''' </summary>
    Public Property ContractNumber As String Implements dalveVo._ILot.ContractNumber
        Get
            Return _realobject.ContractNumber
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.ContractNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Chargenkennung ((TraceabilityInfo.TransferLot_OEF.LotNo)) und  Chargenkennung des Wareneingangs (Material.ID / WE_Charge.LotNo)
    ''' </summary>
    Public Property LotNo As String Implements dalveVo._ILot.LotNo
        Get
            Return _realobject.LotNo
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.LotNo = value
        End Set
    End Property

    ''' <summary>
    ''' No conversion or range check happens here; any Integer the caller sets reaches the Lot as it
    ''' is.
    ''' </summary>
    Public Property PosType As Integer Implements dalveVo._ILot.PosType
        Get
            Return _realobject.PosType
        End Get
        Set(value As Integer)
            _realobject.PosType = value
        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung des Produkts 
    ''' </summary>
    Public Property ProductName As String Implements dalveVo._ILot.ProductName
        Get
            ' Shares the Lot's ProductName with ArtikelBezeichnung, so the two properties always
            ' read the same value and the last setter wins.
            Return _realobject.ProductName
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.ProductName = value
        End Set
    End Property

    ''' <summary>
    ''' Artikelnummer des Produkts 
    ''' </summary>
    Public Property ProductNumber As String Implements dalveVo._ILot.ProductNumber
        Get
            Return _realobject.ProductNumber
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.ProductNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Status
    ''' </summary>
    Public Property Status As String Implements dalveVo._ILot.Status
        Get
            Return _realobject.Status
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.Status = value
        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung des Artikels des Wareneingangs
    ''' </summary>
    Public Property WEArtikelBezeichnung As String Implements dalveVo._ILot.WEArtikelBezeichnung
        Get
            Return _realobject.WEArtikelBezeichnung
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.WEArtikelBezeichnung = value
        End Set
    End Property

    ''' <summary>
    ''' Artikelnummer des Artikels des Wareneingangs
    ''' </summary>
    Public Property WEArtikelnummer As String Implements dalveVo._ILot.WEArtikelnummer
        Get
            Return _realobject.WEArtikelnummer
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.WEArtikelnummer = value
        End Set
    End Property

    ''' <summary>
    ''' (Interne) Chargenkennung des Wareneingangs (Material.ID / WE_Charge.LotNo)
    ''' </summary>
    Public Property WECharge As String Implements dalveVo._ILot.WECharge
        Get
            Return _realobject.WECharge
        End Get
        Set(value As String)
            COMInteropHelper.HandleString(value)
            _realobject.WECharge = value
        End Set
    End Property

#End Region

#Region " Functions "

    ''' <summary>
    ''' Erstellt eine Kopie der Lot-Instanz
    ''' </summary>
    ''' <returns>Eine Kopie der Lot-Instanz.</returns>
    Public Function Clone() As dalveVo.ILot Implements dalveVo._ILot.Clone
        ' The result is a separate ILot wrapper around the Lot returned by Lot.Clone, not this
        ' wrapper or its Lot.
        Return New ILot(_realobject.Clone)
    End Function

#End Region

    ''' <summary>
    ''' Creates a new ISchemaInstances wrapper around the Lot's FleischAttributes on every read, so
    ''' two reads return different COM objects.
    ''' </summary>
    Public ReadOnly Property SchemaInstances As dalveVo.ISchemaInstances Implements dalveVo._ILot.SchemaInstances
        Get
            Return New ISchemaInstances(_realobject.FleischAttributes)
        End Get
    End Property

    ''' <summary>
    ''' Integer pass-through without HandleString, handled the same way as WEAuspraegungId below.
    ''' </summary>
    Public Property AuspraegungId As Integer Implements dalveVo._ILot.AuspraegungId
        Get
            Return _realobject.AuspraegungId
        End Get
        Set(value As Integer)
            _realobject.AuspraegungId = value
        End Set
    End Property

    Public Property WEAuspraegungId As Integer Implements dalveVo._ILot.WEAuspraegungId
        Get
            Return _realobject.WEAuspraegungId
        End Get
        Set(value As Integer)
            _realobject.WEAuspraegungId = value
        End Set
    End Property
End Class
