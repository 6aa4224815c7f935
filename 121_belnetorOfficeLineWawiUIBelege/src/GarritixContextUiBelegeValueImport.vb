' Carries one column value through an import handler: CurrentValue reads the column live from the
' UI recordset, and a handler may set NewValue, which raises IsNewValueDirty when the value really
' changes. The Cancel, Done and SupportsCancel flags pass decisions back to the caller. Errors is
' created lazily.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Basic

''' <summary>
''' GARRITIX context for importing a single column value. The handler reads CurrentValue and may
''' propose NewValue.
''' </summary>
Public Class GarritixContextUiBelegeValueImport
	Inherits GarritixContextEngine

	''' <summary>
	''' This constructor leaves the column name and recordset as Nothing, so CurrentValue can only
	''' be read after the five-argument constructor.
	''' </summary>
	Public Sub New(ByVal belegImporter As BusinessLogic.BelegImporter, ByVal errors As ApplicationStateInfo)
		MyBase.new()
		Me._belegImporter = belegImporter
		Me._errors = errors
	End Sub

	Public Sub New(ByVal belegImporter As BusinessLogic.BelegImporter, ByVal columnName As String, ByVal rsUi As IGenericRecordset, ByVal supportsCancel As Boolean, ByVal errors As ApplicationStateInfo)
		MyBase.new()
		Me._belegImporter = belegImporter
		Me._columnName = columnName
		Me._rsUi = rsUi
		Me._errors = errors
		Me._supportsCancel = supportsCancel
	End Sub

	Private _belegImporter As BusinessLogic.BelegImporter
	Private _errors As ApplicationStateInfo
	Private _rsUi As IGenericRecordset
	Private _done As Boolean
	Private _cancel As Boolean
	Private _supportsCancel As Boolean
	Private _columnName As String
	Private _newValue As Object = Nothing
	Private _isNewValueDirty As Boolean

	Public Property Cancel() As Boolean
		Get
			Return _cancel
		End Get
		Set(ByVal value As Boolean)
			_cancel = value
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
		Set(ByVal value As Boolean)
			_done = value
		End Set
	End Property

	Public ReadOnly Property BelegImporter() As BusinessLogic.BelegImporter
		Get
			Return Me._belegImporter
		End Get
	End Property

	Public ReadOnly Property IsNewValueDirty() As Boolean
		Get
			Return Me._isNewValueDirty
		End Get
	End Property

	Public Property NewValue() As Object
		Get
			Return Me._newValue
		End Get
		Set(ByVal value As Object)
			' A change is ignored when it is the same reference, or when both values are
			' non-Nothing and give equal ToString text. Example: the current value is the string
			' "5" and the handler sets the Integer 5: nothing is stored and the dirty flag keeps
			' its state. Setting Nothing over a non-Nothing value stores it and marks the value
			' dirty. Nothing in this class resets the flag.
			If Object.ReferenceEquals(value, Me._newValue) Then Return
			If value IsNot Nothing AndAlso Me._newValue IsNot Nothing Then
				If String.Equals(value.ToString(), Me._newValue.ToString()) Then Return
			End If
			Me._newValue = value
			Me._isNewValueDirty = True
		End Set
	End Property

	Public ReadOnly Property CurrentValue() As Object
		Get
			' The value is read from the recordset on every call, so it reflects any change made
			' to the record since the context was built.
			Return Me._rsUi.GetValue(Me._columnName)
		End Get
	End Property

	Public ReadOnly Property ColumnName() As String
		Get
			Return Me._columnName
		End Get
	End Property

	Public ReadOnly Property RsUi() As IGenericRecordset
		Get
			Return _rsUi
		End Get
	End Property

	Public ReadOnly Property Errors() As ApplicationStateInfo
		Get
			' The first read creates and keeps a collector when none was passed, so handlers can
			' always record errors here.
			If Me._errors Is Nothing Then
				Me._errors = New ApplicationStateInfo()
			End If
			Return _errors
		End Get
	End Property

End Class
