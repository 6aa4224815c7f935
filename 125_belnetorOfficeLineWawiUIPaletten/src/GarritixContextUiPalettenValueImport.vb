' Carries the state of one value being imported into a palette column. It holds the
' PalettenImporter, an error collector, the recordset and column being read, a proposed
' replacement value with a dirty flag, and Cancel and Done flags that other code sets and reads.
' The short constructor leaves the recordset and column unset, so CurrentValue can only be read on
' an instance built with the longer constructor.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Paletten.BusinessLogic

Partial Public Class GarritixContextUiPalettenValueImport
    Inherits GarritixContextEngine

    Private ReadOnly _palettenImporter As PalettenImporter

    Private _errors As ApplicationStateInfo

    Private _rsUi As IGenericRecordset

    Private _done As Boolean

    Private _cancel As Boolean

    Private _supportsCancel As Boolean

    Private ReadOnly _columnName As String

    Private _newValue As Object = Nothing
    Private _isNewValueDirty As Boolean

    Public Sub New(palettenImporter As PalettenImporter, errors As ApplicationStateInfo)
        _palettenImporter = palettenImporter
        _errors = errors
    End Sub

    Public Sub New(palettenImporter As PalettenImporter, columnName As String, rsUi As IGenericRecordset, supportsCancel As Boolean, errors As ApplicationStateInfo)
        _palettenImporter = palettenImporter
        _columnName = columnName
        _rsUi = rsUi
        _errors = errors
        _supportsCancel = supportsCancel
    End Sub

    Public Property Cancel() As Boolean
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

    Public ReadOnly Property PalettenImporter() As PalettenImporter
        Get
            Return _palettenImporter
        End Get
    End Property

    Public ReadOnly Property IsNewValueDirty() As Boolean
        Get
            Return _isNewValueDirty
        End Get
    End Property

    Public Property NewValue() As Object
        Get
            Return _newValue
        End Get
        Set(value As Object)
            ' A set counts as a change only when the value differs. The same reference, or two
            ' non-null values with equal ToString, is ignored. For example, setting "5" over
            ' Integer 5 leaves IsNewValueDirty unchanged, while setting Nothing over 5 marks it
            ' dirty.
            If ReferenceEquals(value, _newValue) Then
                Return
            End If

            If value IsNot Nothing Then
                If _newValue IsNot Nothing Then
                    ' This is an ordinal, case-sensitive comparison, so "abc" replacing "ABC"
                    ' counts as a change.
                    If String.Equals(value.ToString(), _newValue.ToString()) Then
                        Return
                    End If
                End If
            End If

            _newValue = value
            ' Nothing in this class resets the flag to False, so it stays set after the first
            ' change.
            _isNewValueDirty = True
        End Set
    End Property

    Public ReadOnly Property CurrentValue() As Object
        Get
            Return _rsUi.GetValue(_columnName)
        End Get
    End Property

    Public ReadOnly Property ColumnName() As String
        Get
            Return _columnName
        End Get
    End Property

    Public ReadOnly Property RsUi() As IGenericRecordset
        Get
            Return _rsUi
        End Get
    End Property

    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            ' The collector is created on first access when Nothing was passed in, so callers
            ' always receive a usable instance.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If

            Return _errors
        End Get
    End Property

End Class
