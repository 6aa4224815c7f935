' Merges the sub-FAs of a main production order (Fertigungsauftrag) into it. Their positions are
' copied into the main FA directly after the position that caused them, and the merged sub-FAs are
' then deleted, all inside one database transaction. After Initialize, UnterFaEinfuegen drives the
' run in order: prepareFaBelege fills the exclusion list, UnterFaEinfuegenSub and insertFaPosition
' copy the positions, deleteFaBeleg removes the sub-FAs, and updatePositionen relinks the copies
' before a second save. The exclusion list, the two position dictionaries and the list of changed
' successor FAs are shared by these steps, and Clear releases them.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

#Region "FertigungsPositionMover"

''' <summary>
''' Each instance works on one main FA: Initialize sets the FA and empty working collections,
''' UnterFaEinfuegen runs the merge, and Clear drops the references, so a new Initialize is needed
''' before the instance is used again.
''' </summary>
Public Class FertigungsPositionMover
    ' OL
    Private _man As Mandant
    ''' <summary>
    ''' Handles of sub-FAs that must stay untouched. An FA is added together with its whole subtree,
    ''' and both the merge step and the delete step skip any handle listed here.
    ''' </summary>
    Private _faExcludeList As Collection(Of Integer) = Nothing
    ''' <summary>
    ''' Successor FAs whose Verursacher records were edited by updatePositionen. Each appears once
    ''' and is saved after the second save of the main FA, inside the same transaction.
    ''' </summary>
    Private _faChanged As Collection(Of Beleg) = Nothing
    Private _mainFa As Beleg = Nothing
    ''' <summary>
    ''' Shared message list. It is the caller's object when one was passed to Initialize, so
    ''' warnings and errors appended anywhere in this class reach the caller.
    ''' </summary>
    Private _errors As ApplicationStateInfo = Nothing
    ' FA-Positionen speichern vor Aenderungen
    Private _faPositionenRemoved As OrderedDictionary
    ''' <summary>
    ''' Copies inserted into the main FA, stored under the same keys as their originals, so a key
    ''' found in one dictionary finds the matching copy here.
    ''' </summary>
    Private _faPositionenInserted As OrderedDictionary

    ''' <summary>
    ''' Must run before UnterFaEinfuegen. errors is ByRef: when Nothing is passed, a new
    ''' ApplicationStateInfo is created, kept and written back to the caller's variable, so both
    ''' sides share one list. Each call starts with empty exclusion, change and position
    ''' collections.
    ''' </summary>
    Public Sub Initialize(ByVal man As Mandant,
                          ByVal mainFa As Beleg,
                          ByRef errors As ApplicationStateInfo)

        ' The null checks run before any field is assigned, so a call that throws here leaves the
        ' earlier state as it was.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If mainFa Is Nothing Then Throw New ArgumentNullException("FA-Beleg")

        Try
            _man = man
            _mainFa = mainFa

            _faExcludeList = New Collection(Of Integer)

            _faChanged = New Collection(Of Beleg)

            _faPositionenRemoved = New OrderedDictionary
            _faPositionenInserted = New OrderedDictionary

            ' Returncode übergeben bzw. Neu anlegen
            _errors = errors
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
                errors = _errors
            End If


        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to do or when every step succeeds, and False after any
    ''' failure. A failure after BeginTransaction rolls back the database changes made since then.
    ''' _firstFA serves as the abort flag: once it is set, every later step is skipped.
    ''' </summary>
    Public Function UnterFaEinfuegen() As Boolean

        Dim _successHauptFA As Boolean = False
        Dim _fa As Beleg = Nothing
        Dim _faId As Integer = 0
        Dim _firstFA As Boolean = False

        Dim _transactionOpened As Boolean = False

        ' A Boolean setting read from the PropertyManager gates the whole feature. When it is off,
        ' the method reports success without touching anything.
        If Not ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250207839)) Then
            Return True
        End If

        Try
            Debug.Print(
                String.Format("Methode '{0}' für FA '{1}' ({2}) gestartet...",
                              "UnterFaEinfuegen",
                              _mainFa.BelegHandle.ToString(),
                              _mainFa.Artikelnummer)
            )

            ' A main FA without sub-FAs, or one not yet saved (handle 0), is treated as nothing to
            ' do and reported as success.
            If _mainFa.Belege.Count = 0 Then
                Return True
            End If

            If _mainFa.BelegHandle = 0 Then
                Debug.Print(String.Format("FA '{0}' noch nicht gespeichert.", _mainFa.BelegHandle))
                Return True
            End If

            ' FA einlesen
            If Not prepareFaBelege(_mainFa) Then
                _firstFA = True
            End If

            If _firstFA Then
                ' Jumps to END_METH and skips the transaction entirely, so the method returns
                ' False.
                GoTo END_METH
            End If

            ' All saving and deleting from here to the commit share this transaction.
            ' _transactionOpened tells the Finally block whether a rollback is still owed.
            _man.MainDevice.GenericConnection.BeginTransaction()
            _transactionOpened = True

            For i As Integer = 0 To _mainFa.Belege.Count - 1

                If _firstFA Then
                    Exit For
                End If

                _fa = _mainFa.Belege(i)

                Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "wird hochgezogen..."))

                ' The main FA position that caused this sub-FA is the anchor after which the
                ' sub-FA's positions are inserted. UnterFaEinfuegenSub throws for a value of zero
                ' or less.
                _faId = _fa.VerursacherPositionsHandleIntern

                ' A failing sub-FA stops the loop. Positions already inserted remain in the
                ' in-memory main FA, but the rollback below keeps them out of the database.
                If Not UnterFaEinfuegenSub(_mainFa, _fa, _faId) Then
                    _firstFA = True
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "Abbruch!"))
                    Exit For
                End If

            Next

            _fa = Nothing

            If Not _firstFA Then
                Debug.Print(
                    String.Format("FA '{0}' {1}",
                                  _mainFa.BelegHandle.ToString(),
                                  "Unterfertigungsaufträge aus Hauptfertigungsauftrag entfernen und löschen...")
                )

                ' Runs backwards because deleteFaBeleg removes each sub-FA from _mainFa.Belege by
                ' index. Excluded sub-FAs are left in place.
                For i As Integer = _mainFa.Belege.Count - 1 To 0 Step -1

                    If _firstFA Then
                        Exit For
                    End If

                    _fa = _mainFa.Belege(i)

                    If Not deleteFaBeleg(_fa) Then
                        _firstFA = True
                    End If

                    _fa = Nothing

                Next
            End If

            If Not _firstFA Then
                Debug.Print(
                    String.Format("FA '{0}' {1}",
                                  _mainFa.BelegHandle.ToString(),
                                  "geänderten Hauptfertigungsauftrag speichern...")
                )

                ' The first save stores the merged positions. updatePositionen runs afterwards and
                ' reads the copies' BelegPositionsHandle values, and the changes it makes need the
                ' second save below.
                _mainFa.Recalc()
                If Not _mainFa.Save() Then
                    Debug.Print(
                        String.Format("FA '{0}' {1}",
                                      _mainFa.BelegHandle.ToString(),
                                      "Speichern fehlgeschlagen")
                    )
                    _errors.AppendError(25020, String.Format("FA '{0}' {1}", _mainFa.BelegHandle.ToString(), "Speichern fehlgeschlagen"))
                    _firstFA = True
                End If
            End If

            If Not _firstFA Then
                ' Update Positionen
                Debug.Print(
                    String.Format("FA '{0}' {1}",
                                  _mainFa.BelegHandle.ToString(),
                                  "Positionen aktualisieren...")
                )

                If Not updatePositionen() Then
                    _firstFA = True
                End If

            End If

            If Not _firstFA Then

                ' Change Unter-FAs (Verursacher)
                Debug.Print(
                    String.Format("FA '{0}' {1}",
                                  _mainFa.BelegHandle.ToString(),
                                  "geänderten Hauptfertigungsauftrag speichern...")
                )

                ' The second save carries the Arbeitsplatz links set by updatePositionen. Only if
                ' it succeeds are the successor FAs in _faChanged saved, stopping at the first one
                ' that fails.
                _mainFa.Recalc()
                If _mainFa.Save() Then
                    For Each _faChangedX As Beleg In _faChanged
                        If Not _faChangedX.Save() Then
                            Debug.Print(
                                String.Format("FA '{0}' {1}",
                                              _mainFa.BelegHandle.ToString(),
                                              "Speichern fehlgeschlagen")
                            )
                            _errors.AppendError(25020, String.Format("FA '{0}' {1}", _mainFa.BelegHandle.ToString(), "Speichern fehlgeschlagen"))
                            _firstFA = True
                        End If
                        If _firstFA Then
                            Exit For
                        End If
                    Next
                Else
                    Debug.Print(
                        String.Format("FA '{0}' {1}",
                                      _mainFa.BelegHandle.ToString(),
                                      "Speichern fehlgeschlagen")
                    )

                    _errors.AppendError(25020, String.Format("FA '{0}' {1}", _mainFa.BelegHandle.ToString(), "Speichern fehlgeschlagen"))

                    _firstFA = True
                End If
            End If

            ' Resetting _transactionOpened keeps the Finally block from rolling back a transaction
            ' that was already committed or rolled back.
            If _transactionOpened Then
                If Not _firstFA Then
                    ' Commit 
                    _man.MainDevice.GenericConnection.CommitTransaction()
                Else
                    ' Rollback 
                    _man.MainDevice.GenericConnection.RollbackTransaction()
                End If
                _transactionOpened = False
            End If

            If Not _firstFA Then
                ' Terminieren runs after the commit, outside the transaction. A failure only adds
                ' a warning and does not change the result.
                If Not _mainFa.Terminieren() Then
                    errors.AppendWarning(25020, String.Format("FA '{0}' {1}", _mainFa.BelegHandle.ToString(), "Terminieren fehlgeschlagen."))
                End If

            End If

