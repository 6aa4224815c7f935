' Carries the state of one import run for the code working on it: the importer doing the work, an
' optional UI entity item and recordset, a shared error collector, and flags for done and cancel.
' It extends the engine's context type and only stores and returns these values, except that
' Errors creates a collector on first use when none was passed in. Which constructor is used
' decides which fields start out as Nothing.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic

Public Class GarritixContextUIAdressImporter
    Inherits Renlarex.OfficeLine.Engine.GarritixContextEngine

#Region "member variables"
    Private _errors As ApplicationStateInfo
    Private _adressImporter As BusinessLogic.AdressImporter
    Private _rsUI As IGenericRecordset
    Private _uiEntityItem As UiEntityItem
    Private _done As Boolean
    Private _cancel As Boolean
    Private _supportsCancel As Boolean
#End Region

#Region "constructor"

    Public Sub New(ByVal adressImporter As BusinessLogic.AdressImporter, ByVal errors As ApplicationStateInfo)
        _adressImporter = adressImporter
        _errors = errors
    End Sub

    ''' <summary>
    ''' Wraps the raw entity item in a new UiEntityItem with an empty second argument; when
    ''' entityItem is Nothing the wrapper stays Nothing. SupportsCancel stays False here and in the
    ''' first constructor.
    ''' </summary>
    Public Sub New(ByVal adressImporter As BusinessLogic.AdressImporter, ByVal entityItem As Renlarex.OfficeLine.Data.Entities.EntityItem, ByVal rsUI As Renlarex.OfficeLine.Data.IGenericRecordset, ByVal errors As ApplicationStateInfo)
        _adressImporter = adressImporter
        If Not entityItem Is Nothing Then
            _uiEntityItem = New UiEntityItem(entityItem, "")
        End If
        _rsUI = rsUI
        _errors = errors
    End Sub

    Public Sub New(ByVal adressImporter As BusinessLogic.AdressImporter, ByVal uiEntityItem As UiEntityItem, ByVal rsUI As IGenericRecordset, ByVal supportsCancel As Boolean, ByVal errors As ApplicationStateInfo)
        _adressImporter = adressImporter
        _uiEntityItem = uiEntityItem
        _rsUI = rsUI
        _errors = errors
        _supportsCancel = supportsCancel
    End Sub
#End Region

#Region "properties"
    ''' <summary>
    ''' Only stored: nothing in this class reads Cancel or Done, so acting on them is up to the code
    ''' holding this context.
    ''' </summary>
    Public Property Cancel As Boolean
        Get
            Return _cancel
        End Get
        Set(value As Boolean)
            _cancel = value
        End Set
    End Property

    Public Property SupportsCancel() As Boolean
        Get
            Return _supportsCancel
        End Get
        Set(value As Boolean)
            _supportsCancel = value
        End Set
    End Property

    Public Property Done() As Boolean
        Get
            Return _done
        End Get
        Set(value As Boolean)
            _done = value
        End Set
    End Property

    Public ReadOnly Property AdressImporter() As BusinessLogic.AdressImporter
        Get
            Return _adressImporter
        End Get
    End Property

    Public Property UiEntityItem() As UiEntityItem
        Get
            Return _uiEntityItem
        End Get
        Set(value As UiEntityItem)
            _uiEntityItem = value
        End Set
    End Property

    ''' <summary>
    ''' Reads through the wrapper, so UiEntityItem must be set first; after the first constructor,
    ''' or the second with a Nothing entityItem, it is not.
    ''' </summary>
    Public ReadOnly Property EntityItem() As Renlarex.OfficeLine.Data.Entities.EntityItem
        Get
            Return _uiEntityItem.EntityItem
        End Get
    End Property

    Public ReadOnly Property RsUI() As IGenericRecordset
        Get
            Return _rsUI
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing: a missing collector is created on first access and kept, so later
    ''' calls share the same instance.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

#End Region

End Class
