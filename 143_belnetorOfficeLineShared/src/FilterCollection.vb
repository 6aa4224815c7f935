' Holds Filter objects keyed by each filter's CollectionKey, so several filters may share a Name.
' Every Add overload routes through Add(Filter), which sets the filter's Parent before inserting
' it, and both Clear and Dispose dispose every filter before emptying the list.
#Region "Namespace Imports"

Imports System.Collections.ObjectModel

#End Region

Public Class FilterCollection
    Inherits KeyedCollection(Of String, Filter)
    Implements IDisposable

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reading CollectionKey here creates the GUID key on first use, so a filter gets its key when
    ''' it is added.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As Filter) As String
        Return item.CollectionKey
    End Function

    ''' <summary>
    ''' Parent is set before the base Add, so it stays set on the filter even when the base Add
    ''' throws for a duplicate key.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As Filter)
        item.Parent = Me

        MyBase.Add(item)
    End Sub

    Public Overloads Function Add(ByVal name As String) As Filter
        If String.IsNullOrEmpty(name) Then Throw New ArgumentNullException("Name")
        Dim newFilter As New Filter With {.Name = name}
        Me.Add(newFilter)
        Return newFilter
    End Function

    Public Overloads Function Add(ByVal name As String, ByVal operand As String, ByVal expression As String, ByVal type As Filter.FilterTypeEnum, ByVal active As Boolean) As Filter
        Dim newFilter As Filter = Nothing

        newFilter = New Filter(name, operand, expression, type, active)

        Me.Add(newFilter)

        Return newFilter

    End Function

    ''' <summary>
    ''' This shadows Clear instead of overriding ClearItems, so a call through a base-class
    ''' reference empties the list without disposing the filters.
    ''' </summary>
    Public Overloads Sub Clear()

        For Each item As Filter In Me.Items
            item.Dispose()
        Next

        MyBase.Clear()

    End Sub

#Region "IDisposable"

    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                For Each item As Filter In Me.Items
                    item.Dispose()
                Next

                MyBase.Clear()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic fügt diesen Code hinzu, um das Dispose-Muster korrekt zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
