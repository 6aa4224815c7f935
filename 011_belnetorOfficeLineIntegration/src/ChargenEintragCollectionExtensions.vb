' Shared helpers treat a ChargenEintragCollection as batch amounts keyed by the Charge string.
' GetCharge is the lookup that Substruct and both Merge overloads use to find the entry to change.
' Those three first run Clone, so they edit and return a fresh collection and leave the input as
' it was. Pull instead lowers the Menge of the entries it is given in place, and TotalMenge and
' Formatted feed its shortage check and error text.
Imports System.Linq
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

Public Class ChargenEintragCollectionExtensions

	''' <summary>
	''' Sucht Eintrag aus der Collection
	''' </summary>
	''' <param name="aChargen">Item</param>
	''' <param name="charge">gesuchte Charge</param>
	''' <returns></returns>
	Public Shared Function GetCharge(aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, charge As String) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
		' Linear scan that returns the first entry whose Charge equals the given string, or
		' Nothing when none does. The entry itself is returned, so a caller that changes its Menge
		' changes the collection holding it.
		For Each chargeEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In aChargen
			If chargeEintrag.Charge = charge Then Return chargeEintrag
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Erzeugt eine Kopie der Collection
	''' </summary>
	''' <param name="aCharge"></param>
	''' <returns></returns>
	Public Shared Function Clone(aCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		Dim NumColl As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		' A Nothing input yields an empty collection instead of an error, so Substruct and Merge
		' also accept a missing base collection.
		If aCharge Is Nothing Then Return New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		For Each aChargenEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In aCharge
			' Each entry is rebuilt with Charge, BestandsHandle and Menge only, so changing
			' amounts in the copy never reaches the input's entries.
			Dim NumChargenEintrag As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
			NumChargenEintrag.Charge = aChargenEintrag.Charge
			NumChargenEintrag.BestandsHandle = aChargenEintrag.BestandsHandle
			NumChargenEintrag.Menge = aChargenEintrag.Menge
			NumColl.Add(NumChargenEintrag)
		Next
		Return NumColl
	End Function

	''' <summary>
	''' Viele Chargen von einer grossen abziehen
	''' </summary>
	''' <param name="aChargen"></param>
	''' <param name="subChargen"></param>
	''' <returns></returns>
	Public Shared Function Substruct(aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, subChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, Optional allowNegativ As Boolean = False, Optional allowNotExisting As Boolean = False) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		Dim NumChargen = Clone(aChargen)
		For Each sub_chargeEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In subChargen
			' Repeated charges in subChargen hit the same entry again, so their amounts add up:
			' base {A:5} minus {A:2, A:2} gives A:1.
			Dim chargeEintrag = GetCharge(NumChargen, sub_chargeEintrag.Charge)
			If chargeEintrag Is Nothing Then
				If Not allowNotExisting Then
					Throw New OfficeLineException(String.Format(My.Resources.Resources.ErrorChargeNotExistsOrNotEnough, sub_chargeEintrag.Charge))
				Else
					' With allowNotExisting, a copy of the missing entry is added at amount 0, so
					' the subtraction below makes it negative (e.g. -3 for an amount of 3). That
					' still throws unless allowNegativ is also set.
					chargeEintrag = ChargenEintragExtensions.Clone(sub_chargeEintrag)
					NumChargen.Add(chargeEintrag)
					chargeEintrag.Menge = 0
				End If
			End If
			chargeEintrag.Menge -= sub_chargeEintrag.Menge
			' Example: base A:5 minus A:3 leaves A:2, while minus A:7 leaves -2, which raises
			' OfficeLineException naming the charge unless allowNegativ is True.
			If Not allowNegativ Then
				If chargeEintrag.Menge < 0 Then
					Throw New OfficeLineException(String.Format(My.Resources.Resources.ErrorChargeNotExistsOrNotEnough, sub_chargeEintrag.Charge))
				End If
			End If
		Next
		Return NumChargen
	End Function

	''' <summary>
	''' Collections Vereinigung
	''' Chargen mit vorhandener Charge werden addiert, neue Chargen dazugefügt
	''' </summary>
	''' <param name="chargen"></param>
	''' <param name="subChargen"></param>
	''' <returns></returns>
	Public Shared Function Merge(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, subChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		Dim NumChargen = Clone(chargen)
		For Each addEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In subChargen
			' Example: {A:2} merged with {A:3, B:1} gives {A:5, B:1}. A new charge is added as a
			' copy, so the result shares no entry with subChargen.
			Dim chargeEintrag = GetCharge(NumChargen, addEintrag.Charge)
			If chargeEintrag Is Nothing Then
				chargeEintrag = ChargenEintragExtensions.Clone(addEintrag)
				NumChargen.Add(chargeEintrag)
			Else
				chargeEintrag.Menge += addEintrag.Menge
			End If
		Next
		Return NumChargen
	End Function

	''' <summary>
	''' Schnittmenge = ChargenEinträge, addiert auf die Collection
	''' </summary>
	''' <param name="chargen"></param>
	''' <param name="charge"></param>
	''' <returns></returns>
	Public Shared Function Merge(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		Dim NumChargen = Clone(chargen)
		Dim eintragToChange = GetCharge(NumChargen, charge.Charge)
		If eintragToChange Is Nothing Then
			eintragToChange = ChargenEintragExtensions.Clone(charge)
			NumChargen.Add(eintragToChange)
		Else
			eintragToChange.Menge += charge.Menge
		End If
		Return NumChargen
	End Function
	''' <summary>
	''' Chargeneintrag
	''' </summary>
	''' <param name="chargen"></param>
	''' <param name="mengebasis"></param>
	''' <returns></returns>
	Public Shared Function Pull(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, mengebasis As Decimal) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		' Fails before anything is changed when the summed amounts cannot cover mengebasis. The
		' message lists both totals and the charges with a non-zero amount.
		If TotalMenge(chargen) < mengebasis Then Throw New Exception(
			String.Format("Die Summe der Chargenmenge(n) {0} entspricht nicht der benötigten Menge {1} (Charge(n): {2}).", TotalMenge(chargen), mengebasis, Formatted(chargen)))
		Dim RestMenge As Decimal = mengebasis
		Dim LageRColl As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
		' Takes from entries in collection order and lowers each source entry's Menge in place.
		' Example: pulling 4 from {A:3, B:5} returns {A:3, B:1} and leaves the input at {A:0,
		' B:4}. Returned entries carry only Charge and Menge.
		For Each eintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
			Dim neueLagerPos As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag() With {.Charge = eintrag.Charge}
			If eintrag.Menge >= RestMenge Then
				neueLagerPos.Menge = RestMenge
				eintrag.Menge -= RestMenge
				RestMenge = 0
			Else
				neueLagerPos.Menge = eintrag.Menge
				RestMenge -= eintrag.Menge
				eintrag.Menge = 0
			End If
			LageRColl.Add(neueLagerPos)
			' Stops once the requested amount is covered. With mengebasis 0, the first entry is
			' still visited, so if its amount is not negative the result holds one entry of amount
			' 0.
			If RestMenge <= 0 Then Exit For
		Next
		Return LageRColl
	End Function
	Public Shared Function TotalMenge(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Decimal
		Dim Total As Decimal = 0
		For Each chargenEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
			' Plain sum of Menge over all entries; an empty collection gives 0.
			Total += chargenEintrag.Menge
		Next
		Return Total
	End Function
	Public Shared Function Formatted(chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As String
		' Entries whose amount is exactly 0 are left out, so used-up charges do not appear in
		' Pull's error text.
		Return String.Join(", ", chargen.Where(Function(x) x.Menge <> 0).Select(Function(x) x.Charge).ToArray())
	End Function
End Class
