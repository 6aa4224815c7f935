' Keeps abaLagerplatzbestandsGrenze records in a collection keyed by each item's CollectionKey and
' tied to one Mandant. Items come in through Add, through LoadItems or LoadItem, which read
' database rows via the data providers, and through Merge, which adds clones from another
' collection. Every one of these paths goes through Add(item), so each item's Parent is set to
' this collection. Save hands the whole collection to the data provider and then resets Dirty on
' every item. Clear and Dispose both dispose the items they remove, so those items must not be
' used after either call.
Imports Renlarex.Core.ClassExtensions
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Log

Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class abaLagerplatzbestandsGrenzen
	Inherits System.Collections.ObjectModel.KeyedCollection(Of String, abaLagerplatzbestandsGrenze)
	Implements IDisposable

#Region "Fields"
	''' <summary>
	''' Mandant used for new items and for every database read and save; it stays Nothing after the
	''' parameterless constructor until the Mandant property is set.
	''' </summary>
	Private _man As Mandant
#End Region

#Region "Constructors"
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(man As Mandant)
		MyBase.New()
		Me._man = man
	End Sub
#End Region

#Region "Properties"
	Public Property Mandant() As Mandant
		Get
			Return _man
		End Get
		Set(ByVal Value As Mandant)
			_man = Value
		End Set
	End Property
#End Region

