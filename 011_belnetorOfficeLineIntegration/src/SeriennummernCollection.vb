' A list of Seriennummer objects kept unique by their number string, which converts from and to
' the engine's SeriennummernEintragCollection. ItemBySerienNr finds an entry with a linear scan,
' and ContainsKey, Merge and Substruct all call it, so merging n numbers into a list of m takes
' about n·m comparisons. Merging another SeriennummernCollection throws on a duplicate, but
' merging an engine collection skips duplicates silently. Substruct removes numbers and throws on
' one it cannot find.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Public Class SeriennummernCollection
    Inherits List(Of Seriennummer)

#Region "Konstrukoren"

#Region "New"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the source through Merge, so a source with a repeated number throws; Nothing gives an
    ''' empty list.
    ''' </summary>
    Public Sub New(ByVal serienNrn As SeriennummernCollection)
        Me.New()

        If serienNrn Is Nothing Then Return
        Me.Merge(serienNrn)

    End Sub

    ''' <summary>
    ''' Builds the list from an engine collection, where repeated numbers are dropped rather than
    ''' reported.
    ''' </summary>
    Public Sub New(ByVal serienNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection)
        Me.New()
        If serienNrn Is Nothing Then Return
        Me.Merge(serienNrn)
    End Sub

#End Region

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Prüft ob die Seriennummer in der SeriennummernCollection enthalten ist.
    ''' </summary>
    ''' <param name="serNr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsKey(ByVal serNr As String) As Boolean
        Dim snr As Seriennummer = Me.ItemBySerienNr(serNr)
        Return snr IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the first element whose number equals serienNr by VB string equality, or Nothing if
    ''' none does.
    ''' </summary>
    Public Function ItemBySerienNr(ByVal serienNr As String) As Seriennummer

        For Each Seriennummer As Seriennummer In Me
            If Seriennummer.Seriennummer = serienNr Then
                Return Seriennummer
            End If
        Next

        Return Nothing
    End Function

    Public Sub Merge(ByVal serNrn As SeriennummernCollection)

        ' A number counts as a duplicate whether it is already in the list or appears twice in the
        ' source; numbers added before the duplicate stay in the list when the exception is
        ' thrown.
        For Each serNr As Seriennummer In serNrn
            If Not Me.ContainsKey(serNr.Seriennummer) Then
                MyBase.Add(serNr)
            Else
                Throw New OfficeLineException(String.Format(My.Resources.ErrorSerienNrAlreadyExists, serNr.Seriennummer))
            End If
        Next

    End Sub

    Public Sub Merge(ByVal serNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection)

        For Each serNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag In serNrn
            ' Die Data layer liefert bei einem Update auch doppelte Progressivnummern die aber verschiedene BelegpositionenIds haben also doppelte
            ' NummernEinträge mit Progessivnummer 0. Diese müssen gefiltered werden.
            If Not Me.ContainsKey(serNr.Seriennummer) Then
                ' Each kept entry is wrapped in a new Seriennummer that is built without a
                ' Mandant.
                Dim s As New Seriennummer(CType(Nothing, Renlarex.OfficeLine.Engine.Mandant), serNr)
                MyBase.Add(s)
            End If
        Next

    End Sub

    Public Sub Substruct(ByVal serNrn As SeriennummernCollection)

        ' Walks the source from its end and removes each number as soon as it is found, so when a
        ' missing number throws, the numbers handled before it are already gone.
        For i = serNrn.Count - 1 To 0 Step -1
            Dim serNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag = serNrn.Item(i)
            Dim n As Seriennummer = Me.ItemBySerienNr(serNr.Seriennummer)

            If n Is Nothing Then
                Throw New OfficeLineException(String.Format(My.Resources.ErrorSerienNrNotFound, serNr.Seriennummer))
            Else
                Me.Remove(n)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Same removal order and failure behaviour as the overload above, applied to engine entries.
    ''' </summary>
    Public Sub Substruct(ByVal serNrn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection)

        For i = serNrn.Count - 1 To 0 Step -1
            Dim serNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag = serNrn.Item(i)
            Dim n As Seriennummer = Me.ItemBySerienNr(serNr.Seriennummer)

            If n Is Nothing Then
                Throw New OfficeLineException(String.Format(My.Resources.ErrorSerienNrNotFound, serNr.Seriennummer))
            Else
                Me.Remove(n)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Only the number string goes into each new entry; no other value of the elements is carried
    ''' over.
    ''' </summary>
    Public Function ToSeriennummernEintragCollection() As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
        Dim sne As New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
        For Each ser As Seriennummer In Me
            Dim sneTemp As New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag
            sneTemp.Seriennummer = ser.Seriennummer
            sne.Add(sneTemp)
        Next
        Return sne
    End Function

#End Region


End Class
