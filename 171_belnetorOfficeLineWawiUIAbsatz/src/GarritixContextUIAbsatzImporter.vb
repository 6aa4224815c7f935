' Carries the state of one import step between the absatz importer and the handlers it calls. That
' state is the importer, the current entity wrapped in a UiEntityItem, the import recordset, an
' error collector and the Done, Cancel and SupportsCancel flags. The class only stores these
' values and sets none of the flags itself, so their meaning lies with the code that reads them.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
''' <summary>
''' Context handed to GARRITIX handlers during an import. It carries the importer, the current entity,
''' the import recordset, collected errors and the done and cancel flags.
''' </summary>
Public Class GarritixContextUIAbsatzImporter
    Inherits GarritixContextEngine
    Private _errors As ApplicationStateInfo
    Private _absatzImporter As BusinessLogic.AbsatzImporter
    Private _rsUi As IGenericRecordset
    Private _uiEntityItem As UiEntityItem
    Private _done As Boolean
    Private _cancel As Boolean
    Private _supportsCancel As Boolean

    ''' <summary>
    ''' Konstruktor für Sammelimport
    ''' </summary>
    ''' <param name="absatzImporter"></param>
    ''' <param name="errors"></param>
    Public Sub New(ByVal absatzImporter As BusinessLogic.AbsatzImporter, ByVal errors As ApplicationStateInfo)
        _absatzImporter = absatzImporter
        _errors = errors
    End Sub

    ''' <summary>
    ''' Wraps a plain EntityItem with an empty second argument; a null entityItem leaves
    ''' UiEntityItem unset, and SupportsCancel stays False.
    ''' </summary>
    Public Sub New(ByVal absatzImporter As BusinessLogic.AbsatzImporter, ByVal entityItem As EntityItem, ByVal rsUi As IGenericRecordset, ByVal errors As ApplicationStateInfo)
        _absatzImporter = absatzImporter
        If entityItem IsNot Nothing Then
            _uiEntityItem = New UiEntityItem(entityItem, "")
        End If
        _rsUi = rsUi
        _errors = errors
    End Sub

    Public Sub New(ByVal absatzImporter As BusinessLogic.AbsatzImporter, ByVal uiEntityItem As UiEntityItem, ByVal rsUi As IGenericRecordset, ByVal supportsCancel As Boolean, ByVal errors As ApplicationStateInfo)
        _absatzImporter = absatzImporter
        _uiEntityItem = uiEntityItem
        _rsUi = rsUi
        _errors = errors
        _supportsCancel = supportsCancel
    End Sub

    Public Property Cancel() As Boolean
        Get
            Return _cancel
        End Get
        Set(ByVal Value As Boolean)
            _cancel = Value
        End Set
    End Property

    Public Property SupportsCancel() As Boolean
        Get
            Return _supportsCancel
        End Get
        Set(ByVal value As Boolean)
            _supportsCancel = value
        End Set
    End Property

    Public Property Done() As Boolean
        Get
            Return _done
        End Get
        Set(ByVal Value As Boolean)
            _done = Value
        End Set
    End Property
    Public ReadOnly Property AbsatzImporter() As BusinessLogic.AbsatzImporter
        Get
            Return _absatzImporter
        End Get
    End Property

    Public Property UiEntityItem() As UiEntityItem
        Get
            Return _uiEntityItem
        End Get
        Set(ByVal value As UiEntityItem)
            _uiEntityItem = value
        End Set
    End Property

    ''' <summary>
    ''' Requires UiEntityItem to be set; while it is Nothing, this getter throws
    ''' NullReferenceException.
    ''' </summary>
    Public ReadOnly Property EntityItem() As EntityItem
        Get
            Return _uiEntityItem.EntityItem
        End Get
    End Property

    Public ReadOnly Property RsUi() As IGenericRecordset
        Get
            Return _rsUi
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty collector on first read if none was passed, so handlers can always append
    ''' to it; that collector then exists only in this context, so the caller must read it back
    ''' through this property.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property
End Class
