' Holds what a document-import handler needs: a post importer, an optional UI recordset, an error
' collector, and three flags (Cancel, Done, SupportsCancel) that the caller and the handler read
' and set. The short constructor leaves RsUi as Nothing and SupportsCancel False. The
' four-argument constructor fills everything. Errors is never Nothing when read.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Basic

''' <summary>
''' GARRITIX context for importing a document: it holds the importer, the UI recordset and the
''' Cancel, Done and SupportsCancel flags.
''' </summary>
Public Class GarritixContextUiBelegeImportBeleg
	Inherits GarritixContextEngine

	''' <summary>
	''' After this constructor RsUi returns Nothing, so a handler must check it before touching the
	''' recordset.
	''' </summary>
	Public Sub New(ByVal postImporter As BusinessLogic.PostImporter, ByVal errors As ApplicationStateInfo)
		MyBase.new()
		_postImporter = postImporter
		_errors = errors
	End Sub

	Public Sub New(ByVal postImporter As BusinessLogic.PostImporter, ByVal rsUi As IGenericRecordset, ByVal supportsCancel As Boolean, ByVal errors As ApplicationStateInfo)
		MyBase.new()
		_postImporter = postImporter
		_rsUi = rsUi
		_errors = errors
		_supportsCancel = supportsCancel
	End Sub

	Private _postImporter As BusinessLogic.PostImporter
	Private _errors As ApplicationStateInfo
	Private _rsUi As IGenericRecordset
	Private _done As Boolean
	Private _cancel As Boolean
	Private _supportsCancel As Boolean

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

	Public ReadOnly Property PostImporter() As BusinessLogic.PostImporter
		Get
			Return _postImporter
		End Get
	End Property

	Public ReadOnly Property RsUi() As IGenericRecordset
		Get
			Return _rsUi
		End Get
	End Property

	Public ReadOnly Property Errors() As ApplicationStateInfo
		Get
			' When the constructor got Nothing, an error collector is created on first read and
			' kept, so every later read returns the same object; it is tied to no outside
			' collection.
			If Me._errors Is Nothing Then
				Me._errors = New ApplicationStateInfo()
			End If
			Return _errors
		End Get
	End Property

End Class
