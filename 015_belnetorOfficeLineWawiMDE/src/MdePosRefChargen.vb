''' <summary>
''' Holds MdePositionRefCh items under a fresh random GUID key per call, so a key never finds an
''' item again, and the -1 threshold keeps no lookup dictionary. ContainsCharge scans the items one
''' by one, and ToChargenEintragCollection converts them in index order.
''' </summary>
Public Class MdePosRefChargen
	Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdePositionRefCh)

	Public Sub New()
		MyBase.New(Nothing, -1)
	End Sub

	Protected Overrides Function GetKeyForItem(ByVal item As MdePositionRefCh) As String
		Return Guid.NewGuid().ToString()
	End Function

	Public Function ContainsCharge(ByVal charge As String) As Boolean
		For Each positionRefCH As MdePositionRefCh In Me
			If positionRefCH.Charge = charge Then
				Return True
			End If
		Next
		Return False
	End Function

	Public Function ToChargenEintragCollection() As LagerEngine.ChargenEintragCollection
		Dim ret As New LagerEngine.ChargenEintragCollection
		Dim i As Integer
		For i = 0 To Count - 1
			ret.Add(Me.Item(i).ToChargenEintrag())
		Next
		Return ret
	End Function
End Class