#Region "Methods"

	''' <summary>
	''' Keys come from the item itself, so an item's CollectionKey must not change while it is in
	''' the collection, or key lookups will no longer find it.
	''' </summary>
	Protected Overrides Function GetKeyForItem(item As abaLagerplatzbestandsGrenze) As String
		Return item.CollectionKey
	End Function

	Public Overloads Sub Add(item As abaLagerplatzbestandsGrenze)
		' Parent is set before the base add, so when a duplicate key makes the base call throw
		' ArgumentException, the rejected item already points at this collection.
		item.Parent = Me
		MyBase.Add(item)
	End Sub

	Public Overloads Function Add(platzID%, artikelnummer$, auspraegungId%) As abaLagerplatzbestandsGrenze
		Dim pg As abaLagerplatzbestandsGrenze = Nothing

		' The new item takes the collection's current Mandant, which may be Nothing.
		pg = New abaLagerplatzbestandsGrenze(Mandant, platzID, artikelnummer, auspraegungId)
		Add(pg)

		Return pg
	End Function

	''' <summary>
	''' Declared with Overloads, so it hides the base Clear; calling Clear through a base-typed
	''' reference skips the disposal loop.
	''' </summary>
	Public Overloads Sub Clear()
		For Each item As abaLagerplatzbestandsGrenze In Me.Items
			item.Dispose()
		Next
		MyBase.Clear()
	End Sub
	''' <summary>
	''' Collection sortieren z.B. nach PlatzID Artnr und Auspraegung 
	''' </summary>
	''' <param name="order"></param>
	''' <remarks></remarks>
	Public Sub Sort(order As LagerplatzBestandsgrenzenSortEnum)
		Dim comp As New LagerplatzBestandsgrenzenComparer(order)
		' Items is the list the collection wraps, so sorting it reorders the collection in place;
		' key lookup still works because the key index maps keys to items, not to positions.
		Dim l As List(Of abaLagerplatzbestandsGrenze) = Me.Items
		l.Sort(comp)
	End Sub
	''' <summary>
	''' fügt neue Werte hinzu - Vorhandene Werte werden überschrieben und die anderen Werte bündig angefügt
	''' </summary>
	''' <param name="items"></param>
	''' <param name="mergeBestand"></param>
	''' <remarks></remarks>
	Public Sub Merge(items As abaLagerplatzbestandsGrenzen, mergeBestand As Boolean)
		' Each source item is cloned, so the two collections never share instances; a key that is
		' already present raises OfficeLineException, and items added earlier in the loop stay in
		' place.
		For Each item As abaLagerplatzbestandsGrenze In items
			If MyBase.Contains(item.CollectionKey) Then
				Throw New OfficeLineException(String.Format("Element mit Schlüssel '{0}' bereits in der Auflistung enthalten.", item.CollectionKey))
			Else
				Add(item.Clone())
			End If
		Next
	End Sub

	Public Function LoadItems(clause As String) As Boolean
		Dim ok = False
		Dim wert As abaLagerplatzbestandsGrenze
		Dim counter% = 0

		' Rows are appended to the current items rather than replacing them, so a row whose key is
		' already present makes Add throw.
		Using reader = LagerplatzbestandsGrenzenDataProvider.getLagerplatzbestandsGrenzenSelectCommand(_man, clause, False).ExecuteReader()
			While reader.Read()
				wert = New abaLagerplatzbestandsGrenze(_man)
				wert.Read(reader)
				Add(wert)
				counter += 1
			End While
		End Using
		' Returns True only when at least one row was read; an empty result leaves the collection
		' unchanged and returns False.
		ok = counter > 0
		Return (ok)
	End Function

	Public Function LoadItem(platzID%, artikelnummer$, auspraegungId%) As abaLagerplatzbestandsGrenze
		Dim pbe As abaLagerplatzbestandsGrenze = Nothing

		Using reader = SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzenSelect(_man, String.Empty, String.Empty, String.Empty, platzID, artikelnummer, auspraegungId, False).ExecuteReader()
			' Only the first row is used; when there is no row, nothing is added and the method
			' returns Nothing.
			If reader.Read Then
				pbe = New abaLagerplatzbestandsGrenze(_man)
				pbe.Read(reader)
				Add(pbe)
			End If
		End Using
		Return pbe
	End Function

	Public Function Save() As Boolean
		' The whole collection is passed to the provider; if it throws, no Dirty flag is reset,
		' and a normal run always returns True.
		LagerplatzbestandsGrenzenDataProvider.SaveLagerplatzbestandsGrenzen(_man, Me)
		For Each pb As abaLagerplatzbestandsGrenze In Me.Items
			pb.Dirty = False
		Next
		Return (True)
	End Function
#End Region

#Region "Sub Classes"
	Private Class LagerplatzBestandsgrenzenComparer
		Inherits Comparer(Of abaLagerplatzbestandsGrenze)

		Public SortMode As LagerplatzBestandsgrenzenSortEnum = LagerplatzBestandsgrenzenSortEnum.None

		' Konstruktor ist zwingend
		Public Sub New(sortMode As LagerplatzBestandsgrenzenSortEnum)
			MyBase.New()
			' SortMode setzen
			Me.SortMode = sortMode
		End Sub

		Public Overrides Function Compare(x As abaLagerplatzbestandsGrenze, y As abaLagerplatzbestandsGrenze) As Integer
			Dim firstStr As String = String.Empty, secondStr As String = String.Empty

			Select Case Me.SortMode
				Case LagerplatzBestandsgrenzenSortEnum.PlatzID_Artikelnummer_AuspraegungID
					' Orders by the string CollectionKey, compared as text.
					Return x.CollectionKey.CompareTo(y.CollectionKey)

				Case LagerplatzBestandsgrenzenSortEnum.PlatzKurzBez_Artikelnummer_AuspraegungID
					' Builds comparable strings from short name, article number and variant,
					' compared as text; with the same short name and article, variant 10
					' ("A:4711:10") sorts before variant 2 ("A:4711:2").
					firstStr = String.Format("{0}:{1}:{2}", x.LagerplatzKurzbezeichnung, x.Artikelnummer, x.AuspraegungId)
					secondStr = String.Format("{0}:{1}:{2}", y.LagerplatzKurzbezeichnung, y.Artikelnummer, y.AuspraegungId)
					Return firstStr.CompareTo(secondStr)

				' Any other mode reports every pair as equal.
				Case Else : Return 0    ' No sort
			End Select

		End Function
	End Class


#End Region

#Region "Enum"
	Public Enum LagerplatzBestandsgrenzenSortEnum
		None
		PlatzID_Artikelnummer_AuspraegungID
		PlatzKurzBez_Artikelnummer_AuspraegungID
	End Enum

#End Region

#Region "Implements IDisposable"

	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' The flag makes repeated Dispose calls do nothing, and item cleanup only runs when called
		' from Dispose().
		If Not Me.disposedValue Then
			If disposing Then
				Me._man = Nothing

				For Each item As abaLagerplatzbestandsGrenze In Me.Items
					item.Dispose()
				Next
				MyBase.Clear()
			End If
		End If
		Me.disposedValue = True
	End Sub

#Region " IDisposable Support "
	' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

#End Region

End Class
