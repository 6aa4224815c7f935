' Extension methods add, subtract, reset, copy and intersect the amounts of a LagerPosition,
' matching positions by PlatzHandle and passing batch collections to ChargenEintragCollection
' helpers. Merge on a collection either adds a Clone of a new place or sums into the position with
' the same PlatzHandle. Several methods replace a Nothing ChargenCollection or
' SeriennummernEintraege with an empty one on the objects passed in, not only on their results.
' GetIntersection combines batch and serial number intersections to decide the amount of a new
' position.
Imports System
Imports System.Linq
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace Extensions
	Public Module LagerPosition
		' Fügt die Lagerposition zur LagerPositionCollection hinzu oder erhöht die Menge
		<System.Runtime.CompilerServices.Extension()>
		Public Sub Merge(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection, lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)
			' Only the first position with the same PlatzHandle is used. A new place is added as a
			' clone, so later changes to lagerPos do not affect the collection.
			Dim elem = aLagerPos.FirstOrDefault(Function(x) x.PlatzHandle = lagerPos.PlatzHandle)
			If elem Is Nothing Then
				aLagerPos.Add(LagerPosition.Clone(lagerPos))
			Else
				LagerPosition.Merge(elem, lagerPos)
			End If
		End Sub

		' Erhöht die Menge der Lagerposition
		<System.Runtime.CompilerServices.Extension()>
		Public Sub Merge(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)
			' Different storage places are rejected with ArgumentException. Only MengeBasis and
			' Menge are added; the batch and serial number collections of both positions stay as
			' they are.
			If aLagerPos.PlatzHandle <> lagerPos.PlatzHandle Then Throw New ArgumentException("LagerPosition.LagerPlatzId")
			aLagerPos.MengeBasis += lagerPos.MengeBasis
			aLagerPos.Menge += lagerPos.Menge
		End Sub

		' Erhöht Menge um Anzahl aller EintragsMengen von Chargen
		<System.Runtime.CompilerServices.Extension()>
		Public Sub Merge(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection)
			If chargen Is Nothing Then Exit Sub
			' The batch total goes into MengeBasis and Menge alike, e.g. batches {A:2, B:3} raise
			' both by 5. A Nothing collection leaves the position untouched.
			Dim SumMenge As Decimal = chargen.Sum(Function(x) x.Menge)
			aLagerPos.MengeBasis += SumMenge
			aLagerPos.Menge += SumMenge
			If aLagerPos.ChargenCollection Is Nothing Then aLagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()
			ChargenEintragCollection.Merge(aLagerPos.ChargenCollection, chargen)
		End Sub
		'Füllt die Lagerposition mit Nullwerten, leert Chargen & Seriennummern Collection
		<System.Runtime.CompilerServices.Extension()>
		Public Sub ResetMenge(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)
			aLagerPos.Menge = 0
			aLagerPos.MengeBasis = 0
			aLagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
			aLagerPos.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
		End Sub

		' Gibt eine Kopie der LagerPosition als neues Objekt zurück
		<System.Runtime.CompilerServices.Extension()>
		Public Function Clone(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition) As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
			Dim NumClone As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
			NumClone.PlatzHandle = aLagerPos.PlatzHandle
			NumClone.MengeBasis = aLagerPos.MengeBasis
			NumClone.Menge = aLagerPos.Menge
			NumClone.Kurzbezeichnung = aLagerPos.Kurzbezeichnung
			' The source position gets an empty ChargenCollection if it had none.
			' SeriennummernEintraege is not copied to the clone.
			If aLagerPos.ChargenCollection Is Nothing Then aLagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
			NumClone.ChargenCollection = ChargenEintragCollection.Clone(aLagerPos.ChargenCollection)
			Return NumClone
		End Function

		' Subtrahier eine LagerPostion von einer anderen
		<System.Runtime.CompilerServices.Extension()>
		Sub Substruct(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)
			Substruct(aLagerPos, lagerPos, False)
		End Sub

		' Subtrahier eine LagerPostion von einer anderen
		<System.Runtime.CompilerServices.Extension()>
		Sub Substruct(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, ignoreNotExistingCharge As Boolean)
			' Amounts are subtracted before the batch step, so they are already lowered if that
			' step raises an error. Both positions may receive an empty ChargenCollection in place
			' of Nothing.
			aLagerPos.MengeBasis -= lagerPos.MengeBasis
			aLagerPos.Menge -= lagerPos.Menge
			If aLagerPos.ChargenCollection Is Nothing Then aLagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
			If lagerPos.ChargenCollection Is Nothing Then lagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
			ChargenEintragCollection.Substruct(aLagerPos.ChargenCollection, lagerPos.ChargenCollection, ignoreNotExistingCharge)
		End Sub

		' Gibt die Schnittmenge von Zwei LagerPositionen als neues LagerPositionsObjekt zurück.
		' Schnittmenge aus aktuellen Mengen und Chargen (Seriennummern). Gesamtmenge entspricht dem Minimum von Chargen oder aktuellen Mengen
		<System.Runtime.CompilerServices.Extension()>
		Function GetIntersection(aLagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition, lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition) As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
			Dim NumLagerPos As New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
			' The result takes its place and label from aLagerPos. Its amounts are set below in
			' rising priority: first the batch intersection sum, then the serial number count,
			' then the smaller MengeBasis of the two positions when lagerPos has neither batches
			' nor serial numbers.
			NumLagerPos.PlatzHandle = aLagerPos.PlatzHandle
			NumLagerPos.Kurzbezeichnung = aLagerPos.Kurzbezeichnung
			If aLagerPos.ChargenCollection Is Nothing Then aLagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()
			If lagerPos.ChargenCollection Is Nothing Then lagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()
			If aLagerPos.SeriennummernEintraege Is Nothing Then aLagerPos.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection()
			If lagerPos.SeriennummernEintraege Is Nothing Then lagerPos.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection()
			Dim ChargenIntersect = ChargenEintragCollection.GetIntersection(aLagerPos.ChargenCollection, lagerPos.ChargenCollection)
			Dim SerienNrnIntersect = SeriennummernEintragCollection.GetIntersection(aLagerPos.SeriennummernEintraege, lagerPos.SeriennummernEintraege)
			' When both intersections have entries, they must describe the same quantity, e.g. 3
			' matching serial numbers need batches summing to 3, otherwise ArgumentException is
			' raised.
			If ChargenIntersect.Count > 0 And SerienNrnIntersect.Count > 0 Then
				If ChargenEintragCollection.Summe(ChargenIntersect) <> SerienNrnIntersect.Count Then Throw New ArgumentException("Chargen Gesamtmenge <> SerienNummern GesamtMenge")
			End If
			NumLagerPos.ChargenCollection = ChargenIntersect
			If ChargenIntersect.Count > 0 Then
				NumLagerPos.MengeBasis = ChargenEintragCollection.Summe(ChargenIntersect)
				NumLagerPos.Menge = ChargenEintragCollection.Summe(ChargenIntersect)
			End If
			NumLagerPos.SeriennummernEintraege = SerienNrnIntersect
			If SerienNrnIntersect.Count > 0 Then
				NumLagerPos.MengeBasis = SerienNrnIntersect.Count
				NumLagerPos.Menge = SerienNrnIntersect.Count
			End If
			' The test is on lagerPos's own collections, not on the intersections. If lagerPos has
			' batches or serial numbers but none match, MengeBasis and Menge of the result are
			' never assigned here.
			If lagerPos.ChargenCollection.Count = 0 And lagerPos.SeriennummernEintraege.Count = 0 Then
				'Nimm kleinere Menge
				If aLagerPos.MengeBasis < lagerPos.MengeBasis Then
					NumLagerPos.MengeBasis = aLagerPos.MengeBasis
					NumLagerPos.Menge = aLagerPos.Menge
				Else
					NumLagerPos.MengeBasis = lagerPos.MengeBasis
					NumLagerPos.Menge = lagerPos.Menge
				End If
			End If
			Return NumLagerPos
		End Function
	End Module

End Namespace
