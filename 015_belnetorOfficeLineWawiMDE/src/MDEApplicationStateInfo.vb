' Extends ApplicationStateInfo so that errors recorded on a child object also land on its chain of
' parents. The AppendError and AppendErrorWithSource overloads first forward the error to the
' parent with this object's prefix in front of the description, which recurses up to the root, and
' then record the unprefixed text locally. The parent is fixed at construction, and the prefix can
' be replaced through its setter.
Imports Renlarex.OfficeLine.Shared

Public Class MDEApplicationStateInfo
	Inherits ApplicationStateInfo

	Private _parent As MDEApplicationStateInfo
	Private _parentErrorPrefix As String

	Public ReadOnly Property Parent As MDEApplicationStateInfo
		Get
			Return _parent
		End Get
	End Property

	Public Property ParentErrorPrefix As String
		Get
			Return _parentErrorPrefix
		End Get
		Set(value As String)
			' The setter stores the value as given, without the ": " suffix that the constructor
			' adds.
			_parentErrorPrefix = value
		End Set
	End Property

	Public Sub New(parent As MDEApplicationStateInfo, parentErrorPrefix As String)
		_parent = parent
		If Not String.IsNullOrEmpty(parentErrorPrefix) Then
			' A prefix of "Pos 3" becomes "Pos 3: ", so a child error "Menge fehlt" reaches the
			' parent as "Pos 3: Menge fehlt". A null or empty prefix leaves the field Nothing,
			' which String.Format renders as no text.
			_parentErrorPrefix = String.Format("{0}: ", parentErrorPrefix)
		End If
	End Sub

#Region "ApplicationStateInfo Memberadjustments"

	''' <summary>
	''' Overloads with the base signature hides the base member, so a caller that holds this object
	''' as ApplicationStateInfo reaches the base method and nothing is forwarded to the parent.
	''' </summary>
	Public Overloads Function AppendError(ByVal number As Integer, _
		ByVal description As String, ByVal ParamArray descriptionArgs() As Object) As ApplicationStateInfoItem
		If _parent IsNot Nothing Then
			' recursive for parents to keep child error text prefix
			_parent.AppendError(number, String.Format("{0}{1}", _parentErrorPrefix, description), _
								descriptionArgs)
		End If
		Return MyBase.AppendError(number, description, descriptionArgs)
	End Function

	Public Overloads Function AppendErrorWithSource(ByVal number As Integer, _
					ByVal description As String, ByVal source As String, _
					ByVal ParamArray descriptionArgs() As Object) As ApplicationStateInfoItem
		If _parent IsNot Nothing Then
			_parent.AppendErrorWithSource(number, String.Format("{0}{1}", _parentErrorPrefix, description), source, _
								descriptionArgs)
		End If
		Return MyBase.AppendErrorWithSource(number, description, source, descriptionArgs)
	End Function

#End Region

End Class
