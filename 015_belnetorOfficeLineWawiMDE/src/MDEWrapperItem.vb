''' <summary>
''' Pairs an arbitrary item object with the MdeBelegPosition and MdePositionReferenz given to the
''' constructor, plus a free-form Tag string that starts empty; the three links are public fields
''' and can be reassigned afterwards.
''' </summary>
Public Class MDEWrapperItem


#Region "Declarations, Properties"

	Private Const MODULNAME As String = "MdeWrapperItem"
	Private _tag As String = String.Empty

	Public Parent As MdeBelegPosition
       Public ParentSub As MdePositionReferenz
	Public Item As Object

#End Region

#Region "Public Properties"

	Public Property Tag() As String
		Get
			Return _tag
		End Get
		Set(ByVal Value As String)
			_tag = Value
		End Set
	End Property

#End Region

#Region "Constructor"

       Public Sub New(ByVal itemObject As Object, ByVal parentObject As MdeBelegPosition, ByVal parentSubObject As MdePositionReferenz)
           Item = itemObject
           Parent = parentObject
           ParentSub = parentSubObject
       End Sub

#End Region


   End Class
