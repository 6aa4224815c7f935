' Static helpers that connect stock postings to the PPS engine. They check the license, choose a
' resource list variant, lock an FA document with a write semaphore, create a new FA Beleg from a
' RessourcenKopf, and build Rueckmeldung and GesamtRueckmeldung objects from a stock position.
' They also cascade completion reports down through successor FA documents. Reads go straight to
' the ELBELORPps tables with read-uncommitted hints, while writes happen only through the engine
' objects' own Create and Save calls. Argument checks throw, but most other failures are appended
' to the caller's ApplicationStateInfo and the function returns Nothing or False.
' FertigMeldenUnterFa starts the cascade by calling PPSRecursivFertigmeldung for each successor
' row, and that function recurses depth-first before saving its own report.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.Basic

Public Class PPSIntegration

    ''' <summary>
    ''' Property ids read through the client's all-users PropertyManager; in this class only
    ''' FrmManPropertyMaZugang is read, in FertigMeldenUnterFa.
    ''' </summary>
    Public Const FrmManPropertyMaterialentnahme As Integer = 50800

    Public Const FrmManPropertyMaZugang As Integer = 50861

    Public Const FrmManPropertyUnterbaugruppen As Integer = 50860
    Public Const FrmManPropertyGesamtfertigmeldung As Integer = 50862

    Public Const FrmManPropertyAutoRueckMA As Integer = 50850
    Public Const FrmManPropertyAutoRueckAP As Integer = 50851
    Public Const FrmManPropertyAutoRueckFF As Integer = 50852

    Public Const FrmManPropertyMaRueckVerfuegbar As Integer = 50805

    Public Const FrmManPropertyChargenzuweisung As Integer = 50855

    ''' <summary>
    ''' The man argument is not consulted: the answer comes solely from the PPS license option, so
    ''' it is the same for every client.
    ''' </summary>
    Public Shared Function PPSAvailable(man As Mandant) As Boolean
        Return Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.Pps)
    End Function

    Public Shared Function GetPpsRessourcenKopfVariante(man As Mandant,
                                                         artikelnummer As String,
                                                         auspraegungID As Integer,
                                                         menge As Decimal) As String
        ' The result is built by assigning to the function name, so each later branch overwrites
        ' it and it is returned at End Function.
        GetPpsRessourcenKopfVariante = String.Empty
        If artikelnummer = "" Then
            Return ""
        End If
        ' Both branches call VarianteMenge with the same arguments; only the flag differs, True
        ' when a characteristic is given and False for auspraegungID 0.
        If auspraegungID <> 0 Then
            GetPpsRessourcenKopfVariante = RessourcenTools.VarianteMenge(man, artikelnummer, menge, auspraegungID, True, String.Empty)
        Else
            GetPpsRessourcenKopfVariante =
                RessourcenTools.VarianteMenge(man, artikelnummer, menge, auspraegungID, False, String.Empty)
        End If
        ' Fallback chain when no quantity-based variant is found: first the next variant for the
        ' article and characteristic, then the next variant for the article alone. If both are
        ' empty, the empty string is returned.
        If Info.IsNullOrEmpty(GetPpsRessourcenKopfVariante) Then
            GetPpsRessourcenKopfVariante = RessourcenTools.VarianteNaechste(man, artikelnummer, auspraegungID).ToString
            If Info.IsNullOrEmpty(GetPpsRessourcenKopfVariante) Then
                GetPpsRessourcenKopfVariante = RessourcenTools.VarianteNaechste(man, artikelnummer).ToString
            End If
        End If
    End Function

    ''' <summary>
    ''' On success, returns an acquired write semaphore that the caller owns and must dispose to
    ''' release the lock. If another session holds it, the semaphore is disposed at once, error
    ''' 25020 is appended, and Nothing is returned.
    ''' </summary>
    Public Shared Function LockFa(man As Mandant, faBelID As Integer, errors As ApplicationStateInfo) As Renlarex.Core.MultiUser.Semaphore

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        ' Ids of zero or less are rejected, not only missing ones.
        If faBelID <= 0 Then
            Throw New ArgumentNullException("faBelID")
        End If
        ' A local ApplicationStateInfo keeps AppendError from failing, but the caller then cannot
        ' see the message, only the Nothing result.
        If errors Is Nothing Then errors = New ApplicationStateInfo

        Try
            Dim lockObjectType As String = "Fertigungsauftrag"
            Dim lockObjectId As String = faBelID.ToString

            Dim sema As Renlarex.Core.MultiUser.Semaphore = man.MultiUserServiceMain.AquireSemaphore(lockObjectType, lockObjectId, Renlarex.Core.MultiUser.SemaphoreLockMode.Write)

            If sema.Failed Then
                sema.Dispose()
                Dim msg As String = String.Format(My.Resources.Resources.ErrorLockedByClient, lockObjectType)
                errors.AppendError(25020, msg, False)
                Return Nothing
            End If
            Return sema

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the lowest Variante among resource list headers with status G or S for the exact
    ''' article and characteristic, or the empty string when none match. Unlike
    ''' GetPpsRessourcenKopfVariante, it has no fallback to other characteristics.
    ''' </summary>
    Public Shared Function GetPpsRessourcenKopfVariante1(man As Mandant, artikelnummer As String, auspraegungID As Integer) As String
        Dim sql As System.Text.StringBuilder
        Dim where As System.Text.StringBuilder
        Dim rec As IGenericReader = Nothing
        Dim result As String = String.Empty

        Try
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If
            If Info.IsNullOrEmpty(artikelnummer) Then
                Throw New ArgumentNullException("artikelnummer")
            End If

            where = New System.Text.StringBuilder
            ' The article is escaped through ToSqlString, and auspraegungID is also passed through
            ' ToSqlString, so it is written into the filter in literal form.
            where.AppendFormat("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2} AND [Status] IN ('G', 'S')", man.Id, SqlStrings.ToSqlString(artikelnummer), SqlStrings.ToSqlString(auspraegungID))

            sql = New System.Text.StringBuilder
            sql.AppendFormat("SELECT TOP 1 Variante FROM {0} WITH (ReadUncommitted) WHERE {1}", "ELBELORPpsRessourcenKopf", where.ToString)
            sql.Append(" ORDER BY Variante ASC")
            rec = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
            If rec.Read Then
                result = rec.GetString("Variante")
            End If
            ' The reader is closed and disposed on the success path. The catch block only disposes
            ' it when it was opened and then rethrows.
            rec.Close()
            rec.Dispose()
            Return result
        Catch ex As Exception
            If rec IsNot Nothing Then rec.Dispose()
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the created Beleg, or Nothing in three cases: the license is missing (nothing
    ''' appended), Create fails (engine errors appended), or an exception occurs (message appended).
    ''' The errors argument is used without a null check, so callers must pass an instance.
    ''' </summary>
    Public Shared Function CreateFertigungsauftrag(man As Mandant, artikelnummer As String, auspraegungID As Integer, variante As String, createSub As Boolean, errors As ApplicationStateInfo) As Beleg
        Dim currentUser As Integer = 0
        Dim obj As Beleg = Nothing
        Dim ppsRessKopf As RessourcenKopf = Nothing

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        If Info.IsNullOrEmpty(artikelnummer) Then
            Throw New ArgumentNullException("Artikelnummer")
        End If

        Try
            If PPSAvailable(man) = False Then Return Nothing

            obj = New Beleg(man)
            obj.Initialize()

            ' An empty variante is replaced by the lowest G/S variant. If none exists, Init
            ' receives the empty string and a False result raises error 25020, which the catch
            ' block turns into an appended error.
            If Info.IsNullOrEmpty(variante) Then
                variante = GetPpsRessourcenKopfVariante1(man, artikelnummer, auspraegungID)
            End If
            ppsRessKopf = New RessourcenKopf

            If ppsRessKopf.Init(man, artikelnummer, variante, auspraegungID) = False Then
                Throw New OfficeLineException(25020, $"Ressourcenliste für Artikel {artikelnummer} öffnen fehlgeschlagen.")
            End If

            ' Identity and texts of the new Beleg come from the resource list header, not from the
            ' arguments, so the header's own article number and characteristic handle win.
            obj.Artikelnummer = ppsRessKopf.Artikelnummer
            obj.Variante = ppsRessKopf.Variante
            obj.AuspraegungsHandle = ppsRessKopf.AuspraegungsHandle
            obj.Bezeichnung1 = ppsRessKopf.Bezeichnung1
            obj.Bezeichnung2 = ppsRessKopf.Bezeichnung2
            obj.Matchcode = ppsRessKopf.Matchcode
            obj.DimensionsText = ppsRessKopf.DimensionsText
            obj.Zeichnungsnummer = ppsRessKopf.ZeichnungsNummer
            obj.Memo = ppsRessKopf.Memo
            ppsRessKopf = Nothing
            ' The start date is always now. The end date is only filled when Initialize left it
            ' invalid, so it is never earlier than the start date in that case.
            obj.SollStarttermin = DateTime.Now
            If Not DateTimeHelper.IsValidDate(obj.SollEndtermin) Then
                obj.SollEndtermin = obj.SollStarttermin
            End If

            obj.TerminierungsArt = 1
            ' Sollmenge and Fertigungsmenge both start at 0.
            obj.Sollmenge = 0
            obj.Fertigungsmenge = obj.Sollmenge
            obj.LossgroessenBeachten = False

            ' createSub is passed straight to Create as its first argument. A False result
            ' discards the Beleg and copies the engine's error summary into errors.
            If obj.Create(createSub, True) = False Then
                errors.AppendErrorWithSource(25020, obj.Errors.GetDescriptionSummary, "CreateFertigungsauftrag")
                obj = Nothing
            End If

            Return obj
        Catch e As Exception
            Dim msg As String
            ' In debug mode the appended message also carries the stack trace; otherwise only the
            ' exception message is kept.
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                msg = $"Message: {e.Message} | StackTrace: {e.StackTrace}"
            Else
                msg = e.Message
            End If
            errors.AppendError(25020, msg)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an unsaved Rueckmeldung from one stock position; the caller saves it. Validation
    ''' failures return Nothing with error 5004 wrapped in ErrorCreateRueckmeldung, and exceptions
    ''' return Nothing with error 25020. Null or zero-quantity input throws before the Try block.
    ''' </summary>
    Public Shared Function GetRueckmeldung(man As Mandant, faBelID As Integer, rueckmeldungTyp As Short, lagerPosition As LagerPositionWithArtikel, errors As ApplicationStateInfo) As Rueckmeldung
        Dim errorMsg1 As String
        Dim errorMsg As String = String.Empty
        Dim artikel As ArtikelHelperOL = Nothing
        Dim splitE As Boolean = False
        Dim hasError As Boolean = False
        Dim rm As Rueckmeldung
        Dim artikelnummer As String
        Dim auspraegungsHandle As Integer
        Dim chargen As ChargenEintragCollection
        Dim seriennummer As SeriennummernEintragCollection
        Dim sql As System.Text.StringBuilder

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        If lagerPosition Is Nothing Then
            Throw New ArgumentNullException("Lagerposition")
        End If

        If lagerPosition.MengeBasis = 0 Then
            Throw New ArgumentException("Lagerposition mit Menge 0 nicht zulässig.")
        End If

        ' The license check comes after the argument checks, so bad arguments throw even without a
        ' PPS license; an unlicensed call otherwise returns Nothing without an error entry.
        If PPSAvailable(man) = False Then Return Nothing

        Try
            hasError = False

            splitE = False
            artikelnummer = lagerPosition.Artikelnummer
            auspraegungsHandle = lagerPosition.AuspraegungId

            ' Type 6 ignores the article on lagerPosition and uses the article and
            ' characteristic from the order header. A split is only applied when
            ' ELBELORPpsArtikelSplit has a row with that header article as source.
            If rueckmeldungTyp = 6 Then
                sql = New System.Text.StringBuilder
                ' Both lookups use the same Mandant/BelID filter on the FA header table.
                sql.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id, faBelID)
                artikelnummer = man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORPpsFaBelege WITH (ReadUnCommitted)", sql.ToString)
                auspraegungsHandle = man.MainDevice.GenericConnection.Lookup.GetInt32("AuspraegungID", "ELBELORPpsFaBelege WITH (ReadUnCommitted)", sql.ToString)

                sql = New System.Text.StringBuilder
                sql.AppendFormat("Mandant = {0} AND ArtikelnummerQuelle = {1} AND AuspraegungIDQuelle = {2}", man.Id, SqlStrings.ToSqlString(artikelnummer), auspraegungsHandle)
                ' splitE becomes True only when at least one split row exists for the header
                ' article and characteristic.
                splitE = man.MainDevice.GenericConnection.Lookup.RowExists("Mandant", "ELBELORPpsArtikelSplit WITH (ReadUnCommitted)", sql.ToString)
            End If

            rm = New Rueckmeldung()
            rm.Init(man)

            rm.RueckmeldungsHandle = 0
            ' The batch and serial collections are taken from the caller's position and used
            ' below, both for validation and for the split flags.
            chargen = lagerPosition.ChargenCollection
            seriennummer = lagerPosition.SeriennummernEintraege

            rm.RueckmeldungTyp = rueckmeldungTyp
            rm.BelegHandle = faBelID
            If rueckmeldungTyp = 2 Then  'Ma
                ' Position lookup uses the article and characteristic of lagerPosition, not the
                ' header values, and yields 0 when no open MA position matches.
                rm.BelegPositionsHandle = PPSIntegration.GetBelegPositionsHandle(man, faBelID, lagerPosition.Artikelnummer, lagerPosition.AuspraegungId)
            Else
                rm.BelegPositionsHandle = 0
            End If

            ' The employee number is resolved from the current user's name.
            rm.Mitarbeiternummer = BasicFunctions.Mitarbeiternummer(man, man.Benutzer.Name)
            rm.Artikelnummer = artikelnummer
            rm.AuspraegungsHandle = auspraegungsHandle
            rm.DatumZeitStart = DateTime.Now
            rm.DatumZeitEnde = DateTime.Now
            rm.LagerplatzHandle = lagerPosition.PlatzHandle

            Try
                ' The article is always validated from lagerPosition, even for type 6 where the
                ' Rueckmeldung carries the header article. Constructor exceptions and reported
                ' errors both end in hasError with their text.
                artikel = New ArtikelHelperOL(man, lagerPosition.Artikelnummer, lagerPosition.AuspraegungId, Nothing)
                If artikel.Errors.Count > 0 Then
                    errorMsg = artikel.Errors.GetDescriptionSummary
                    hasError = True
                End If
            Catch ee As Exception
                errorMsg = ee.Message
                hasError = True
            End Try

            If hasError = False And artikel Is Nothing Then
                hasError = True
            End If

            If hasError = False Then
                ' Stock-managed articles require a positive storage place handle on the position.
                If artikel.Lagerfuehrung = True Then
                    If rm.LagerplatzHandle <= 0 Then
                        errorMsg = String.Format(My.Resources.Resources.ErrorLagerplatz, rm.LagerplatzHandle)
                        hasError = True
                    End If
                End If
            End If

            If hasError = False Then
                If lagerPosition.MengeBasis <> 0 Then
                    ' The tracking checks cascade: when Chargenpflicht has flag 2, a non-empty
                    ' batch collection is required. Only when that flag is absent is
                    ' Nachweispflicht flag 2 checked, requiring a non-empty serial number
                    ' collection.
                    If BitOperations.IsTrue(artikel.Chargenpflicht, 2) And chargen Is Nothing Then
                        errorMsg = "Charge nicht angeben"
                        hasError = True
                    Else
                        If BitOperations.IsTrue(artikel.Chargenpflicht, 2) And Not chargen Is Nothing Then
                            If chargen.Count = 0 Then
                                errorMsg = "Charge nicht angeben"
                                hasError = True
                            End If
                        Else
                            If BitOperations.IsTrue(artikel.Nachweispflicht, 2) And seriennummer Is Nothing Then
                                errorMsg = "Seriennummer nicht angeben"
                                hasError = True
                            Else
                                If BitOperations.IsTrue(artikel.Nachweispflicht, 2) And Not seriennummer Is Nothing Then
                                    If seriennummer.Count = 0 Then
                                        errorMsg = "Seriennummer nicht angeben"
                                        hasError = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If hasError = False Then
                ' MengeGut is MengeBasis converted to the Bestand unit. The same value is written
                ' back into lagerPosition.Menge, so the caller's object is changed.
                rm.MengeGut = artikel.GetMenge(lagerPosition.MengeBasis, ArtikelMengenart.Bestand)
                rm.Menge = rm.MengeGut
                lagerPosition.Menge = rm.MengeGut
                errorMsg1 = lagerPosition.Text
                rm.Zusatztext = errorMsg1

                ' Lagerplaetze is reset so that it holds exactly one new LagerPosition filled from
                ' lagerPosition, a separate instance from the caller's object.
                If rm.Lagerplaetze Is Nothing Then rm.Lagerplaetze = New LagerPositionCollection
                If rm.Lagerplaetze.Count >= 1 Then
                    rm.Lagerplaetze.Clear()
                End If
                Dim newLagerpos As New LagerPosition
                Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.CopyValuesLagerPosition(lagerPosition, newLagerpos)
                rm.Lagerplaetze.Add(newLagerpos)
                newLagerpos = Nothing

                ' Only split positions whose article and characteristic equal lagerPosition's get
                ' the converted quantity and a fresh stock position. All other split positions
                ' keep the data read by SplitDatenRead.
                If splitE = True Then
                    Dim splitObj As New Split(man)

                    splitObj.Artikelnummer = artikelnummer
                    splitObj.AuspraegungsHandle = auspraegungsHandle
                    splitObj.SplitDatenRead()

                    For Each splitpos As SplitPosition In splitObj.Positionen.Values
                        If splitpos.Artikelnummer = lagerPosition.Artikelnummer And splitpos.AuspraegungsHandle = lagerPosition.AuspraegungId Then
                            splitpos.Menge = artikel.GetMenge(lagerPosition.MengeBasis, ArtikelMengenart.Bestand)
                            If splitpos.Lagerplaetze Is Nothing Then
                                splitpos.Lagerplaetze = New LagerPositionCollection
                            End If
                            If splitpos.Lagerplaetze.Count >= 1 Then
                                splitpos.Lagerplaetze.Clear()
                            End If

                            newLagerpos = New LagerPosition
                            Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.CopyValuesLagerPosition(lagerPosition, newLagerpos)

                            ' HatChargen and HatSeriennummer are only set to True when the
                            ' caller's collections are non-empty; they are never reset to False
                            ' here.
                            If chargen IsNot Nothing AndAlso chargen.Count > 0 Then
                                splitpos.HatChargen = True
                            End If
                            If seriennummer IsNot Nothing AndAlso seriennummer.Count > 0 Then
                                splitpos.HatSeriennummer = True
                            End If
                            splitpos.Lagerplaetze.Add(newLagerpos)
                            newLagerpos = Nothing
                        End If
                    Next

                    ' The split total mirrors the report quantity set above.
                    splitObj.Gesamtmenge = rm.Menge

                    rm.Split = splitObj
                End If
            End If
            ' MandantenJahr is set on every non-exception path, but the object is only returned
            ' when no validation error occurred.
            rm.MandantenJahr = BasicFunctions.ManJahr

            If hasError = False Then
                Return rm
            Else
                errorMsg = String.Format(My.Resources.Resources.ErrorCreateRueckmeldung, errorMsg)
                errors.AppendErrorWithSource(5004, errorMsg, "GetRueckmeldung")
                Return Nothing
            End If
        Catch ee As Exception
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                errorMsg = $"Message: {ee.Message} | StackTrace: {ee.StackTrace}"
            Else
                errorMsg = ee.Message
            End If
            errors.AppendError(25020, errorMsg)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an unsaved GesamtRueckmeldung for the FA document. It returns Nothing without an
    ''' error entry when the license is missing, faBelID is 0, or the Beleg cannot be loaded.
    ''' </summary>
    Public Shared Function PPSGesamtfertigmeldung(man As Mandant, faBelID As Integer, lagerPosition As LagerPositionWithArtikel, errors As ApplicationStateInfo, Optional mitUnterbaugruppen As Boolean = False, Optional zielLagerplatzID As Integer = 0) As GesamtRueckmeldung
        Try
            If PPSAvailable(man) = False Then Return Nothing
            If faBelID = 0 Then Return Nothing
            ' This check runs inside the Try block, so a missing Mandant is caught and appended to
            ' errors instead of reaching the caller.
            If man Is Nothing Then
                Throw New ArgumentNullException("Mandant")
            End If
            If errors Is Nothing Then errors = New ApplicationStateInfo
            Dim obj As New Beleg(man)
            Dim grm As GesamtRueckmeldung

            If obj.Load(faBelID) Then

                grm = New GesamtRueckmeldung()
                grm.Init(man)
                grm.BelegHandleFA = obj.BelegHandle
                grm.MitUnterbaugruppenFertigmelden = mitUnterbaugruppen 'Unterbaugruppen berücksichtigen
                grm.MitTransaktion = True
                grm.DatumGesamtfertigmeldung = System.DateTime.Today
                grm.Mitarbeiternummer = BasicFunctions.Mitarbeiternummer(man, man.Benutzer.Name)
                grm.MandantenJahr = BasicFunctions.ManJahr
                grm.IstMenge = lagerPosition.Menge  '0 = Unterbaugruppenmenge zumelden
                ' Unlike GetRueckmeldung, the caller's lagerPosition itself is added, not a copy,
                ' so later changes to it are visible through grm.
                grm.Lagerplaetze = New LagerPositionCollection
                grm.Lagerplaetze.Clear()
                grm.Lagerplaetze.Add(lagerPosition)
                Return grm
            End If
            Return Nothing
        Catch ee As Exception
            Dim msg As String = String.Empty
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                msg = $"Message: {ee.Message} | StackTrace: {ee.StackTrace}"
            Else
                msg = ee.Message
            End If
            errors.AppendError(25020, msg)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing converts to 0 for an Integer result. A missing header row also yields the lookup
    ''' default 0.
    ''' </summary>
    Public Shared Function GetFALagerplatzID(man As Mandant, faID As Integer) As Integer
        Dim sqlStr As New System.Text.StringBuilder

        If faID = 0 Then Return Nothing
        sqlStr.AppendFormat("(Mandant = {0})", man.Id)
        sqlStr.AppendFormat(" AND (BelID = {0})", faID)
        Return man.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORPpsFaBelege", sqlStr.ToString, 0)
    End Function

    ''' <summary>
    ''' Returns the BelPosID of the position matching resource number, characteristic and resource
    ''' type, or 0 for faID 0 or no match. The text values are escaped through ToSqlString.
    ''' </summary>
    Public Shared Function GetFaPosition(man As Mandant, faID As Integer, ressourceNummer As String, auspraegungID As Integer, ressourceTyp As String) As Integer
        Dim sqlStr As New System.Text.StringBuilder

        If faID = 0 Then Return Nothing
        sqlStr.AppendFormat("(Mandant = {0})", man.Id)
        sqlStr.AppendFormat(" AND (BelID = {0})", faID)
        sqlStr.AppendFormat(" AND (RessourceNummer = {0})", SqlStrings.ToSqlString(ressourceNummer))
        sqlStr.AppendFormat(" AND (AuspraegungID = {0})", auspraegungID)
        sqlStr.AppendFormat(" AND (RessourceTyp = {0})", SqlStrings.ToSqlString(ressourceTyp))
        Return man.MainDevice.Lookup.GetInt32("BelPosID", "ELBELORPpsFaBelegePositionen", sqlStr.ToString, 0)
    End Function

    ''' <summary>
    ''' Reports completion for every successor FA linked from this document's positions, scaling
    ''' each position quantity to the reported menge. It returns True only if every recursive report
    ''' succeeded.
    ''' </summary>
    Public Shared Function FertigMeldenUnterFa(man As Mandant, faBelId As Integer, menge As Decimal, errors As ApplicationStateInfo) As Boolean
        Dim sql As New System.Text.StringBuilder
        Dim nFaBelId As Integer
        Dim nMenge, nUmr As Decimal
        Dim allOk As Boolean
        Dim fa As IGenericRecordset = Nothing

        Try
            ' When the MaZugang property equals 2, no successor reports are made and the call
            ' counts as successful.
            If man.PropertyManager.PropertiesAllUsers.GetInt16(FrmManPropertyMaZugang) = 2 Then Return True

            sql.Append("SELECT BelIDNachfolger, Menge, UmrechnungsFaktor FROM ELBELORPpsFaBelegePositionen WITH (ReadUncommitted) ")
            sql.AppendFormat(" WHERE Mandant = {0}", man.Id)
            sql.AppendFormat(" AND BelID = {0}", faBelId)
            ' Only positions that point to a successor FA document are visited.
            sql.Append(" AND BelIDNachfolger <> 0 ")

            fa = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)
            allOk = True
            While Not fa.EOF
                nFaBelId = ConversionHelper.ToInt32(fa("BelIDNachfolger"))
                nMenge = ConversionHelper.ToDecimal(fa("Menge"))
                nUmr = ConversionHelper.ToDecimal(fa("UmrechnungsFaktor"))
                ' A zero conversion factor is treated as 1. Example: row Menge 4, factor 2 and
                ' menge 3 give 4 / 2 * 3 = 6 for the successor.
                If nUmr = 0 Then
                    nUmr = 1
                End If
                nMenge /= nUmr
                nMenge *= menge
                ' And does not short-circuit, so every successor is still processed after an
                ' earlier failure; allOk only records it.
                allOk = allOk And PPSRecursivFertigmeldung(man, nFaBelId, faBelId, nMenge, errors)
                fa.MoveNext()
            End While
            Return allOk
        Catch e As Exception
            ' After logging, control leaves without a Return, so the function yields False.
            Tools.LogError(e, errors)
        Finally
            Tools.DisposeRecordset(fa)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first: it first recurses into this document's successors with scaled quantities, then
    ''' saves a type 6 Rueckmeldung for this document at its header PlatzID with MengeGut = menge.
    ''' fuerFaBelId is passed down unchanged and used only in the message text. Termination relies
    ''' on the successor links ending without a cycle.
    ''' </summary>
    Public Shared Function PPSRecursivFertigmeldung(man As Mandant, faBelId As Integer, fuerFaBelId As Integer, menge As Decimal, errors As ApplicationStateInfo) As Boolean
        'Darf nur für NK ausgeführt werden
        Dim splitObj As Split = Nothing
        Dim rueckm As New Rueckmeldung()
        Dim artikelnummernUA As String
        Dim auspraegungsHandleUA As Integer
        Dim msgerr As String
        Dim posNeu As LagerPosition
        Dim platzHandleUA As Integer
        Dim nFaBelId As Integer
        Dim nMenge, nUmr As Decimal
        Dim allOk As Boolean
        Dim fa As IGenericRecordset = Nothing
        Dim sql As New System.Text.StringBuilder

        Try
            ' A zero id exits before anything happens and yields False.
            If faBelId = 0 Then Exit Function
            If errors Is Nothing Then errors = New ApplicationStateInfo

            allOk = True

            'Zuerst Unterbaugruppen fertigmelden: Diese gehen auf Verschwinden
            sql = New System.Text.StringBuilder
            sql.Append("SELECT BelIDNachfolger, Menge, UmrechnungsFaktor FROM ELBELORPpsFaBelegePositionen WITH (ReadUncommitted) ")
            sql.AppendFormat(" WHERE Mandant = {0}", man.Id)
            sql.AppendFormat(" AND BelID = {0}", faBelId)
            sql.Append(" AND BelIDNachfolger <> 0 ")

            fa = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)
            ' Same scaling as in FertigMeldenUnterFa: Menge divided by the factor (0 read as 1),
            ' times the quantity reported for this level.
            While Not fa.EOF
                nFaBelId = ConversionHelper.ToInt32(fa("BelIDNachfolger"))
                nMenge = ConversionHelper.ToDecimal(fa("Menge"))
                nUmr = ConversionHelper.ToDecimal(fa("UmrechnungsFaktor"))
                If nUmr = 0 Then
                    nUmr = 1
                End If
                nMenge /= nUmr
                nMenge *= menge
                allOk = allOk And PPSRecursivFertigmeldung(man, nFaBelId, fuerFaBelId, nMenge, errors)
                fa.MoveNext()
            End While
            ' The successor recordset is disposed before fa is reused for the header query.
            Tools.DisposeRecordset(fa)

            rueckm = New Rueckmeldung
            rueckm.Init(man)

            rueckm.RueckmeldungsHandle = 0
            ' The builder is cleared so that it can be reused for the header query.
            sql.Remove(0, sql.Length)
            sql.Append("SELECT Artikelnummer, AuspraegungID, PlatzID FROM ELBELORPpsFaBelege WITH (ReadUncommitted) ")
            sql.AppendFormat(" WHERE Mandant = {0}", man.Id)
            sql.AppendFormat(" AND BelID = {0}", faBelId)

            fa = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)
            ' EOF and BOF together mean no header row. The exception is caught below, logged, and
            ' the call returns False.
            If Not (fa.EOF And fa.BOF) Then
                artikelnummernUA = ConversionHelper.ToString(fa("Artikelnummer"))
                auspraegungsHandleUA = ConversionHelper.ToInt32(fa("AuspraegungID"))
                platzHandleUA = ConversionHelper.ToInt32(fa("PlatzID"))
            Else
                Throw New OfficeLineException(String.Format(My.Resources.Resources.ErrorObjectInit, "FaBeleg", faBelId))
            End If
            fa.Close()
            fa = Nothing

            rueckm.RueckmeldungTyp = 6  'POS_FA_TYP
            rueckm.BelegHandle = faBelId
            rueckm.BelegPositionsHandle = 0
            rueckm.Mitarbeiternummer = BasicFunctions.Mitarbeiternummer(man, man.Benutzer.Name)
            rueckm.Artikelnummer = artikelnummernUA
            rueckm.AuspraegungsHandle = auspraegungsHandleUA
            rueckm.DatumZeitStart = DateTime.Now
            rueckm.DatumZeitEnde = DateTime.Now
            rueckm.LagerplatzHandle = platzHandleUA
            ' Only MengeGut is set from the passed quantity; Menge is not assigned here, unlike in
            ' GetRueckmeldung.
            rueckm.MengeGut = menge
            ' The message names the top-level FA document that triggered the cascade.
            msgerr = String.Format(My.Resources.Resources.MessageAutoFertigmeldung, fuerFaBelId)
            rueckm.Meldung = msgerr
            rueckm.IstEnde = False

            If rueckm.Lagerplaetze Is Nothing Then rueckm.Lagerplaetze = New LagerPositionCollection

            ' A single stock position at the header place with the full quantity is added under
            ' key "1" when the collection is empty. Otherwise the existing first entry is left as
            ' it is.
            If rueckm.Lagerplaetze.Count = 0 Then
                posNeu = New LagerPosition
                posNeu.PlatzHandle = platzHandleUA
                posNeu.Menge = menge
                rueckm.Lagerplaetze.Add(posNeu, ConversionHelper.ToString(rueckm.Lagerplaetze.Count + 1))
            Else
                If rueckm.Lagerplaetze.Count >= 1 Then
                    posNeu = CType(rueckm.Lagerplaetze(0), LagerPosition)
                End If
            End If

            ' splitObj is always Nothing at this point, so a new Split is created and filled by
            ' SplitDatenRead for this document's article and characteristic.
            If splitObj Is Nothing Then
                splitObj = New Split(man)
            End If

            splitObj.RueckmeldungsHandle = 0
            splitObj.Artikelnummer = artikelnummernUA
            splitObj.AuspraegungsHandle = auspraegungsHandleUA

            splitObj.SplitDatenRead()
            rueckm.Split = splitObj

            rueckm.MandantenJahr = BasicFunctions.ManJahr
            ' A successful Save still copies any reported errors into errors but keeps allOk. A
            ' failed Save copies them and marks this level as failed.
            If rueckm.Save(True, True, False) Then
                If rueckm.Errors.NumberOfErrors > 0 Then
                    rueckm.Errors.CopyTo(errors)
                End If
            Else
                msgerr = ""
                rueckm.Errors.CopyTo(errors)
                allOk = False
            End If

            Return allOk
        Catch e As Exception
            Tools.LogError(e, errors)
        Finally
            Tools.DisposeRecordset(fa)
        End Try
    End Function

    ''' <summary>
    ''' Removes a stock position from the report and reduces Menge and MengeGut by its quantity.
    ''' When the position has only a base quantity, Menge is first derived from it with the report's
    ''' conversion factor and decimal places, and that derived value is written into the passed
    ''' object.
    ''' </summary>
    Public Shared Sub ExtractLagerPos(rm As Rueckmeldung, lagerpos As LagerPosition)
        If rm.Lagerplaetze Is Nothing Then
            Throw New ArgumentNullException("Rueckmeldung.Lagerplaetze")
        End If
        If lagerpos.Menge = 0 And lagerpos.MengeBasis <> 0 Then
            lagerpos.Menge = ArtikelMengen.Transform(lagerpos.MengeBasis, rm.UmrechnungsfaktorLme, False, rm.NksLager, 0)
        End If
        ' The collection update happens before the totals change, so an exception here leaves both
        ' totals untouched.
        LagerIntegration.SubstractLagerPositionCollection(rm.Lagerplaetze, lagerpos)
        rm.Menge -= lagerpos.Menge
        rm.MengeGut -= lagerpos.Menge
    End Sub

    ''' <summary>
    ''' Mirror of ExtractLagerPos: derives Menge from MengeBasis when needed, adds the position to
    ''' the collection, and raises Menge and MengeGut by the same amount.
    ''' </summary>
    Public Shared Sub AddLagerPos(rm As Rueckmeldung, lagerpos As LagerPosition)
        If rm.Lagerplaetze Is Nothing Then
            Throw New ArgumentNullException("Rueckmeldung.Lagerplaetze")
        End If
        If lagerpos.Menge = 0 And lagerpos.MengeBasis <> 0 Then
            lagerpos.Menge = ArtikelMengen.Transform(lagerpos.MengeBasis, rm.UmrechnungsfaktorLme, False, rm.NksLager, 0)
        End If
        LagerIntegration.AddLagerPos(rm.Lagerplaetze, lagerpos)
        rm.Menge += lagerpos.Menge
        rm.MengeGut += lagerpos.Menge
    End Sub

    ''' <summary>
    ''' Creates the retrograde total-completion object from its type string through ObjectFactory,
    ''' casts it to IPpsGesamtFmRetrograd and initialises it with Create(man). Creation errors
    ''' propagate unchanged, and a type that does not implement the interface fails at the cast.
    ''' </summary>
    Public Shared Function CreateGesamtFmRetrograd(man As Mandant) As belnetor.OfficeLine.Integration.IPpsGesamtFmRetrograd
        Dim ObjType As Object
        Dim ret As belnetor.OfficeLine.Integration.IPpsGesamtFmRetrograd
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        ObjType = Nothing
        ret = Nothing
        Dim progID As String = "belnetor.OfficeLine.Wawi.RENROZO.PPS, belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd"
        Try
            ObjType = ObjectFactory.Create(progID)
        Catch e As Exception
            ObjType = Nothing
            ' A plain Throw rethrows the caught exception with its original stack trace.
            Throw
        End Try
        ret = CType(ObjType, IPpsGesamtFmRetrograd)
        ret.Create(man)
        Return ret
    End Function

    ''' <summary>
    ''' Finds the first MA position (lowest BelPosID) of the FA document for the article and
    ''' characteristic whose Fertigungmenge still exceeds Istmenge, with NULL read as 0. It returns
    ''' 0 when no such position is open. Values are bound as parameters rather than concatenated.
    ''' </summary>
    Public Shared Function GetBelegPositionsHandle(man As Mandant, faBelID As Integer, artikelnummer As String, auspraegungID As Integer) As Integer
        Dim cmd As IGenericCommand
        Dim sql As New System.Text.StringBuilder
        sql.Append("SELECT TOP 1 BelPosID")
        sql.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
        sql.Append(" WHERE RessourceTyp = 'MA'")
        sql.Append("  AND Mandant = @Mandant")
        sql.Append("  AND BelID = @BelID")
        sql.Append("  AND RessourceNummer = @RessourceNummer")
        sql.Append("  AND AuspraegungID = @AuspraegungID")
        sql.Append("  AND AuspraegungID = @AuspraegungID")
        sql.Append("  AND ISNULL(Fertigungmenge, 0) > ISNULL(Istmenge, 0)")
        sql.Append(" ORDER BY BelPosID ASC")
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("BelID", GetType(Int32), faBelID)
        cmd.AppendInParameter("RessourceNummer", GetType(String), artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungID)
        Try
            Using dr As IGenericReader = cmd.ExecuteReader()
                ' The Return inside the loop hands back the first row; the Using block still
                ' disposes the reader on the way out.
                While dr.Read()
                    Return dr.GetInt32("BelPosID")
                End While
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Only stamps the current user name and time on the Beleg; the caller still has to save it for
    ''' the change to persist.
    ''' </summary>
    Public Shared Sub RefreshAenderungsinfoFaBeleg(man As Mandant, faBeleg As Beleg)
        faBeleg.GeaendertVon = man.Benutzer.Name
        faBeleg.GeaendertAm = DateTime.Now
    End Sub

End Class
