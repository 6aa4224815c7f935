''' <summary>
''' Builds a new ChargenEintrag holding the BestandsHandle, Charge and Menge of the given entry. The
''' generic overload creates an object of its argument's type through the New constraint, while the
''' other always returns a plain ChargenEintrag.
''' </summary>
Public Class ChargenEintragExtensions
	''' <summary>
	''' Erzeugt eine Kopie des Chargeneintrags
	''' </summary>
	''' <returns></returns>
	Public Shared Function Clone(Of T As {Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, New})(aCharge As T) As T
		Dim CloneCharge As New T
		CloneCharge.BestandsHandle = aCharge.BestandsHandle
		CloneCharge.Charge = aCharge.Charge
		CloneCharge.Menge = aCharge.Menge
		Return CloneCharge
	End Function
	Public Shared Function Clone(aCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
		Dim CloneCharge As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
		CloneCharge.BestandsHandle = aCharge.BestandsHandle
		CloneCharge.Charge = aCharge.Charge
		CloneCharge.Menge = aCharge.Menge
		Return CloneCharge
	End Function
End Class
