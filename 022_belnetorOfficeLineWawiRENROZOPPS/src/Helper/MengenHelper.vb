' Caches one MengenUmrechnung per article number and variant id for a single Mandant, so repeated
' lookups reuse the same conversion object instead of building a new one. Dispose empties the
' cache.
Imports Renlarex.Shared.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.Tools


Namespace Helper
Public Class MengenHelper
	Implements IDisposable

#Region " Members "
	Private ReadOnly _man As Renlarex.OfficeLine.Engine.Mandant
	''' <summary>
	''' Keyed by the text from GetKey; entries are only added, never replaced, until Dispose clears
	''' them.
	''' </summary>
	Private ReadOnly _mengenUmrechnungen As IDictionary(Of String, MengenUmrechnung)
	Private _disposedValue As Boolean
#End Region

#Region " Ctor "
	Public Sub New(man As Renlarex.OfficeLine.Engine.Mandant)
		If man Is Nothing Then Throw New ArgumentNullException("man")

		_man = man
		_mengenUmrechnungen = New Dictionary(Of String, MengenUmrechnung)()
	End Sub
#End Region

#Region " GetMengenUmrechnung "
	''' <summary>
	''' The first call for a key constructs the conversion and stores it; later calls return that
	''' stored instance, even when artikelnummer differs only in letter case.
	''' </summary>
	Public Function GetMengenUmrechnung(artikelnummer As String, auspraegungId As Integer) As MengenUmrechnung

		Dim key As String = GetKey(artikelnummer, auspraegungId)

		If _mengenUmrechnungen.ContainsKey(key) Then
			Return _mengenUmrechnungen(key)
		End If

		Dim umrechnung As New MengenUmrechnung(_man, artikelnummer, auspraegungId)
		_mengenUmrechnungen.Add(key, umrechnung)

		Return umrechnung
	End Function
#End Region

#Region " GetKey "
	Private Function GetKey(artikelnummer As String, auspraegungId As Integer) As String
		' Upper-casing makes the lookup case-insensitive, e.g. ("ab12", 5) and ("AB12", 5) both
		' become "AB12::5"; a Nothing artikelnummer throws NullReferenceException here.
		Return String.Concat(artikelnummer.ToUpper(), "::", auspraegungId)
	End Function
#End Region

#Region " Dispose "
	''' <summary>
	''' Dispose the object.
	''' </summary>
	''' <param name="disposing">Disposing or finalizing.</param>
	''' <remarks>Code taken from msdn.</remarks>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me._disposedValue Then
			If disposing Then
				_mengenUmrechnungen?.Clear()
			End If
		End If
		' Set outside the check, so repeated Dispose calls do nothing further.
		Me._disposedValue = True
	End Sub

	''' <summary>
	''' Dispose the object.
	''' </summary>
	''' <remarks>Code taken from msdn.</remarks>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub
#End Region

End Class
End Namespace
