' Turns staging rows into MDE documents and positions. GetMdeBeleg reuses or creates one MdeBeleg
' per key derived from the row, using the cache MdeBelege. A new document gets its year, its
' recipient (SetBelegEmpfaenger), its UI reference and the unit-price flag before it is cached.
' ImportPosition then adds an article position to such a document, with a plain, shipping-unit or
' pallet quantity reference. Helper lookups fill Errors and the logs. _erfassungsart decides
' between the purchase (EK) and sales (VK) tables, account kinds and units. The Protokoll counters
' and ProtokollToUiProtokoll report the outcome afterwards.
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared

Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Shared
Imports System.Text
Imports belnetor.OfficeLine.Wawi.UI.Basic.UIEnum
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports belnetor.OfficeLine.Wawi.UI.Belege.DataAccess
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper
Imports TraceLog = belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog

Namespace BusinessLogic
    ''' <summary>
    ''' Keeps state across rows: MdeBelege, the ArtikelHelperCollection cache, _erfassungsart and
    ''' the current Belegjahr, so rows of one import run share documents and article data.
    ''' </summary>
    Public Class BelegImporter
        Inherits ImporterBase

        ''' <summary>
        ''' Each counter runs its own LINQ query over all Protokoll items and counts one TraceLevel,
        ''' so every call enumerates the whole protocol again.
        ''' </summary>
        Public Function CountProtokollInfos() As Integer
            Return (From p As ProtokollEntity In Protokoll.Items Where p.Severity = TraceLevel.Info).Count
        End Function

        Public Function CountProtokollWarnings() As Integer
            Return (From p As ProtokollEntity In Protokoll.Items Where p.Severity = TraceLevel.Warning).Count
        End Function

        Public Function CountProtokollErrors() As Integer
            Return (From p As ProtokollEntity In Protokoll.Items Where p.Severity = TraceLevel.Error).Count
        End Function

        ''' <summary>
        ''' A null or empty state info returns early, so the protocol only gets entries when there
        ''' is something to record.
        ''' </summary>
        Public Sub AppendErrors(ByVal err As ApplicationStateInfo)
            If err Is Nothing OrElse err.Count = 0 Then
                Return
            End If

            Protokoll.AddFormApplicationStateInfo(err)
        End Sub

        Public Function ProtokollToUiProtokoll() As UiProtokoll
            Return Basic.Helper.UiBasicFunctions.ProtokollToUiProtokoll(Me.Mandant, Me.Protokoll, SECURITY_APPS.UI_BELEGE, Me.ImportId, False)
        End Function

        ''' <summary>
        ''' Checks the UI_BELEGE license for the current Mandant. On failure it appends error 5201
        ''' to Errors, writes the same text to both logs and returns False; otherwise it returns
        ''' True.
        ''' </summary>
        Private Function ValidateBeforeImport() As Boolean
            Const app As SECURITY_APPS = SECURITY_APPS.UI_BELEGE
            Dim appName As String = Basic.Security.GetSecurityAppName(app)

            If Basic.Security.Lizenzpruefung(Mandant, app, Nothing, False, Nothing) = False Then
                Dim errorText As String = String.Format(Basic.My.Resources.Resources.errCheckLicenseFailed, appName)
                Errors.AppendError(5201,
                                   errorText)
                Log.ErrorFormat("[{0}] {1}: {2}", LogName, "ValidateBeforeImport", errorText)
                TraceLog.LogError("[{0}] {1}: {2}", LogName, "ValidateBeforeImport", errorText)
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns the document for the row's grouping key. It creates and registers a new one only
        ''' when none exists, so rows with the same key end up as positions of one document.
        ''' </summary>
        Private Function GetMdeBeleg(ByVal rsUi As IGenericRecordset) As MdeBeleg
            Dim mdeBeleg As MdeBeleg = Nothing
            Dim key As String = String.Empty

            Try
                ' The key is the text of the positions clause built from the Mandant, the ImportId
                ' and the row; any two rows that give the same text share a document.
                key = SqlUIBelege.GetUIBelegPositionenClause(Mandant, ImportId, rsUi).ToString
                Log.DebugFormat("[{0}] {1}: Key={2}", LogName, "GetMdeBeleg", key)
                TraceLog.LogVerbose("[{0}] {1}: Key={2}", LogName, "GetMdeBeleg", key)

                ' Wenn bereits ein Beleg für diesen UI-Service-Auftrag erzeugt wurde,
                ' und es hat eine neue Position die identischen Merkmale fuer den Beleg,
                ' dann diese Position auch in diesen Beleg mitimportieren.
                If MdeBelege.TryGetValue(key, mdeBeleg) Then
                    Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "Vorhandener MDE-Beleg wird verwendet.")
                    TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "Vorhandener MDE-Beleg wird verwendet.")
                    Return mdeBeleg
                End If

                ' MDE-Beleg erzeugen
                Dim machineID As String = Mandant.MultiUserServiceMain.Parameters.ServerName
                ' Strips a leading UNC prefix, so a server name such as "\\SRV01" is stored as
                ' "SRV01".
                If Left(machineID, 2) = "\\" Then
                    machineID = Mid(machineID, 3)
                End If
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "neuer MDE-Beleg wird erzeugt.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "neuer MDE-Beleg wird erzeugt.")
                mdeBeleg = New MdeBeleg
                With mdeBeleg
                    Dim belJahr As Short = 0
                    ' belJahr stays 0 when the row yields no year, and the importer's current
                    ' Belegjahr is then used.
                    LookupBelegjahr(rsUi, belJahr)

                    ' Only a positive year that differs from the current one resets the importer's
                    ' date and year, and .Initialize on the next line reads Belegjahr after this
                    ' change.
                    If belJahr > 0 AndAlso belJahr <> Belegjahr Then
                        SetBelegdatumAndBelegjahr(Belegdatum, belJahr)
                    End If

                    .Initialize(Mandant, Belegjahr, Importdefinition.MdeBelegartPositive)
                    .Bearbeiter = Mandant.Benutzer.Name
                    .MdeErfasser = Mandant.Benutzer.Name
                    .MachineID = machineID
                    .AnzahlGesamtElemente = -1
                    .ZielbelegDrucken = 1S
                End With

                Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "Kunde/Lieferant ermitteln und zuweisen.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "Kunde/Lieferant ermitteln und zuweisen.")
                ' A False result throws. The Catch below then disposes the half-built document,
                ' and because this happens before MdeBelege.Add, nothing is cached for the key.
                If SetBelegEmpfaenger(rsUi, mdeBeleg) = False Then
                    Throw New OfficeLineException(My.Resources.Resources.errBelegempfaengerSearchFailed)
                End If

                Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "Verweis auf UI-Datensatz hinzufügen.")
                BasicBelegeFunctions.SetUiReference(ImportId, rsUi, mdeBeleg.Eigenschaften)

                Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "wenn Einzelpreis vorhanden, Preis manuell setzen.")
                ' The flag is recomputed only when a new document is created. A reused document
                ' returns earlier, so the flag always reflects the most recently created document.
                _einzelpreisImportDefinitionAndMappingExists = False
                If EinzelpreisImportDefinitionAndMappingExists(rsUi) Then
                    _einzelpreisImportDefinitionAndMappingExists = True
                End If

                ' Registering happens after the recipient and UI reference are set, so only fully
                ' prepared documents are found by later rows.
                MdeBelege.Add(key, mdeBeleg)

                If mdeBeleg Is Nothing Then
                    Throw New OfficeLineException(My.Resources.Resources.errMDEBelegErzeugenFehlgeschlagen)
                Else
                    Log.DebugFormat("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "MDE-Beleg wurde erzeugt.")
                    TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "GetMdeBeleg", "MDE-Beleg wurde erzeugt.")
                End If

                Return mdeBeleg

            Catch ex As Exception
                ' Logs the error, disposes any partly built document and rethrows the original
                ' exception, so callers still see the failure.
                TraceLog.LogException(ex)

                If mdeBeleg IsNot Nothing Then
                    mdeBeleg.Dispose()
                    mdeBeleg = Nothing
                End If

                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the source document types from one of two Mandant properties, chosen by whether
        ''' the capture mode is purchasing.
        ''' </summary>
        Private Sub InitializeQuellBelegarten()
            If _erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                _quellBelegarten = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(250200414))
            Else
                _quellBelegarten = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(250200411))
            End If
        End Sub

        ''' <summary>
        ''' Returns cached article data keyed "artikelnummer::auspraegungId", e.g. "4711::0". The
        ''' key holds no account, so a cached helper comes back exactly as it was first built, even
        ''' for a later account.
        ''' </summary>
        Private Function GetArtikelHelper(ByVal artikelnummer As String,
                                          ByVal auspraegungId As Integer,
                                          ByVal kto As String,
                                          ByVal belegErfassungsart As Erfassungsart) As ArtikelHelperOL

            Dim artHelper As ArtikelHelperOL = Nothing
            Dim key As String = String.Format("{0}::{1}", artikelnummer, auspraegungId)

            Try
                If ArtikelHelperCollection.ContainsKey(key) Then
                    Return ArtikelHelperCollection.Item(key)
                End If

                ' falls Collection resetten
                If ArtikelHelperCollection.Count >= 49 Then
                    ArtikelHelperCollection.Remove(ArtikelHelperCollection.Keys.First)
                End If

                Dim stateInfo As New ApplicationStateInfo
                artHelper = New ArtikelHelperOL(Mandant, artikelnummer, auspraegungId, stateInfo)
                ' The helper counts as valid only when building it reported no state entries.
                ' Otherwise error 25020 is thrown with the state summary, and nothing is cached.
                If artHelper IsNot Nothing AndAlso
                    stateInfo.Count = 0 Then

                    ' For purchasing with a known account, the supplier-article record overwrites
                    ' the helper's VK unit, factors and decimals with the EK values, so code
                    ' reading the VK fields gets purchase units.
                    If belegErfassungsart = Erfassungsart.Einkauf And
                        Not String.IsNullOrWhiteSpace(kto) Then
                        Dim aliSet As ArtikelLieferantItem = Mandant.MainDevice.Entities.ArtikelLieferant.GetItem(kto, artikelnummer, Mandant.Id, auspraegungId)
                        If aliSet IsNot Nothing Then
                            artHelper.Verkaufsmengeneinheit = aliSet.EinkaufsmengeneinheitValue
                            artHelper.UmrechnungsfaktorVK = aliSet.UmrechnungsfaktorEKValue
                            artHelper.UmrechnungsfaktorVPVK = aliSet.UmrechnungsfaktorVPEKValue
                            artHelper.DezimalstellenVK = aliSet.DezimalstellenEKValue
                        End If
                    End If

                    ArtikelHelperCollection.Add(key, artHelper)
                    Return artHelper
                Else
                    Throw New OfficeLineException(25020, stateInfo.GetDescriptionSummary)
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Resolves account, process ID and reference document for the row and writes them into the
        ''' document. It returns True only when the document ends with a non-empty Empfaenger.
        ''' </summary>
        Private Function SetBelegEmpfaenger(ByVal rsUi As IGenericRecordset, ByVal mdeBeleg As MdeBeleg) As Boolean
            Dim kto As String = ""
            Dim vorgangId As Integer = 0
            Dim belId As Integer = 0

            ' The function name is the return variable, so the Finally block logs its current
            ' value. An exception caught below leaves it False.
            SetBelegEmpfaenger = False

            Try
                Log.DebugFormat("[{0}] {1}: {2}", LogName, "SetBelegEmpfaenger", "gestartet.")
                TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "SetBelegEmpfaenger", "gestartet.")

                'Nach Empfänger/Lieferant suchen
                If LookupEmpfaenger(rsUi, kto, vorgangId, belId) = False Then
                    ' Records error 25020 on the document and throws. The local Catch logs the
                    ' exception and the function returns False, which makes GetMdeBeleg throw.
                    Dim err As String = String.Format(My.Resources.Resources.errBelegempfaengerSearchFailed)
                    mdeBeleg.Errors.AppendError(25020, err)
                    Throw New OfficeLineException(err)
                End If

                If Info.IsNullOrEmpty(kto) = False Then
                    ' A failing SetKonto copies the document's errors into the importer's Errors
                    ' and stops before the process ID is applied.
                    If mdeBeleg.SetKonto(kto) = False Then
                        mdeBeleg.Errors.CopyTo(Errors)
                        Return False
                    End If
                End If

                If Info.IsNullOrEmpty(vorgangId) = False Then
                    ' A process ID becomes the recipient only when the document has none yet;
                    ' otherwise only VorgangID is replaced, as the comment above says.
                    If Info.IsNullOrEmpty(mdeBeleg.Empfaenger) Then
                        If mdeBeleg.SetEmpfaenger(ConversionHelper.ToString(vorgangId)) = False Then
                            mdeBeleg.Errors.CopyTo(Errors)
                            Return False
                        End If
                    Else
                        ' die VorgangID soll immer wieder überschrieben werden
                        mdeBeleg.VorgangID = vorgangId
                    End If
                End If

                If Info.IsNullOrEmpty(belId) = False Then
                    mdeBeleg.ReferenzBelId = belId
                    ' ReferenzTyp is set only for purchasing ("EK") or sales ("VK"); any other
                    ' mode leaves it as it is.
                    If _erfassungsart = Erfassungsart.Einkauf Then
                        mdeBeleg.ReferenzTyp = "EK"
                    ElseIf _erfassungsart = Erfassungsart.Verkauf Then
                        mdeBeleg.ReferenzTyp = "VK"
                    End If
                End If

                Return Info.IsNullOrEmpty(mdeBeleg.Empfaenger) = False

            Catch ex As Exception
                TraceLog.LogException(ex)
            Finally
                Log.DebugFormat("[{0}] {1}: {2} Returnvalue={3}", New Object() {LogName, "SetBelegEmpfaenger", "beendet.", SetBelegEmpfaenger})
                TraceLog.LogVerbose("[{0}] {1}: {2} Returnvalue={3}", New Object() {LogName, "SetBelegEmpfaenger", "beendet.", SetBelegEmpfaenger})
            End Try

        End Function

        ''' <summary>
        ''' Parses a reference number into year and document number, reads the matching EK or VK
        ''' document and returns its recipient account, BelID and process ID. The outputs are
        ''' cleared first and filled only when an account is found.
        ''' </summary>
        Private Sub GetEmpfaengerByReferenznummer(ByVal referenznummer As String,
                                                  ByRef ktoFound As String,
                                                  ByRef vorgangIdFound As Integer,
                                                  ByRef belIdFound As Integer)
            Dim kontonummer As String = String.Empty
            Dim wherePart As StringBuilder
            Dim selectPart As StringBuilder
            Dim vorgangId As Integer
            Dim belId As Integer
            Dim bys As Short = 0
            Dim nr As Integer = 0
            Dim referenznummerInfo As String = Nothing
            Dim trennzeichen As String
            Dim pos As Integer = 0

            ' initializes
            ktoFound = String.Empty
            vorgangIdFound = 0
            belIdFound = 0

            Try
                If String.IsNullOrEmpty(referenznummer) Then
                    Exit Sub
                End If

                Dim tmpInfo As String = referenznummer
                ' Takes the first non-digit character of the reference number as the candidate
                ' separator, e.g. "-" in "5-1234".
                Dim tmpReferenznummerInfo As String = (From c As Char In tmpInfo Where Char.IsNumber(c) = False).FirstOrDefault.ToString
                If String.IsNullOrEmpty(tmpReferenznummerInfo) = False Then
                    referenznummerInfo = tmpReferenznummerInfo
                End If

                ' The company setting chooses the default separator: 3 means none, 2 a space, 1
                ' "/", and any other value "-".
                Select Case Mandant.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungTrennzeichen
                    Case 3
                        trennzeichen = ""
                    Case 2
                        trennzeichen = " "
                    Case 1
                        trennzeichen = "/"
                    Case Else
                        trennzeichen = "-"
                End Select

                ' when das prefix Trennzeichen den gleichen Wert hat wie das aus der Property gelesene Traennzeichen?
                If String.Equals(trennzeichen, referenznummerInfo) Then
                    ' jeweiligen property trennzeichen ualte setzung verwenden
                ElseIf String.IsNullOrEmpty(referenznummerInfo) = False Then
                    ' trennzeichen aus dem externen file verwenden
                    trennzeichen = referenznummerInfo
                End If

                pos = 0
                bys = 0
                nr = 0

                ' With an empty separator no split is tried and the whole string is parsed as the
                ' document number.
                If String.IsNullOrEmpty(trennzeichen) = False Then
                    pos = InStr(1, referenznummer, trennzeichen, CompareMethod.Text)
                End If
                If pos > 0 Then
                    ' For "5-1234" the year part is 5 and the number is 1234. A failed TryParse
                    ' leaves 0, and a year of 0 drops the Belegjahr filter below.
                    Short.TryParse(Left(referenznummer, pos - 1), bys)
                    Integer.TryParse(Mid(referenznummer, pos + 1), nr)
                Else
                    Integer.TryParse(referenznummer, nr)
                End If

                wherePart = New StringBuilder
                ' Both values are numeric, so they go into the SQL text without quoting.
                wherePart.AppendFormat("(Mandant = {0}) AND (Belegnummer = {1})", Mandant.Id, nr)
                If bys > 0 Then
                    wherePart.AppendFormat(" AND (Belegjahr = {0})", bys)
                End If

                selectPart = New StringBuilder
                selectPart.Append("SELECT BelID, A0Empfaenger FROM")
                If _erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                    selectPart.Append(" KHKEKBelege")
                Else
                    selectPart.Append(" KHKVKBelege")
                End If
                selectPart.Append(" WITH (ReadUnCommitted)")
                selectPart.AppendFormat(" WHERE {0}", wherePart.ToString)
                ' Without a year filter several years can match. The descending order together
                ' with reading only the first row picks the document from the latest year.
                selectPart.Append(" ORDER BY Belegjahr DESC")

                Using r As IGenericReader = Mandant.MainDevice.GenericConnection.ExecuteReader(selectPart.ToString)
                    If r.Read Then
                        belId = r.GetInt32("BelID")
                        kontonummer = r.GetString("A0Empfaenger")
                        ' The process ID comes from the matching Vorgaenge table by BelID, with 0
                        ' as the default when no row exists.
                        If belId > 0 Then
                            wherePart = New StringBuilder
                            wherePart.AppendFormat("(Mandant = {0}) AND (BelID = {1})", Mandant.Id, belId)
                            If _erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                                vorgangId = Mandant.MainDevice.GenericConnection.Lookup.GetInt32("VorId", "KHKEKBelegeVorgaenge", wherePart.ToString, 0)
                            Else
                                vorgangId = Mandant.MainDevice.GenericConnection.Lookup.GetInt32("VorId", "KHKVKBelegeVorgaenge", wherePart.ToString, 0)
                            End If
                        End If
                    End If
                    r.Close()
                End Using

                ' Without an account all outputs keep the cleared values set at the start, even if
                ' a BelID was read.
                If String.IsNullOrEmpty(kontonummer) Then
                    Exit Sub
                End If


                ktoFound = kontonummer
                If belId > 0 Then
                    belIdFound = belId
                End If
                If vorgangId > 0 Then
                    vorgangIdFound = vorgangId
                End If

            Catch ex As Exception
                TraceLog.LogException(ex)
                ' Errors are logged into Errors and not rethrown. The outputs are assigned only at
                ' the end, so they stay cleared after a failure.
                Basic.ToolsErrors.LogError(ex, Errors)
            End Try
        End Sub

        ''' <summary>
        ''' Finds the account whose address has the given ILN. It does nothing when the ILN is empty
        ''' or the Adresse table has no USER_ILN user-defined field.
        ''' </summary>
        Private Sub GetEmpfaengerByIln(ByVal iln As String,
                                       ByRef ktoFound As String)
            Dim kontonummer As String = String.Empty

            Try
                If Info.IsNullOrEmpty(iln) = True Then
                    Exit Sub
                End If

                If Mandant.UserDefinedFieldManager.GetUserDefinedFields("Adresse").Contains("USER_ILN") = False Then
                    Exit Sub
                End If

                ' The account kind passed to the reader is "K" for purchasing and "D" otherwise.
                Dim belArt As String = "D"
                If _erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                    belArt = "K"
                End If

                Try
                    ' Reader errors are logged into Errors and end the method early, so ktoFound
                    ' keeps the caller's value.
                    Using Reader As IGenericReader = UIBelegDataProvider.GetEmpfaengerIlnReader(Me.Mandant, iln, belArt)
                        If Reader.Read Then
                            kontonummer = Reader.GetString("Kto")
                        End If
                        Basic.ToolsErrors.DisposeReader(Reader)
                    End Using
                Catch ex As Exception
                    TraceLog.LogException(ex)
                    Basic.ToolsErrors.LogError(ex, Errors)
                    Exit Sub
                End Try

                If String.IsNullOrEmpty(kontonummer) Then
                    Exit Sub
                End If

                ktoFound = kontonummer

            Catch ex As Exception
                TraceLog.LogException(ex)
                Basic.ToolsErrors.LogError(ex, Errors)
            End Try
        End Sub

        ''' <summary>
        ''' All three overloads delegate to CreateMdePosRefBase. This one passes no pallet position
        ''' and zeros for shipping unit, year and both IDs.
        ''' </summary>
        Private Function CreateMdePosRef(ByVal rsUi As IGenericRecordset,
                                         ByVal artHelper As ArtikelHelperOL,
                                         ByVal mdePos As MdeBelegPosition,
                                         ByVal lagerPos As LagerPositionWithArtikel) As MdePositionReferenz

            Return CreateMdePosRefBase(rsUi, artHelper, mdePos, lagerPos, Nothing, 0L, 0S, 0, 0)
        End Function

        ''' <summary>
        ''' Used for a shipping unit without a matching pallet position: the unit number and its
        ''' year are passed, and the pallet position is Nothing.
        ''' </summary>
        Private Function CreateMdePosRef(ByVal rsUi As IGenericRecordset,
                                         ByVal artHelper As ArtikelHelperOL,
                                         ByVal mdePos As MdeBelegPosition,
                                         ByVal lagerPos As LagerPositionWithArtikel,
                                         ByVal nve As Long,
                                         ByVal jahr As Short,
                                         ByVal stId As Integer,
                                         ByVal referenzStId As Integer
                                         ) As MdePositionReferenz

            Return CreateMdePosRefBase(rsUi, artHelper, mdePos, lagerPos, Nothing, nve, jahr, stId, referenzStId)
        End Function

        ''' <summary>
        ''' Used when a pallet position was found; the shipping unit fields are passed as zeros.
        ''' </summary>
        Private Function CreateMdePosRef(ByVal rsUi As IGenericRecordset,
                                         ByVal artHelper As ArtikelHelperOL,
                                         ByVal mdePos As MdeBelegPosition,
                                         ByVal lagerPos As LagerPositionWithArtikel,
                                         ByVal palettePos As IPalettePosition) As MdePositionReferenz

            Return CreateMdePosRefBase(rsUi, artHelper, mdePos, lagerPos, palettePos, 0L, 0S, 0, 0)
        End Function

        ''' <summary>
        ''' Adds the position of the staging row to the MDE document: the article (LookupArtikelnummer), its master data
        ''' (GetArtikelHelper) and the quantity reference (CreateMdePosRef); for a shipping unit of the row
        ''' (LookupVersandeinheit) with pallets the reference names the pallet position (GetPalettePos) or the unit.
        ''' Nothing when no article is found or the position cannot be made.
        ''' </summary>
        Private Function ImportPosition(ByVal mdeBeleg As MdeBeleg, ByVal rsUi As IGenericRecordset) As MdeBelegPosition
            Dim artikelnummer As String = String.Empty
            Dim auspraegungId As Integer = 0
            If Not LookupArtikelnummer(rsUi, artikelnummer, auspraegungId) Then Return Nothing

            ' The position is added to the document before InitArtikel runs.
            Dim mdePos As MdeBelegPosition = mdeBeleg.addPosition()
            If mdePos Is Nothing OrElse Not mdePos.InitArtikel(artikelnummer, auspraegungId, True) Then Return Nothing
            ' The document's Empfaenger, set earlier by SetBelegEmpfaenger, serves as the account
            ' for the purchase-unit override in GetArtikelHelper.
            Dim artHelper As ArtikelHelperOL = GetArtikelHelper(artikelnummer, auspraegungId, mdeBeleg.Empfaenger, _erfassungsart)

            Dim versandeinheit As Long = 0
            Dim belegjahr As Short = 0
            ' The pallet path runs only when pallets are enabled and the row gives a positive
            ' shipping unit; all other rows get the plain reference.
            If _mitPaletten AndAlso LookupVersandeinheit(rsUi, versandeinheit, belegjahr) AndAlso versandeinheit > 0 Then
                ' The row's quantities are converted to a stock position for the position's
                ' storage location and quantity type before the pallet search.
                Dim lagerPos As LagerPositionWithArtikel = ImportMengen(rsUi).ToLagerpos(Mandant, artHelper, mdePos.LagerplatzID, mdePos.MengeArt)
                Dim lagerPosImportiert As LagerPositionWithArtikel = Nothing
                Dim palettePos As IPalettePosition = GetPalettePos(rsUi, versandeinheit, belegjahr, lagerPos, artikelnummer, auspraegungId, lagerPosImportiert)
                ' A found pallet position is referenced with the stock position returned by
                ' GetPalettePos; otherwise the reference carries only the shipping unit and its
                ' year.
                If palettePos IsNot Nothing Then
                    CreateMdePosRef(rsUi, artHelper, mdePos, lagerPosImportiert, palettePos)
                Else
                    CreateMdePosRef(rsUi, artHelper, mdePos, Nothing, versandeinheit, belegjahr, 0, 0)
                End If
            Else
                CreateMdePosRef(rsUi, artHelper, mdePos, Nothing)
            End If
            Return mdePos
        End Function

    End Class

End Namespace
