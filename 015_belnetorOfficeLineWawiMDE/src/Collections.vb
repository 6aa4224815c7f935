Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

Public Class AbfBelege
    Inherits KeyedCollection(Of String, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)

    Private lastIndex As Integer
    Private assignedKeys As New ConditionalWeakTable(Of Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, String)

    ''' <summary>
    ''' A document whose Handle text is empty gets a running number as its key: 1, 2, 3 and so
    ''' on. The counter is never reset, not even after Clear.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As String
        If String.IsNullOrEmpty(item.Handle.ToString()) Then
            Dim key As String = Nothing
            If Not assignedKeys.TryGetValue(item, key) Then
                lastIndex += 1
                key = lastIndex.ToString()
                assignedKeys.Add(item, key)
            End If
            Return key
        Else
            Return item.Handle.ToString()
        End If
    End Function
End Class


Public Class MdePosRefChargenAnalysen
    Inherits KeyedCollection(Of String, MdePositionRefChAnalyse)

    Public Sub New()

    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Keyed by AnalyseID, so adding a second analysis with the same ID throws
    ''' ArgumentException, as KeyedCollection does for duplicate keys.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As MdePositionRefChAnalyse) As String
        Return item.AnalyseID.ToString
    End Function

    Public Overloads Sub AddItem(ByVal mdePosRefChAnalyse As MdePositionRefChAnalyse)
        Me.Add(mdePosRefChAnalyse)
    End Sub

    ''' <summary>
    ''' Only forwards to the base implementation; the key index is updated there.
    ''' </summary>
    Public Overloads Sub RemoveAt(index As Integer)
        MyBase.RemoveAt(index)
    End Sub

    Public Overloads Function Remove(ByVal item As MdePositionRefChAnalyse) As Boolean
        Return MyBase.Remove(item)
    End Function

    Public Overloads Function Remove(key As String) As Boolean
        Return MyBase.Remove(key)
    End Function
End Class
