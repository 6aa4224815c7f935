' Keeps an in-memory, keyed list of UI messages for one protocol type and import run, and writes
' them row by row into the protocol table that the type selects. Initialize must run first to set
' the Mandant, the type, the import id and an optional existing protocol id. AddItem and its Info,
' Warning and Error wrappers create UiProtokollItem entries that point back to this collection.
' Each entry gets a technical "#n" key from a running counter, and the entry later parses its row
' ID from that key. Save fills a missing protocol id, takes a write semaphore on the table and id,
' and saves the entries in order. Clear resets the entries and the state.
Imports System.Collections.ObjectModel

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.UI.Basic.UIEnum
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Namespace BusinessLogic

    Public Class UiProtokoll
        Inherits KeyedCollection(Of String, UiProtokollItem)

        Private _man As Mandant
        Private _protokollTyp As UIProtokollTypen
        ''' <summary>
        ''' A value of 0 or less means no protocol id yet; Save draws one on first use and keeps it
        ''' for every later save.
        ''' </summary>
        Private _protokollId As Integer
        Private _importId As Integer
        ''' <summary>
        ''' Counter behind the "#n" keys. Only GetKeyForItem raises it and only Clear resets it, so
        ''' removing single items never reuses a number; after Clear, numbering starts again at
        ''' "#1".
        ''' </summary>
        Private _lastIndex As Integer = 0

        '#############################################################################################################
        Public ReadOnly Property ProtokollId() As Integer
            Get
                Return _protokollId
            End Get
        End Property

        '#############################################################################################################
        Public ReadOnly Property ImportId() As Integer
            Get
                Return _importId
            End Get
        End Property

        '#############################################################################################################
        Public ReadOnly Property ProtokollTyp() As UIProtokollTypen
            Get
                Return _protokollTyp
            End Get
        End Property

        '#############################################################################################################
        Public Function Initialize(
                                    man As Mandant,
                                    protokollTyp As UIProtokollTypen,
                                    importID As Integer) As Boolean

            ' Passes 0 as protocol id, so the first Save draws a fresh id instead of writing into
            ' an existing protocol.
            Return Initialize(man, protokollTyp, importID, 0)
        End Function

        '#############################################################################################################
        Public Function Initialize(
                                    man As Mandant,
                                    protokollTyp As UIProtokollTypen,
                                    importID As Integer,
                                    protokollID As Integer) As Boolean

            If man Is Nothing Then Throw New ArgumentNullException("man")
            ' ArgumentNullException is thrown here for value rules: the None type and an import id
            ' of 0 are both rejected although neither is null.
            If protokollTyp = UIProtokollTypen.UIProtokollTypNone Then Throw New ArgumentNullException("protokollTyp")
            If importID = 0 Then Throw New ArgumentNullException("importID")
            Try
                ' The empty Case branches just accept the four known types. Any other value throws
                ' before a field is assigned, so a rejected call leaves the earlier state
                ' unchanged.
                Select Case protokollTyp
                    Case UIProtokollTypen.UIProtokollTypAdressen
                    Case UIProtokollTypen.UIProtokollTypBelege
                    Case UIProtokollTypen.UIProtokollTypAbsatz
                    Case UIProtokollTypen.UIProtokollTypPaletten
                    Case Else
                        Throw New OfficeLineException("Protokoll nicht initialisiert (Protokolltyp).")
                End Select

                _man = man
                _protokollTyp = protokollTyp
                _importId = importID
                _protokollId = protokollID

                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        '#############################################################################################################
        ''' <summary>
        '''     Bestimmt den KeyFor. Das KeyField wird nicht durch einen Business- sondern durch
        '''     einen Technischen Schlüssel realisiert.
        '''     Dazu wird der Prefix "#" mit einer fortlaufenden Zahl verwendet.
        ''' </summary>
        ''' <param name="item"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        Protected Overrides Function GetKeyForItem(item As UiProtokollItem) As String
            ' KeyedCollection calls this when an item is added. The key is set only when empty, so
            ' repeated calls for the same item return the same key. Example: the first two added
            ' items get "#1" and "#2", while an item already carrying "#7" keeps it; a duplicate
            ' key makes Add throw.
            If String.IsNullOrEmpty(item.CollectionKey) Then
                _lastIndex = _lastIndex + 1
                item.CollectionKey = "#" & _lastIndex.ToString
            End If

            Return item.CollectionKey
        End Function

        '#############################################################################################################
        Public Function AddItem(
                                key As String,
                                meldung As String,
                                source As String,
                                typ As TraceLevel
            ) As UiProtokollItem

            Try
                ' The item is added, and so keyed, before its fields are filled. Key here is the
                ' business key stored as Schluessel, separate from the collection key.
                Dim myItem As New UiProtokollItem(_man, Me)
                Me.Add(myItem)
                With myItem
                    .Key = key
                    .Meldung = meldung
                    .Source = source
                    .MeldungsTyp = typ
                End With

                Return myItem
            Catch ex As Exception
                Throw
            End Try
        End Function

        '#############################################################################################################
        Public Function AddInfo(key As String, meldung As String) As UiProtokollItem
            Return AddItem(key, meldung, "", TraceLevel.Info)
        End Function

        '#############################################################################################################
        Public Function AddWarning(key As String, meldung As String) As UiProtokollItem
            Return AddItem(key, meldung, "", TraceLevel.Warning)
        End Function

        '#############################################################################################################
        Public Function AddError(key As String, meldung As String) As UiProtokollItem
            Return AddItem(key, meldung, "", TraceLevel.[Error])
        End Function

        '#############################################################################################################
        Public Sub AppendErrors(errors As ApplicationStateInfo)
            ' A missing or empty list is a no-op.
            If errors Is Nothing OrElse errors.Count = 0 Then
                Return
            End If

            ' Only Error and Warning severities are copied, with an empty key and source; entries
            ' of any other severity are dropped.
            For Each stateInfoItem As ApplicationStateInfoItem In errors
                If stateInfoItem.Severity = ApplicationStateSeverity.Error Then
                    AddError("", stateInfoItem.Description)
                ElseIf stateInfoItem.Severity = ApplicationStateSeverity.Warning Then
                    AddWarning("", stateInfoItem.Description)
                End If
            Next
        End Sub

        '#############################################################################################################
        Public Function CountInfos() As Integer
            ' Each count scans all items on every call. Items with other levels, such as Verbose,
            ' fall into none of the three counts.
            Return Me.Where(Function(p) p.MeldungsTyp = TraceLevel.Info).Count
        End Function

        '#############################################################################################################
        Public Function CountWarnings() As Integer
            Return Me.Where(Function(p) p.MeldungsTyp = TraceLevel.Warning).Count
        End Function

        '#############################################################################################################
        Public Function CountErrors() As Integer
            Return Me.Where(Function(p) p.MeldungsTyp = TraceLevel.Error).Count
        End Function

        '#############################################################################################################
        Public Function Save() As Boolean
            Dim s As Renlarex.Core.MultiUser.Semaphore = Nothing
            Dim semaphoreTableName As String = String.Empty
            Dim hasErrors As Boolean = False
            Try
                ' The id is drawn from BasicFunctions.GetBelnetorTan under the same name that
                ' GetTableName returns for the type, so ids are counted per table.
                If _protokollId <= 0 Then
                    Select Case _protokollTyp
                        Case UIProtokollTypen.UIProtokollTypAdressen
                            _protokollId = BasicFunctions.GetBelnetorTan(_man, "abaUIAdressenProtokoll", 1)
                        Case UIProtokollTypen.UIProtokollTypBelege
                            _protokollId = BasicFunctions.GetBelnetorTan(_man, "abaUIBelegeProtokoll", 1)
                        Case UIProtokollTypen.UIProtokollTypAbsatz
                            _protokollId = BasicFunctions.GetBelnetorTan(_man, "abaUIAbsatzplanungProtokoll", 1)
                        Case UIProtokollTypen.UIProtokollTypPaletten
                            _protokollId = BasicFunctions.GetBelnetorTan(_man, "abaUIPalettenProtokoll", 1)
                        Case Else
                            Throw New OfficeLineException("Appliktion nicht initialisiert (Protokolltyp).")
                    End Select
                End If

                ' With no items, no semaphore is taken and nothing is written, and Save returns
                ' True; a new protocol id may still have been drawn above.
                If Count > 0 Then
                    semaphoreTableName = GetTableName()
                    Do
                        ' Retries the write lock every 100 ms until it no longer fails, with no
                        ' timeout, so Save blocks for as long as another holder keeps the table
                        ' and id locked.
                        s = _man.MultiUserServiceMain.AquireSemaphore(semaphoreTableName, CStr(ProtokollId), Renlarex.Core.MultiUser.SemaphoreLockMode.Write)
                        Threading.Thread.Sleep(100)
                    Loop While s.Failed

                    ' Items are saved in index order. The first False stops the loop, and rows
                    ' written before it stay in the table.
                    For myIdx As Integer = 0 To Count - 1
                        If Me(myIdx).Save() = False Then
                            hasErrors = True
                        End If
                        If hasErrors = True Then
                            Exit For
                        End If
                    Next

                    ' Releases the lock right after the loop. The Finally block covers the
                    ' exception path, and setting s to Nothing keeps it from being disposed twice.
                    If s IsNot Nothing Then
                        s.Dispose()
                        s = Nothing
                    End If
                End If

                ' True when every item saved, or when there were none.
                Return hasErrors = False

            Catch ex As Exception
                Throw
            Finally
                If s IsNot Nothing Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try
        End Function

        '#############################################################################################################
        Public Function GetTableName() As String
            ' Uses the same mapping as Save. It throws for the None type, for example after Clear,
            ' so Initialize must run again before Save.
            Select Case _protokollTyp
                Case UIProtokollTypen.UIProtokollTypAdressen
                    Return "abaUIAdressenProtokoll"
                Case UIProtokollTypen.UIProtokollTypBelege
                    Return "abaUIBelegeProtokoll"
                Case UIProtokollTypen.UIProtokollTypAbsatz
                    Return "abaUIAbsatzplanungProtokoll"
                Case UIProtokollTypen.UIProtokollTypPaletten
                    Return "abaUIPalettenProtokoll"
                Case Else
                    Throw New OfficeLineException("Appliktion nicht initialisiert (Protokolltyp).")
            End Select
        End Function

        '#############################################################################################################
        Public Overloads Sub Clear()
            ' Overloads hides the base Clear by signature only, so a call through a base-type
            ' reference clears the items but keeps the type, ids and counter; _man is kept in both
            ' cases.
            MyBase.Clear()
            _protokollTyp = UIProtokollTypen.UIProtokollTypNone
            _protokollId = 0
            _importId = 0
            _lastIndex = 0
        End Sub
    End Class

End Namespace
