' Extension methods compare SeriennummernEintragCollection contents by serial number without
' regard to case, applying ToUpper on both sides. GetIntersection keeps the entries of the first
' collection whose number also appears in the second. The Substruct overloads remove matching
' entries from the first collection in place, and their two-argument forms treat missing numbers
' as errors.
Imports System
Imports System.Linq
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace Extensions
Friend Module SeriennummernEintragCollection

	'Gibt die Schnittmenge von Zwei LagerPositionen als neues LagerPositionsObjekt besczogen auf die Menge basis zurück
	<System.Runtime.CompilerServices.Extension()>
	Function GetIntersection(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection) As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
		Dim NumSerienColl As New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
		' Result order follows serienNrn, and the added entries are the objects from aSerienNrn
		' itself, not copies. A number listed twice in serienNrn is added twice.
		For Each serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag In serienNrn
			Dim NumSerienEinträge = GetIntersection(aSerienNrn, serienNr)
			If NumSerienEinträge IsNot Nothing Then
				NumSerienColl.Add(NumSerienEinträge)
			End If
		Next
		Return NumSerienColl
	End Function
	'Gibt die Schnittmenge von Zwei SeriennummernEinträgen als neues Seriennummernobjekt besczogen auf die Menge basis zurück
	<System.Runtime.CompilerServices.Extension()>
	Function GetIntersection(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag) As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag
		' Example: "ab12" matches "AB12". Only the first match is returned, or Nothing when there
		' is none.
		Return aSerienNrn.FirstOrDefault(Function(x) x.Seriennummer.ToUpper() = serienNr.Seriennummer.ToUpper())
	End Function
	<System.Runtime.CompilerServices.Extension()>
	Sub Substruct(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag)
		' Strict form: a serial number missing from aSerienNrn raises an error.
		aSerienNrn.Substruct(serienNr, False)
	End Sub
	<System.Runtime.CompilerServices.Extension()>
	Sub Substruct(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection)
		aSerienNrn.Substruct(serienNrn, False)
	End Sub
	<System.Runtime.CompilerServices.Extension()>
	Sub Substruct(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag, ignoreNotExistingSerienNr As Boolean)
		Dim Eintrag = aSerienNrn.FirstOrDefault(Function(x) x.Seriennummer.ToUpper() = serienNr.Seriennummer.ToUpper())
		' Unless ignoring is requested, a serial number that is not found raises
		' ArgumentNullException with the number in its message.
		If Not ignoreNotExistingSerienNr And Eintrag Is Nothing Then Throw New ArgumentNullException("SerienNr " & serienNr.Seriennummer)
		aSerienNrn.Remove(Eintrag)
	End Sub
	<System.Runtime.CompilerServices.Extension()>
	Sub Substruct(aSerienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, serienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection, ignoreNotExistingSerienNr As Boolean)
		' Each serial number is removed on its own, so an error on one leaves the earlier removals
		' in place.
		For Each serienNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag In serienNrn
			aSerienNrn.Substruct(serienNr, ignoreNotExistingSerienNr)
		Next
	End Sub
End Module
End Namespace
