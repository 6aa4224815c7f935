' Copies values from an import record set onto MDE document headers, positions and position
' references, checks the outcome, and releases the importer's collections on dispose.
' SetMdeBelegProperties and SetMdeBelegPositionProperties each build comma-separated column lists
' from two sources: mapping items whose import column is in the import definition, and "USER_"
' columns not listed by GetImportSpalten2. Each list goes to
' BasicBelegeFunctions.SetObjectProperties along with one shared ApplicationStateInfo that is
' checked afterwards. Errors in that state make the method return False, while warnings are
' recorded and still return True. The single-property functions return True for null fields and
' for listed "<Code>" options, and throw NotImplementedException otherwise.
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper
Imports TraceLog = belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

Namespace BusinessLogic
    ''' <summary>
    ''' Klasse für den Import
    ''' </summary>
    Partial Public Class BelegImporter
        Inherits ImporterBase

#Region "Destruktor und DisposeMethoden"

        ''' <summary>
        ''' Set at the end of Dispose(Boolean) whether or not disposing is True, so any later call
        ''' skips the cleanup block entirely.
        ''' </summary>
        Private _disposedValue As Boolean
        ''' <summary>
        ''' Stock functions tied to a document date and year; SetBelegdatumAndBelegjahr replaces it
        ''' and Dispose drops it.
        ''' </summary>
        Private _lagerFunctions As LagerFunctions

        ''' <summary>
        ''' Die Ressourcen freigeben.
        ''' </summary>
        ''' <param name="disposing">True, wenn verwaltete Ressourcen freigegeben werden sollen</param>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            ' Guards against a second cleanup; without it, the second call would hit
            ' already-Nothing fields and call MyBase.Dispose again.
            If Not _disposedValue Then
                ' Managed fields are released only when disposing is True; with False, only the
                ' flag below changes.
                If disposing Then
                    ' Each collection is cleared before its reference is dropped, so other holders
                    ' of the same instance also see it empty.
                    If _mapping IsNot Nothing Then
                        _mapping.Clear()
                        _mapping = Nothing
                    End If
                    If _mdeBelege IsNot Nothing Then
                        _mdeBelege.Clear()
                        _mdeBelege = Nothing
                    End If
                    If _artikelHelperCollection IsNot Nothing Then
                        _artikelHelperCollection.Clear()
                        _artikelHelperCollection = Nothing
                    End If
                    If _lagerFunctions IsNot Nothing Then _lagerFunctions = Nothing
                    _mdeBelegart = Nothing
                    _abfBelegart = Nothing
                    If _palettenManager IsNot Nothing Then
                        ' The manager is typed without IDisposable here, so it is cast to run its
                        ' own Dispose before the reference is cleared.
                        CType(_palettenManager, IDisposable).Dispose()
                        _palettenManager = Nothing
                    End If
                    If _palettenLagerpositionen IsNot Nothing Then
                        _palettenLagerpositionen.Clear()
                        _palettenLagerpositionen = Nothing
                    End If
                    ' Base cleanup runs after this class's own fields are released, and the log
                    ' reference is dropped only after it.
                    MyBase.Dispose()
                    If _log IsNot Nothing Then
                        Log.DebugFormat("[{0}] {1}: {2}", LogName, NameOf(BelegImporter), "[Dispose]: noop")
                        _log = Nothing
                    End If
                    TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, NameOf(BelegImporter), "[Dispose]: noop")
                End If
            End If
            ' Marks the instance as disposed even for disposing = False.
            _disposedValue = True
        End Sub

        ''' <summary>
        ''' Die Ressourcen freigeben.
        ''' </summary>
        Public Overloads Sub Dispose()
            ' Usual dispose pattern: release managed state first, then tell the garbage collector
            ' that no finalizer call is needed for this object.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Private Methoden"

        ''' <summary>
        ''' Die BelegProperties setzen.
        ''' </summary>
        ''' <param name="mdeBeleg">das Beleg</param>
        ''' <param name="rsUi">der UI Recordset</param>
        ''' <returns>True/False</returns>
        Private Function SetMdeBelegProperties(ByVal mdeBeleg As MdeBeleg,
                                               ByVal rsUi As IGenericRecordset) As Boolean
            ' One state object collects the results of every SetObjectProperties call in this
            ' method, so the check at the end covers both passes together.
            Dim state As New ApplicationStateInfo
            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), "gestartet.")

                Dim spaltenString As String
                Dim objectName As String = NameOf(MdeBeleg)
                ' Mapping entries for the header object; the query below keeps only those whose
                ' import column is also part of the current import definition.
                Dim importSpaltenMDEBEL As IList(Of UiBelegeMappingItem) = _mapping.GetImportSpalten1(objectName)
                'Wenn für einzelne Tabellen (Objekte) _keine_ Spalten eingetragen wurden dann beugt sich das MDE den Default-Spalten...
                importSpaltenMDEBEL = (From p In importSpaltenMDEBEL Where Me.Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList
                ' With no matching mapping entry, the mapped pass is skipped and only the USER_
                ' pass below can set header values.
                If importSpaltenMDEBEL.Any Then
                    spaltenString = ""
                    ' Joins the columns with ", " added only before non-first names, e.g. items A,
                    ' B, C give "A, B, C" with no trailing separator.
                    For Each iusp As UiBelegeMappingItem In importSpaltenMDEBEL
                        If spaltenString.Length > 0 Then
                            spaltenString &= ", "
                        End If
                        spaltenString &= iusp.ImportSpalte
                    Next
                    ' Passes Me along with the shared state, so the helper works against this
                    ' importer while adding its messages to state.
                    BasicBelegeFunctions.SetObjectProperties(Mandant, rsUi, mdeBeleg, objectName, spaltenString, state, Me)
                End If
                'Wenn für einzelne Tabellen (Objekte) _keine_ Spalten eingetragen wurden dann beugt sich das MDE den Default-Spalten...
                Dim importSpalten As IList(Of UiImportDefinitionSpalte) = Me.Importdefinition.SpaltenCollection
                'die User-Spalten
                importSpalten = (From p In importSpalten
                                 Where Len(p.Name) > Len("USER_") AndAlso
                                    String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase)).ToList
                'ist beim MDEPOSREF ..
                importSpalten = (From p In importSpalten Where Not _mapping.GetImportSpalten2(objectName).Contains(p.Name)).ToList
                ' Only names longer than "USER_" that start with it, ignoring case, reach here:
                ' "user_Farbe" passes, "USER_" alone does not. Names returned by GetImportSpalten2
                ' for this object are removed first.
                If importSpalten.Any Then
                    spaltenString = ""
                    For Each iusp As UiImportDefinitionSpalte In importSpalten
                        If spaltenString.Length > 0 Then
                            spaltenString &= ", "
                        End If
                        spaltenString &= iusp.Name
                    Next
                    BasicBelegeFunctions.SetObjectProperties(Mandant, rsUi, mdeBeleg, objectName, spaltenString, state, Me)
                End If
                ' Errors take precedence: any error returns False even if warnings exist too;
                ' warnings alone are logged and recorded but still return True.
                If state.Count > 0 Then
                    'Fehler/Warnungen ausgeben
                    Dim msg As String = UiBasicFunctions.FormatUiMessage(state.GetDescriptionSummary, rsUi)
                    If state.NumberOfErrors > 0 Then
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), msg)
                        TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), msg)
                        ' Code 25020 is recorded both on the importer and on the document, so
                        ' callers can find the failure from either.
                        Errors.AppendError(25020, msg)
                        mdeBeleg.Errors.AppendError(25020, msg)
                        Return False
                    ElseIf state.NumberOfWarnings > 0 Then
                        Log.WarnFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), msg)
                        TraceLog.LogWarning("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), msg)
                        Errors.AppendWarning(25020, msg)
                        ' The document's Errors is cast to ApplicationStateInfo to reach
                        ' AppendWarning.
                        CType(mdeBeleg.Errors, ApplicationStateInfo).AppendWarning(25020, msg)
                    End If
                End If
                Return True
            Catch ex As Exception
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), ex.Message)
                TraceLog.LogError("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), ex.Message)
                TraceLog.LogException(ex)
                ToolsErrors.LogError(ex, Errors)
                Return False
            Finally
                ' Runs on every exit, including the early Return statements above.
                Log.DebugFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegProperties), "beendet.")
            End Try
        End Function

        ''' <summary>
        ''' Die BelegPositionProperties setzen.
        ''' </summary>
        ''' <param name="mdePos">die Position</param>
        ''' <param name="rsUi">der Kopfsatz vom Importdokument</param>
        ''' <returns>True/False</returns>
        Private Function SetMdeBelegPositionProperties(ByVal mdePos As MdeBelegPosition,
                                                       ByVal rsUi As IGenericRecordset) As Boolean
            ' Same two passes as for the header, applied to the position, then a third pass for
            ' the position reference; all three share this state.
            Dim state As New ApplicationStateInfo
            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), "gestartet.")

                Dim spaltenString As String
                Dim objectName As String = NameOf(MdeBelegPosition)
                Dim importSpaltenMDEBELPOS As IList(Of UiBelegeMappingItem) = _mapping.GetImportSpalten1(objectName)
                'Wenn für einzelne Tabellen (Objekte) _keine_ Spalten eingetragen wurden dann beugt sich das MDE den Default-Spalten...
                importSpaltenMDEBELPOS = (From p In importSpaltenMDEBELPOS Where Me.Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList
                If importSpaltenMDEBELPOS.Any Then
                    spaltenString = ""
                    For Each iusp As UiBelegeMappingItem In importSpaltenMDEBELPOS
                        If spaltenString.Length > 0 Then
                            spaltenString &= ", "
                        End If
                        spaltenString &= iusp.ImportSpalte
                    Next
                    BasicBelegeFunctions.SetObjectProperties(Mandant, rsUi, mdePos, objectName, spaltenString, state, Me)
                End If
                'Wenn für einzelne Tabellen (Objekte) _keine_ Spalten eingetragen wurden dann beugt sich das MDE den Default-Spalten...
                Dim importSpalten As IList(Of UiImportDefinitionSpalte) = Me.Importdefinition.SpaltenCollection
                'die User-Spalten
                importSpalten = (From p In importSpalten
                                 Where Len(p.Name) > Len("USER_") AndAlso
                                    String.Equals(Left(p.Name, Len("USER_")), "USER_", StringComparison.InvariantCultureIgnoreCase)).ToList
                'ist beim MDEPOSREF ..
                importSpalten = (From p In importSpalten Where Not _mapping.GetImportSpalten2(objectName).Contains(p.Name)).ToList
                If importSpalten.Any Then
                    spaltenString = ""
                    For Each iusp As UiImportDefinitionSpalte In importSpalten
                        If spaltenString.Length > 0 Then
                            spaltenString &= ", "
                        End If
                        spaltenString &= iusp.Name
                    Next
                    BasicBelegeFunctions.SetObjectProperties(Mandant, rsUi, mdePos, objectName, spaltenString, state, Me)
                End If
                'PositionsReferenz
                objectName = NameOf(MdePositionReferenz)
                ' Third pass: mapped columns of MdePositionReferenz, filtered against the import
                ' definition like the passes above.
                importSpaltenMDEBELPOS = _mapping.GetImportSpalten1(objectName)
                'Wenn für einzelne Tabellen (Objekte) _keine_ Spalten eingetragen wurden dann beugt sich das MDE den Default-Spalten...
                importSpaltenMDEBELPOS = (From p In importSpaltenMDEBELPOS Where Me.Importdefinition.SpaltenCollection.Contains(p.ImportSpalte)).ToList
                If importSpaltenMDEBELPOS.Any Then
                    spaltenString = ""
                    For Each iusp As UiBelegeMappingItem In importSpaltenMDEBELPOS
                        If spaltenString.Length > 0 Then
                            spaltenString &= ", "
                        End If
                        spaltenString &= iusp.ImportSpalte
                    Next
                    ' Reference values are set only when the position has exactly one reference;
                    ' with zero or several, these columns are skipped without any message in
                    ' state.
                    If mdePos.MdePosReferenzen.Count = 1 Then
                        BasicBelegeFunctions.SetObjectProperties(Mandant, rsUi, mdePos.MdePosReferenzen(0), objectName, spaltenString, state, Me)
                    End If
                End If
                ' Same precedence as for the header: errors return False and mark the position,
                ' while warnings only return True after recording.
                If state.Count > 0 Then
                    'Fehler/Warnungen ausgeben
                    Dim msg As String = UiBasicFunctions.FormatUiMessage(state.GetDescriptionSummary, rsUi)
                    If state.NumberOfErrors > 0 Then
                        Log.ErrorFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), msg)
                        TraceLog.LogError("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), msg)
                        Errors.AppendError(25020, msg)
                        mdePos.Errors.AppendError(25020, msg)
                        Return False
                    ElseIf state.NumberOfWarnings > 0 Then
                        Log.WarnFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), msg)
                        TraceLog.LogWarning("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), msg)
                        Errors.AppendWarning(25020, msg)
                        CType(mdePos.Errors, ApplicationStateInfo).AppendWarning(25020, msg)
                    End If
                End If
                Return True
            Catch ex As Exception
                ' Exceptions are logged and recorded in Errors, then turned into False, so the
                ' caller sees failure without an exception.
                Log.Error($"[{NameOf(SetMdeBelegPositionProperties)}] {NameOf(Exception)}: {ex.Message}")
                TraceLog.LogError($"[{NameOf(SetMdeBelegPositionProperties)}] {NameOf(Exception)}: {ex.Message}")
                TraceLog.LogException(ex)
                ToolsErrors.LogError(ex, Errors)
                Return False
            Finally
                Log.DebugFormat("[{0}] {1}: {2}", LogName, NameOf(SetMdeBelegPositionProperties), "beendet.")
            End Try
        End Function

#End Region


#Region "Ext. Methoden/Funktionen/Subs"

        Public Overrides Function SetBelegdatumAndBelegjahr(ByVal datum As Date,
                                                             Optional ByVal jahr As Short = 0) As Boolean
            ' The base result is evaluated before deciding whether to rebuild the stock functions.
            Dim ret = MyBase.SetBelegdatumAndBelegjahr(datum, jahr)
            ' A new LagerFunctions is built for the given date and year whenever the base call
            ' succeeds, and also when none exists yet even though the base call failed. The result
            ' of the base call is returned. A failed call with existing stock functions keeps the
            ' old ones and returns False.
            If ret Or _lagerFunctions Is Nothing Then
                ' jahr is passed on unchanged, so the default 0 also reaches LagerFunctions.
                _lagerFunctions = New LagerFunctions(Mandant, datum, jahr)
                Return ret
            End If
            Return False
        End Function

        ''' <summary>
        ''' Die Beleg-Properties übertragen.
        ''' </summary>
        ''' <param name="mdeBeleg">Das Beleg</param>
        ''' <param name="propName">Die Properties-Name</param>
        ''' <param name="fieldName">Der Feldname</param>
        ''' <param name="rsUi">Der UI-Recordset</param>
        ''' <returns>True/False</returns>
        Friend Function SetMdeBelegProperty(ByVal mdeBeleg As MdeBeleg,
                                            ByVal propName As String,
                                            ByVal fieldName As String,
                                            ByVal rsUi As IGenericRecordset) As Boolean
            ' An empty property or field name is the only case that returns False.
            If String.IsNullOrEmpty(propName) Then Return False
            If String.IsNullOrEmpty(fieldName) Then Return False
            ' A DBNull value leaves the document untouched and counts as success, so an existing
            ' value is kept.
            If rsUi.IsDBNull(fieldName) Then Return True 'nichts zu tun (nicht bei Nachrechnung verdrehen) 
            Try
                ' "<Code>" is matched ignoring case; only this property name can reach an early
                ' True for a non-null value.
                If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim spalte As String = ""
                    Try
                        ' If the lookup or the cast fails, the exception is swallowed and spalte
                        ' stays empty, which matches no option below and falls through to the
                        ' throw.
                        spalte = CType(_mapping.Item(fieldName), UiBelegeMappingItem).Optionen
                    Catch ex As Exception 'Nummer on the Map!!
                    End Try
                    ' These options need nothing done here, so a non-null value in such a column
                    ' still returns True.
                    If spalte = "EmpfaengerExtern" OrElse
                        spalte = "EmpfaengerBenutzerdefiniert" OrElse
                        spalte = NameOf(MdeBeleg.Referenznummer) OrElse
                        spalte = "ILNNummer" Then
                        'nichts zu tun 
                        Return True
                    End If
                End If
                ' Every field that reaches this point throws NotImplementedException with the
                ' field name; only the early returns above avoid it.
                Select Case fieldName
                    Case Else
                        Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                End Select
            Catch ex As Exception
                ' Logged and rethrown with Throw, which keeps the original stack trace for the
                ' caller.
                TraceLog.LogException(ex)
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Die Beleg-Properties übertragen.
        ''' </summary>
        ''' <param name="mdePos">Die Position</param>
        ''' <param name="propName">Die Properties-Name</param>
        ''' <param name="fieldName">Der Feldname</param>
        ''' <param name="rsUi">Der UI-Recordset</param>
        ''' <returns>True/False</returns>
        Friend Function SetMdeBelegPositionProperty(ByVal mdePos As MdeBelegPosition,
                                                    ByVal propName As String,
                                                    ByVal fieldName As String,
                                                    ByVal rsUi As IGenericRecordset) As Boolean
            ' Same preconditions as the header version: empty names give False, DBNull gives True
            ' without touching the position.
            If String.IsNullOrEmpty(propName) Then Return False
            If String.IsNullOrEmpty(fieldName) Then Return False
            If rsUi.IsDBNull(fieldName) Then Return True 'nichts zu tun (nicht bei Nachrechnung verdrehen) 
            Try
                If String.Equals(propName, "<Code>", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim spalte As String = ""
                    Try
                        ' A failed lookup or cast leaves spalte empty, which ends up in Case Else
                        ' and throws.
                        spalte = CType(_mapping.Item(fieldName), UiBelegeMappingItem).Optionen
                    Catch ex As Exception 'Nummer on the Map!!
                    End Try
                    ' Article identifiers, external values, batch and serial data and shipping
                    ' units return True without setting anything here.
                    Select Case spalte
                        Case "Artikelnummer",
                        NameOf(MdeBelegPosition.AuspraegungID),
                        NameOf(MdeBelegPosition.EANNummer)
                            'nichts zu tun
                            Return True
                        Case "ArtikelnummerExtern",
                             "ArtikelVarianteExtern",
                             "EmpfaengerBenutzerdefiniert",
                             "Mengeart"
                            'nichts zu tun
                            Return True
                        Case NameOf(MdePositionRefCh.Charge),
                            NameOf(MdePositionRefCh.Verfallsdatum),
                            NameOf(MdePositionRefSn.Seriennummer)
                            'nichts zu tun
                            Return True
                        Case NameOf(MdePositionRefPal.Versandeinheit)
                            'nichts zu tun
                            Return True
                        Case "VaterVersandeinheit"
                            'nichts zu tun
                            Return True
                        ' VorgangsPosition and AnzahlGanzePaletten throw the same
                        ' NotImplementedException as an unknown option.
                        Case "VorgangsPosition"
                            Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                        Case "AnzahlGanzePaletten"
                            Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                        Case Else
                            Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                    End Select
                End If
                ' Every property other than "<Code>" throws here, whatever the field name.
                Select Case fieldName
                    Case Else
                        Throw New NotImplementedException(String.Format(My.Resources.Resources.errNoMappingImplementedImportspalteX0, fieldName))
                End Select
            Catch ex As Exception
                ' Rethrown after logging, so the caller gets the NotImplementedException or any
                ' other failure unchanged.
                TraceLog.LogException(ex)
                Throw
            End Try
        End Function

#End Region

    End Class
End Namespace