END_METH:
            ' END_METH is reached both by the GoTo after a failed preparation and by the normal
            ' path through the transaction.
            _successHauptFA = Not _firstFA
            Return _successHauptFA

        Catch ex As Exception
            Throw ex
        Finally
            ' The flag is still set here only when an exception left the Try after
            ' BeginTransaction. The transaction is then rolled back before the exception
            ' propagates.
            If _transactionOpened Then
                ' Rollback 
                _man.MainDevice.GenericConnection.RollbackTransaction()
                _transactionOpened = False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Drops the Mandant, the main FA and the error list, and empties the exclusion list and both
    ''' position dictionaries. UnterFaEinfuegen cannot run again until Initialize is called.
    ''' </summary>
    Public Sub Clear()
        Try
            _man = Nothing

            If Not _faExcludeList Is Nothing Then
                _faExcludeList.Clear()
            End If
            _faExcludeList = Nothing


            If Not _faPositionenRemoved Is Nothing Then
                _faPositionenRemoved.Clear()
            End If

            _faPositionenRemoved = Nothing

            If Not _faPositionenInserted Is Nothing Then
                _faPositionenInserted.Clear()
            End If

            _faPositionenInserted = Nothing


            _mainFa = Nothing

            _errors = Nothing

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns the same object that Initialize stored or created. The private methods append their
    ''' warnings and errors through this property.
    ''' </summary>
    Public ReadOnly Property errors() As ApplicationStateInfo
        Get
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Copies the positions of subFa into mainFa after the position with handle mainPosHandle, then
    ''' recurses into subFa's own sub-FAs with the same anchor. Returns True without copying for
    ''' excluded or Packstück FAs, and False as soon as an insert or a nested call fails.
    ''' </summary>
    Private Function UnterFaEinfuegenSub(ByVal mainFa As Beleg,
                                         ByVal subFa As Beleg,
                                         ByVal mainPosHandle As Integer) As Boolean

        Dim _exitProc As Boolean = False
        Dim _fa As Beleg = Nothing
        Dim _faPos As BelegPosition = Nothing


        If mainFa Is Nothing Then Throw New ArgumentNullException("mainFa")
        If subFa Is Nothing Then Throw New ArgumentNullException("subFa")

        If mainPosHandle <= 0 Then Throw New ArgumentNullException("mainPosHandle")




        Try
            Debug.Print(
                String.Format("Methode '{0}' für Unter-FA '{1}' ({2}) gestartet...",
                              "UnterFaEinfuegenSub",
                              subFa.BelegHandle.ToString(),
                              subFa.Artikelnummer)
            )

            ' Prüfen auf Ausschlussliste 
            Dim excludeFaID As Integer

            ' An FA on the exclusion list is skipped but counts as success, so the caller goes on
            ' with the next sub-FA.
            For Each excludeFaID In _faExcludeList
                If excludeFaID = subFa.BelegHandle Then
                    Return True
                End If
            Next

            ' Prüfen auf Packstueck
            If checkPackstueck(subFa) Then

                Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Abbruch, da IstPackstueck"))
                ' A sub-FA below a Packstück position is excluded together with its subtree. The
                ' exclusion also keeps deleteFaBeleg from deleting it.
                If Not _faExcludeList.Contains(subFa.BelegHandle) Then
                    addExcludeFaBeleg(subFa)
                End If
                Return True
            End If

            ' FA-Positionen einfügen erst als akt Hauptbaugruppe
            For iPos As Integer = subFa.Positionen.Count - 1 To 0 Step -1

                If _exitProc Then
                    Exit For
                End If

                ' Walking backwards while inserting each copy right after the same anchor keeps
                ' the original order. Positions A, B and C are inserted as C, then B, then A at
                ' anchor+1, which gives A, B, C.
                _faPos = subFa.Positionen(iPos)

                ' There are three cases. A position with no internal successor is copied with its
                ' successor cleared. A Packstück position is copied and keeps its successor. Any
                ' other position stands for a deeper sub-FA and is not copied; its content comes
                ' from the recursion below.
                If _faPos.BelegHandleNachfolgerIntern = 0 Then
                    ' ===> Unterbaugruppe führt Nachfolger befriedigt durch
                    ' Position einfügen
                    If Not insertFaPosition(mainFa, subFa, _faPos, mainPosHandle, False) Then
                        _errors.AppendError(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "Position einfügen fehlgeschlagen"))
                        _exitProc = True
                        Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Abbruch!"))
                        Exit For
                    End If
                ElseIf ConversionHelper.ToBoolean(_faPos.UserProperties("USER_IstPackstueck").Value) Then
                    ' ===> Unterbaugruppe führt Nachfolger nicht befriedigt durch
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Position ist Packstück"))

                    ' Position einfügen
                    If Not insertFaPosition(mainFa, subFa, _faPos, mainPosHandle, True) Then
                        _errors.AppendError(25020, String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Position einfügen fehlgeschlagen"))
                        _exitProc = True
                        Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Abbruch!"))
                        Exit For
                    End If
                Else
                    ' ===> Unterbaugruppe führt Nachfolger nicht befriedigt durch
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Position ist Unterbaugruppe"))

                End If

            Next

            _faPos = Nothing

            If _exitProc Then
                Return False
            End If

            ' Every nested sub-FA uses the same anchor, so its positions are inserted directly
            ' after the anchor and end up ahead of the positions of the FA above it.
            For i As Integer = subFa.Belege.Count - 1 To 0 Step -1

                If _exitProc Then
                    Exit For
                End If

                _fa = subFa.Belege(i)

                Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "in Arbeit (Unterbaugruppe)"))

                If Not UnterFaEinfuegenSub(mainFa, _fa, mainPosHandle) Then
                    _exitProc = True
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "Abbruch!"))
                    Exit For
                End If
            Next

            _fa = Nothing

            Return Not _exitProc

        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Inserts into mainFa a copy of faPos, placed right after the position whose handle is
    ''' mainPosHandle, and records both the original and the copy for updatePositionen.
    ''' </summary>
    Private Function insertFaPosition(ByVal mainFa As Beleg,
                                      ByVal subFa As Beleg,
                                      ByVal faPos As BelegPosition,
                                      ByVal mainPosHandle As Integer,
                                      ByVal istPackstueck As Boolean
                                     ) As Boolean

        Dim _exitProc As Boolean = False
        ' Neue Position
        Dim _faPos As BelegPosition = Nothing

        Dim _posMain As BelegPosition = Nothing

        ' Index Einfügeposition
        Dim posIndex As Integer = 0

        Dim _prefixPosPopNr As String = String.Empty

        If mainFa Is Nothing Then Throw New ArgumentNullException("mainFa")
        If subFa Is Nothing Then Throw New ArgumentNullException("subFa")
        If faPos Is Nothing Then Throw New ArgumentNullException("faPos")


        Try
            Debug.Print(
                String.Format("Methode '{0}' für Unter-FA '{1}' ({2}) gestartet...",
                              "insertFaPosition",
                              subFa.BelegHandle.ToString(),
                              subFa.Artikelnummer + " Ress.: " + faPos.RessourceNummer)
            )

            ' Clone
            _faPos = New BelegPosition
            ' The copy is a new BelegPosition initialized for the Mandant and filled from faPos by
            ' CopyValues.
            _faPos.Initialize(_man)
            ' Copy Positionen Unter-FA to Haupt-FA
            _faPos.CopyValues(faPos)

            ' Both dictionaries use the key "#" plus the original handle. OrderedDictionary.Add
            ' throws on a duplicate key, so the same original position can be copied only once
            ' between two Initialize calls.
            _faPositionenRemoved.Add("#" & faPos.BelegPositionsHandle, faPos)
            _faPositionenInserted.Add("#" & faPos.BelegPositionsHandle, _faPos)

            ' ===> Ressource entfernen
            _faPos.BelegPositionsHandleArbeitsplatz = 0

            ' The Arbeitsplatz link set to 0 above is restored by updatePositionen when the
            ' referenced position was copied too. For a Packstück the successor handles stay. The
            ' successor FA's Verursacher that pointed to subFa and this position is redirected to
            ' mainFa with VerursacherHandle 0, a placeholder that updatePositionen later fills.
            If istPackstueck Then
                ' ===> Bei Packstück Nachfolger kopieren 
                _faPos.BelegHandleNachfolger = faPos.BelegHandleNachfolger
                _faPos.BelegHandleNachfolgerIntern = faPos.BelegHandleNachfolgerIntern

                ' Modul übernehmen
                Dim _belege As BelegCollection = Nothing

                _belege = New BelegCollection
                BelegToBelegeCollection(subFa, _belege)

                ' Only the first FA whose handle equals the position's successor is searched.
                ' Every matching Verursacher entry in that FA is redirected.
                For Each _faX As Beleg In _belege
                    If _faX.BelegHandle = faPos.BelegHandleNachfolger Then
                        For Each _verursX As BelegVerursacher In _faX.VerursacherCollection
                            If _verursX.ReferenzHandle = subFa.BelegHandle And _verursX.VerursacherHandle = faPos.BelegPositionsHandle Then
                                _verursX.ReferenzHandle = mainFa.BelegHandle
                                _verursX.VerursacherHandle = 0
                                _exitProc = False
                            End If
                        Next
                        Exit For
                    End If
                Next

                _belege.Clear()
                _belege = Nothing


                ' ===> Position einfügen gemäss xls bei Packstuck nicht befriedigte Positionen unterhalb der Unterbaugruppe
            Else
                ' ===> bei Unterbaugruppe Nachfolger entfernen
                If _faPos.BelegHandleNachfolger <> 0 Or _faPos.BelegHandleNachfolgerIntern <> 0 Then
                    _faPos.BelegHandleNachfolger = 0
                    _faPos.BelegHandleNachfolgerIntern = 0
                End If
            End If
            _posMain = Nothing

            ' Position aufsuchen
            posIndex = 0
            ' Finds the index of the anchor. When no position has mainPosHandle, posIndex stays 0
            ' and the copy is inserted at index 1.
            For iPosFA As Integer = 0 To mainFa.Positionen.Count - 1
                _posMain = mainFa.Positionen(iPosFA)

                If _posMain.BelegPositionsHandle = mainPosHandle Then
                    posIndex = iPosFA
                    _posMain = Nothing
                    Exit For
                End If

                _posMain = Nothing
            Next

            ' prefix Belegnummer
            _prefixPosPopNr = getBelegPrefix(subFa)

            If Info.IsNullOrEmpty(_prefixPosPopNr) Then
                _faPos.PositionExternAnzeige = faPos.PositionExternAnzeige
            Else
                _faPos.PositionExternAnzeige =
                    Left(_prefixPosPopNr + "." + faPos.PositionExternAnzeige, 11)
            End If


            ' Bei gewissen Positionen Menge oder Stückzeit umrechnen

            If faPos.PositionType = CType(90, PositionstypBelegposition) Or
                faPos.PositionType = CType(94, PositionstypBelegposition) Then

                ' For the position types cast from 90 and 94, Menge is scaled by the sub-FA
                ' quantity over the main-FA quantity; for type 95, Stueckzeit is scaled instead.
                ' For example, a sub-FA quantity of 20, a main quantity of 10 and Menge 3 give 3 *
                ' (20 / 10) = 6. Equal quantities or a main quantity of zero leave the value as
                ' copied.
                If subFa.Fertigungsmenge <> mainFa.Fertigungsmenge And
                    mainFa.Fertigungsmenge <> Decimal.Zero Then
                    _faPos.Menge = faPos.Menge * (subFa.Fertigungsmenge / mainFa.Fertigungsmenge)
                End If
            ElseIf faPos.PositionType = CType(95, PositionstypBelegposition) Then
                If subFa.Fertigungsmenge <> mainFa.Fertigungsmenge And
                    mainFa.Fertigungsmenge <> Decimal.Zero Then
                    _faPos.Stueckzeit = faPos.Stueckzeit * (subFa.Fertigungsmenge / mainFa.Fertigungsmenge)

                End If
            Else

                '  Position kopieren
            End If

            ' Inserting at posIndex + 1 puts the copy directly after the anchor, ahead of copies
            ' inserted earlier for the same anchor.
            mainFa.Positionen.Insert(posIndex + 1, _faPos)

            Return Not _exitProc

        Catch ex As Exception
            Throw ex
        Finally
        End Try


    End Function


    ''' <summary>
    ''' Recursively checks every sub-FA below mainFa. Those that must not be merged are put on the
    ''' exclusion list together with their subtrees, and a warning is appended for each reason.
    ''' Returns False only when a nested call returns False.
    ''' </summary>
    Private Function prepareFaBelege(ByVal mainFa As Beleg) As Boolean

        Dim _exitProc As Boolean = False
        Dim _excludeFa As Boolean = False

        Dim _fa As Beleg = Nothing

        Try
            For Each _fa In mainFa.Belege
                If _exitProc Then
                    Exit For
                End If

                _excludeFa = False

                ' Hauptfertigungsauftrag selber abfragen
                If _fa.BelegHandle = mainFa.BelegHandle Then
                    Continue For
                End If

                Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "prüfen..."))

                ' Não pode estar bloqueado
                If Not _excludeFa And _fa.IstGesperrt Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist gesperrt"))
                    errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist gesperrt"))
                    _excludeFa = True
                End If

                ' Não poder estar iniciada
                If Not _excludeFa And _fa.IstBegonnen Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist begonnen"))
                    errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist begonnen"))
                    _excludeFa = True
                End If

                ' Não poder estar concluida
                If Not _excludeFa And _fa.IstBeendet Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist beendet"))
                    errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist beendet"))
                    _excludeFa = True
                End If

                ' Não poder estar lançado
                If Not _excludeFa And _fa.IstEingelastet Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist eingelastet"))
                    errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist eingelastet"))
                    ' An eingelastet sub-FA is not excluded outright: EinlastenUndo is tried
                    ' first, and only its failure excludes the FA. The warning is appended either
                    ' way.
                    If Not _fa.EinlastenUndo() Then
                        errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "Einlastung rückgängig fehlgeschlagen."))
                        _excludeFa = True
                    End If
                End If

                ' Überprüfen, ob es ein Packstück ist
                If Not _excludeFa And checkPackstueck(_fa) Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist Packstück"))
                    errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ist Packstück"))
                    _excludeFa = True
                End If

                ' Only sub-FAs that stay included are descended into. For an excluded one,
                ' addExcludeFaBeleg excludes its whole subtree instead.
                If Not _excludeFa And _fa.Belege.Count > 0 Then
                    If Not prepareFaBelege(_fa) Then
                        _exitProc = True
                        Debug.Print(String.Format("Fertigungsauftrag '{0}' prüfen fehlgeschlagen.", _fa.BelegHandle.ToString()))
                        errors.AppendError(25020, String.Format("Fertigungsauftrag '{0}' prüfen fehlgeschlagen.", _fa.BelegHandle.ToString()))
                    End If
                End If

                If _excludeFa Then
                    Debug.Print(String.Format("Unter-FA '{0}' {1}", _fa.BelegHandle.ToString(), "ausschliessen"))
                    addExcludeFaBeleg(_fa)
                End If

            Next

            Return Not _exitProc

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Runs after the first save of the main FA. For each copied position it restores the
    ''' Arbeitsplatz link to the matching copy. It also ties the copy to its successor FA through a
    ''' type-70 Verursacher that references the main FA, and collects the changed successor FAs in
    ''' _faChanged.
    ''' </summary>
    Private Function updatePositionen() As Boolean
        Dim _exitProc As Boolean = False
        Dim _faPosX As BelegPosition = Nothing
        Dim _belege As BelegCollection = Nothing


        Dim i As Integer = 0
        Dim faPosOrig As BelegPosition = Nothing
        Dim faPOrigX As BelegPosition = Nothing

        Dim _isParentId As Boolean = False
        Dim _faChild As Beleg = Nothing

        Try

            _belege = New BelegCollection
            ' The tree is gathered after deleteFaBeleg has removed the merged sub-FAs from
            ' _mainFa.Belege. A successor not found in it is loaded by handle below.
            BelegToBelegeCollection(_mainFa, _belege)
            'HINWEIS: Bei Unterfertigungsauftrag befriedigt im Hauptfa als Bereitstellung zugeordnet.
            'Das Mobelteil ist aber noch in der Unter-Baugruppe verbaut

            For i = 0 To _faPositionenRemoved.Count - 1

                ' Index access follows insertion order, and the copy is looked up under the same
                ' key as the original.
                faPosOrig = _faPositionenRemoved(i)
                _faPosX = _faPositionenInserted("#" & faPosOrig.BelegPositionsHandle)

                ' ArbeitsplatzPos
                If faPosOrig.BelegPositionsHandleArbeitsplatz > 0 Then
                    If _faPositionenInserted.Contains("#" & faPosOrig.BelegPositionsHandleArbeitsplatz) Then
                        faPOrigX = _faPositionenInserted("#" & faPosOrig.BelegPositionsHandleArbeitsplatz)
                        If Not _faPosX.BelegPositionsHandleArbeitsplatz = faPOrigX.BelegPositionsHandle Then
                            _faPosX.BelegPositionsHandleArbeitsplatz = faPOrigX.BelegPositionsHandle
                        End If
                        faPOrigX = Nothing

                    End If
                End If


                'Aktualisieren der Nachfolger
                ' Bei Packstück Nachfolger kopieren 
                ' FA-ID Nachfolger
                ' Position ist ANProposition UnterFA
                ' Update Bereitstellung of Child FA

                If _faPosX.BelegHandleNachfolger > 0 Then
                    _isParentId = False
                    For Each _faX As Beleg In _belege
                        If _faX.BelegHandle = _faPosX.BelegHandleNachfolger Then
                            _isParentId = True
                            'Einfügen der Unterfertigungsauftrag ID
                            _faChild = _faX
                            Exit For
                        End If
                    Next
                    If Not _isParentId Then
                        Debug.Print(String.Format("Sub-FA für Nachfolger-ID '{0}' {1}", _faPosX.BelegHandleNachfolger.ToString(), "nicht gefunden"))

                        _faChild = New Beleg(_man)
                        ' A successor that cannot be loaded is skipped without an error.
                        If Not _faChild.Load(_faPosX.BelegHandleNachfolger) Then
                            _faChild = Nothing
                        End If

                    End If

                    If Not _faChild Is Nothing Then
                        'Prüfen ob FA Position in Packstück, ansonsten als Bereitstellung anfügen an parent packstück

                        _isParentId = False
                        For Each _verursX As BelegVerursacher In _faChild.VerursacherCollection
                            ' Takes the first placeholder left by insertFaPosition. It gets
                            ' the copy's handle, and the copy's quantity when that differs.
                            If _verursX.VerursacherTyp = CType(70, DispositionBedarfsverursacher) And
                               _verursX.ReferenzHandle = _mainFa.BelegHandle And
                               _verursX.VerursacherHandle = 0 Then

                                _isParentId = True
                                If _verursX.Menge <> _faPosX.Menge Then
                                    ' A failing TransformMenge is ignored, and Menge and
                                    ' MengeBasis keep their previous values.
                                    Try
                                        _verursX.MengeBasis = TransformMenge(_man,
                                                                _faPosX.RessourceNummer,
                                                                _faPosX.Menge,
                                                                False
                                                            )
                                        _verursX.Menge = _faPosX.Menge
                                    Catch ex As Exception
                                        'NOP
                                    End Try
                                End If
                                _verursX.VerursacherHandle = _faPosX.BelegPositionsHandle
                                ' Each successor FA is queued for saving only once, however many
                                ' copies point to it.
                                If Not _faChanged.Contains(_faChild) Then
                                    _faChanged.Add(_faChild)
                                End If
                                Exit For
                            End If
                        Next
                        ' When no placeholder is found, a new type-70 Verursacher for the main FA
                        ' and the copy is added. If TransformMenge throws, MengeBasis keeps the
                        ' new object's default while Menge is already set.
                        If Not _isParentId Then
                            ' Verursacher Bereitstellung anfügen
                            Dim _verurs As New BelegVerursacher
                            _verurs.VerursacherTyp = CType(70, Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher)
                            _verurs.ReferenzHandle = _mainFa.BelegHandle
                            _verurs.VerursacherHandle = _faPosX.BelegPositionsHandle
                            _verurs.Menge = _faPosX.Menge
                            Try
                                _verurs.MengeBasis = TransformMenge(_man,
                                                        _faPosX.RessourceNummer,
                                                        _faPosX.Menge,
                                                        False
                                                    )
                            Catch ex As Exception
                                'NOP
                            End Try

                            _faChild.VerursacherCollection.Add(_verurs)
                            If Not _faChanged.Contains(_faChild) Then
                                _faChanged.Add(_faChild)
                            End If
                        End If
                    End If

                    _faChild = Nothing
                End If

                ' Folgeansetzen
                faPosOrig = Nothing
                _faPosX = Nothing

            Next

            _belege.Clear()
            _belege = Nothing


            Return Not _exitProc

        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Deletes subFa after first deleting its sub-FAs bottom-up, unless subFa is on the exclusion
    ''' list; in that case it and its subtree stay. A failed child makes the result False, but the
    ''' siblings and subFa itself are still processed.
    ''' </summary>
    Private Function deleteFaBeleg(ByVal subFa As Beleg) As Boolean

        Dim _exitProc As Boolean = False
        Dim _isId As Boolean = False

        Dim _fa As Beleg = Nothing

        Try
            _isId = False
            Debug.Print(
               String.Format("Sub-FA '{0}' {1}",
                             subFa.BelegHandle.ToString(),
                             "Unterfertigungsauftrag entfernen und löschen..."
                            )
           )


            For Each excludeFaID As Integer In _faExcludeList
                If excludeFaID = subFa.BelegHandle Then
                    _isId = True
                    Exit For
                End If
            Next

            If Not _isId Then
                'Loo alle Ops löschen
                For i As Integer = subFa.Belege.Count - 1 To 0 Step -1
                    _fa = subFa.Belege(i)
                    If Not deleteFaBeleg(_fa) Then
                        _exitProc = True
                    End If
                    _fa = Nothing
                Next
            End If

            If Not _isId Then

                'SubFa aus Parent-Fa entfernen
                If subFa.ParentBeleg IsNot Nothing Then
                    ' Removes subFa from the parent's in-memory sub-FA list. Walking backwards
                    ' keeps the remaining indices valid for RemoveAt.
                    For i As Integer = subFa.ParentBeleg.Belege.Count - 1 To 0 Step -1
                        _fa = subFa.ParentBeleg.Belege(i)
                        If _fa.BelegHandle = subFa.BelegHandle Then
                            subFa.ParentBeleg.Belege.RemoveAt(i)
                        End If
                        _fa = Nothing
                    Next
                End If

                'Nachfoger entfernen
                If subFa.ParentBeleg IsNot Nothing Then
                    ' Parent positions whose successor is this FA are removed, and their handles
                    ' are recorded in PositionenDeleted.
                    removeNachfolger(subFa.ParentBeleg, subFa.BelegHandle, True)
                End If


                Debug.Print(String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "wird gelöscht"))
                errors.AppendWarning(25020, String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "wird gelöscht"))
                ' Delete runs after the children and the parent links are gone. A failure is
                ' logged and makes the result False.
                If Not subFa.Delete(False) Then
                    errors.AppendError(25020, String.Format("Unter-FA '{0}' {1}", subFa.BelegHandle.ToString(), "löschen fehlgeschlagen."))
                    _exitProc = True
                End If
            End If

            Return Not _exitProc

        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Builds the dotted path of display numbers from the main FA down to subFa, using the parent
    ''' positions whose internal successor is the FA. For example, if main position "20" causes S1
    ''' and S1's position "30" causes S2, S1 gives "20" and S2 gives "20.30". The result is empty
    ''' when there is no parent or no parent position points to subFa.
    ''' </summary>
    Private Function getBelegPrefix(ByVal subFa As Beleg) As String
        Dim _exitProc As Boolean = False
        Dim _parentFa As Beleg = Nothing


        Dim faPos As BelegPosition = Nothing

        Dim _isIgnoreId As Boolean = False

        Dim _prefixPosPopNr As String = String.Empty

        If subFa Is Nothing Then Throw New ArgumentNullException("subFa")

        Try
            If Not subFa.ParentBeleg Is Nothing Then
                'Parent-FA Site
                '-----------------
                ' ===> Beleg ist auf 1.Stufe
                For i As Integer = 0 To subFa.ParentBeleg.Positionen.Count - 1
                    faPos = subFa.ParentBeleg.Positionen(i)

                    If faPos.BelegHandleNachfolgerIntern = subFa.BelegHandle Then
                        ' A parent without a parent of its own is the top level, so its position
                        ' number starts the path.
                        If Not subFa.ParentBeleg.ParentBeleg Is Nothing Then
                            _prefixPosPopNr = getBelegPrefix(subFa.ParentBeleg) + "." + faPos.PositionExternAnzeige
                        Else
                            _prefixPosPopNr = faPos.PositionExternAnzeige
                        End If

                        faPos = Nothing
                        Exit For
                    End If

                    faPos = Nothing
                Next
            End If

            Return _prefixPosPopNr

        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Walks backwards because matching positions may be removed from fa.Positionen. A position
    ''' matches when either successor handle equals belID. With removePos False, both links are only
    ''' cleared.
    ''' </summary>
    Private Sub removeNachfolger(ByVal fa As Beleg, ByVal belID As Integer, ByVal removePos As Boolean)

        Dim _faPosX As BelegPosition = Nothing


        Try
            For i As Integer = fa.Positionen.Count - 1 To 0 Step -1
                _faPosX = fa.Positionen(i)
                If _faPosX.BelegHandleNachfolger = belID Or _
                    _faPosX.BelegHandleNachfolgerIntern = belID Then

                    If removePos Then
                        fa.Positionen.Remove(_faPosX)
                        ' Removed handles are prepended with a semicolon separator, and the first
                        ' entry gets none. For example, "17" becomes "42;17" after removing handle
                        ' 42.
                        If Not Info.IsNullOrEmpty(fa.PositionenDeleted) Then
                            fa.PositionenDeleted = fa.PositionenDeleted.Insert(0,
                                                                                   ";"
                                                                                  )
                        End If

                        fa.PositionenDeleted = fa.PositionenDeleted.Insert(0,
                                                                               CStr(_faPosX.BelegPositionsHandle)
                                                                              )
                    Else
                        _faPosX.BelegHandleNachfolger = 0
                        _faPosX.BelegHandleNachfolgerIntern = 0
                    End If


                End If
                _faPosX = Nothing
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when some position of the parent FA has this FA as internal successor and its
    ''' USER_IstPackstueck property converts to True. An FA without a parent returns False.
    ''' </summary>
    Private Function checkPackstueck(ByVal fa As Beleg) As Boolean
        Dim _faPosX As BelegPosition = Nothing

        Try
            If Not fa.ParentBeleg Is Nothing Then

                For i As Integer = 0 To fa.ParentBeleg.Positionen.Count - 1
                    _faPosX = fa.ParentBeleg.Positionen(i)

                    If _faPosX.BelegHandleNachfolgerIntern = fa.BelegHandle Then
                        If ConversionHelper.ToBoolean(_faPosX.UserProperties("USER_IstPackstueck").Value) Then
                            _faPosX = Nothing
                            Return True
                        End If
                    End If

                    _faPosX = Nothing
                Next
            End If

            Return False

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds the handle once and recurses into all sub-FAs, so excluding an FA excludes its whole
    ''' subtree. The sub-FAs are visited even when the FA itself was already listed.
    ''' </summary>
    Private Sub addExcludeFaBeleg(ByVal fa As Beleg)

        If fa Is Nothing Then Throw New ArgumentNullException("fa")

        Try
            If Not _faExcludeList.Contains(fa.BelegHandle) Then
                Debug.Print(String.Format("Unter-FA '{0}' {1}", fa.BelegHandle.ToString(), "zur Ausschlussliste hinzufügen"))
                _faExcludeList.Add(fa.BelegHandle)
            End If

            'Loo alle baugruppen OP löschen
            For i As Integer = fa.Belege.Count - 1 To 0 Step -1
                Dim _fa As Beleg = fa.Belege(i)
                addExcludeFaBeleg(_fa)
                _fa = Nothing
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class

#End Region
