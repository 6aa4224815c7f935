' Shared helpers for pallets on documents, stock bookings and production feedback. They find the
' sales process behind a production order, turn pallet IDs into 18-digit shipping unit numbers
' with an EAN check digit and back, and issue new pallet numbers from a number range per
' workstation. They also choose label report, printer and count from call arguments, then article
' master data, then mandant properties. A PalettenManager, a LadungstraegerContainer and a
' Lagerplatz handling value are cached per object in its GarritixProperties bag under fixed keys,
' so repeated calls share one instance until a Set or Reset call replaces it. The remaining
' helpers read document type flags, create transport units and derive a pallet's release status
' from its charges or child pallets.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Extensions
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class BasicFunctions
    Implements IBasicFunctions

#Region "Constants"
    Private Const _modulname As String = "BasicFunctions"
#End Region

#Region "FaVerursacher"

    ''' <summary>
    ''' Looks up the demand causer of a production order document. Zero matching rows gives 0. One
    ''' row gives its VerursacherID. With several rows the result is their common VerursacherID if
    ''' all rows agree; otherwise it is 0, because the causing sales process cannot be told apart.
    ''' </summary>
    Public Shared Function LookupPpsVkVerursacherBelPosID(ByVal man As Mandant, ByVal faBelId As Integer) As Integer

        Dim lngCount As Integer
        Dim sqlStatement As New StringBuilder

        sqlStatement.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, faBelId)

        ' Only causer rows of type 0 count; the same filter string is reused by every lookup
        ' below, so count, single value, MIN and MAX all see the same rows.
        sqlStatement.AppendFormat(" AND (VerursacherTyp = {0})", 0)

        lngCount = man.MainDevice.GenericConnection.Lookup.RowCount("ELBELORPpsFaBelegeBedarfVerursacher", sqlStatement.ToString)

        If lngCount = 0 Then Return 0

        ' Ein Datensatz gefunden
        If lngCount = 1 Then Return CInt(man.MainDevice.GenericConnection.Lookup.GetInt32("VerursacherID", "ELBELORPpsFaBelegeBedarfVerursacher", sqlStatement.ToString, 0))

        ' Mehrere Datensätze gefunden
        Dim minVerursacherId As Integer = 0
        Dim maxVerursacherId As Integer = 0

        ' MIN equal to MAX proves that every matching row carries the same ID. For example, IDs
        ' 17, 17 and 17 give 17, while IDs 17 and 18 fall through to 0.
        minVerursacherId = CInt(man.MainDevice.GenericConnection.Lookup.GetInt32("MIN(VerursacherID)", "ELBELORPpsFaBelegeBedarfVerursacher", sqlStatement.ToString, 0))
        maxVerursacherId = CInt(man.MainDevice.GenericConnection.Lookup.GetInt32("MAX(VerursacherID)", "ELBELORPpsFaBelegeBedarfVerursacher", sqlStatement.ToString, 0))

        If minVerursacherId = maxVerursacherId Then Return minVerursacherId

        ' Fehler Es kann nicht ermittelt werden, welcher VK Vorgang die Palette gefordert hat.
        Return 0
    End Function

    ''' <summary>
    ''' Two-step resolution: the sales document position gives its VorPosID, and that process
    ''' position gives its VorID. Returns 0 when belPosId is not positive or when no process
    ''' position is linked.
    ''' </summary>
    Public Shared Function LookupPpsVkVerursacherVorID(man As Mandant, belPosId As Integer) As Integer

        ' Verursacher VkVorId suchen
        Dim vkVorPosId As Integer = 0
        Dim vkVorId As Integer = 0

        ' Guards against non-positive IDs before any database access.
        If belPosId <= 0 Then Return 0

        ' Zur PPS Fa Pos die VK Vorgangs Pos ermitteln
        Dim sqlString As New StringBuilder
        sqlString.AppendFormat("(Mandant = {0}) AND (BelPosID = {1})", man.Id, belPosId)
        ' The lookup default of 0 means a missing position or an unlinked one skips the second
        ' lookup.
        vkVorPosId = CInt(man.MainDevice.GenericConnection.Lookup.GetInt32("VorPosID", "KHKVKBelegePositionen", sqlString.ToString, 0))

        If vkVorPosId > 0 Then
            ' Zur VorPosID den Beleg suchen
            sqlString = New StringBuilder
            sqlString.AppendFormat("(Mandant = {0}) AND (VorPosID = {1})", man.Id, vkVorPosId)
            ' The query is restricted to the mandant as well, since VorPosID is only unique within
            ' one mandant.
            vkVorId = CInt(man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKVKVorgaengePositionen", sqlString.ToString, 0))
        End If

        Return vkVorId
    End Function

#End Region

#Region "Format PalettenNummern aka PalIDs, NVEs und ILNs"

    ''' <summary>
    ''' Formats the pallet ID with the .NET numeric format string held in mandant property
    ''' 250203704. With the default "00000000", palId 1234 gives "00001234".
    ''' </summary>
    Public Shared Function FormatPalettennummer(ByVal man As Mandant, palId As Integer) As String
        Dim lngFormat As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203704, "00000000"))
        Dim palNr = palId.ToString(lngFormat)
        Return palNr
    End Function

    Public Shared Function FormatVersandeinheit(ByVal man As Mandant, nve As String) As String
        Dim lngFormat As String
        Dim lngHexValue As String

        ' Strips the spaces and parses the NVE as a Long, then lays it out with the mask from
        ' property 250203705. With the default mask (18 zeros in groups 1-2-5-9-1),
        ' "123456789012345678" becomes "1 23 45678 901234567 8". Leading zeros survive because
        ' every mask position is a 0 placeholder. Any failure, such as non-digits or more digits
        ' than a Long holds, returns the input unchanged.
        Try

            ' NVE-Format aus den Mandanteneinstellungen
            lngFormat = ConversionHelper.ToString(man.PropertyManager.GetValue(250203705, "0 00 00000 000000000 0"))

            ' Leerzeichen entfernen
            lngHexValue = Replace(nve, " ", String.Empty)

            ' Als Zahlenwert formatieren.
            Return CLng(lngHexValue).ToString(lngFormat)

        Catch ex As Exception
            ' Es ist ein Fehler aufgetreten.
            Return nve

        End Try
    End Function

    ''' <summary>
    ''' Recovers the formatted pallet number from the tail of an NVE: it drops the final check digit
    ''' and takes as many characters before it as the pallet format string is long. With the default
    ''' 8-character format, an NVE ending in "000012347" gives "00001234", which is reformatted as
    ''' "00001234". The NVE must be the digits-only form, because spaces from FormatVersandeinheit
    ''' would shift the slice.
    ''' </summary>
    Public Shared Function Versandeinheit2Palettennummer(ByVal man As Mandant, nve As String) As String

        Dim lngFormat As String
        Dim lngLen As Integer
        Dim lngResult As String

        'Mandanten Format aus den Mandanteneinstellungen
        lngFormat = ConversionHelper.ToString(man.PropertyManager.GetValue(250203704, "00000000"))
        lngLen = Len(lngFormat)
        ' Right$ with one extra character followed by Left$ removes the trailing check digit. An
        ' NVE shorter than the slice simply yields fewer characters.
        lngResult = Right$(nve, lngLen + 1)
        lngResult = Left$(lngResult, lngLen)

        Versandeinheit2Palettennummer = FormatPalettennummer(man, ConversionHelper.ToInt32(lngResult))
    End Function

    ''' <summary>
    ''' Same slicing as Versandeinheit2Palettennummer, but returns the numeric pallet ID. An NVE
    ''' ending in "000012347" gives 1234.
    ''' </summary>
    Public Shared Function Versandeinheit2PalId(ByVal man As Mandant, nve As String) As Integer

        Dim lngFormat As String
        Dim lngLen As Integer
        Dim lngResult As String

        lngFormat = ConversionHelper.ToString(man.PropertyManager.GetValue(250203704, "00000000"))
        lngLen = Len(lngFormat)
        ' The slice width depends only on the length of the format string from property 250203704,
        ' so changing that property changes which NVE digits are read back.
        lngResult = Right$(nve, lngLen + 1)
        lngResult = Left$(lngResult, lngLen)

        Return ConversionHelper.ToInt32(lngResult)
    End Function

    ''' <summary>
    ''' Builds the NVE for a pallet. The layout is the extension digit from property 250203938, then
    ''' the ILN (externalILN, or the Betriebsnummer when it is 0), then the pallet ID zero-padded to
    ''' fill 16 digits together with the ILN, then the EAN check digit. Returns an empty string on
    ''' any failure.
    ''' </summary>
    Public Shared Function PalettenID2Versandeinheit(man As Mandant,
                                                     palId As Integer,
                                                     externalILN As Integer) As String
        Dim result As String

        Dim calcEANPz As String = String.Empty

        Try

            result = String.Empty

            Dim strPalId As String = CStr(palId)
            Dim lenExternalILN As Integer
            Dim extILN As String = String.Empty
            Dim lenPalId As Integer
            Dim lng As String

            ' Only the ILN's length matters at this point; it decides how many digits remain for
            ' the pallet ID.
            If externalILN = 0 Then
                lenExternalILN = Len(CStr(Betriebsnummer(man)))
            Else
                extILN = CStr(externalILN)
                lenExternalILN = Len(extILN)
            End If

            ' GS1-128 Standard = 20 Stellen:
            ' (00) AI + (1) Erw.Ziffer + (9) max. ILN + (9) Serie + (1) Pz
            ' Mit den ersten 2 Stellen wird NVE als SSCC gekennzeichnet
            ' Neue Gesamtlänge von 18 Stellen:
            ' (1) Erw.Ziffer + (9) max. ILN + (7) Serie + (1) Pz

            ' Rechtsbündig Fehlende Zeichen mit "0" auffüllen.
            lenPalId = 16 - lenExternalILN

            ' An over-long pallet ID keeps only its low-order digits. For example, with a 9-digit
            ' ILN there are 7 digits left, so 123456789 becomes "3456789".
            If Len(strPalId) > lenPalId Then
                strPalId = Right$(strPalId, lenPalId)
            End If

            ' Left-pads with zeros to the exact width. For example, 1234 with 7 free digits
            ' becomes "0001234".
            Do While Len(strPalId) < lenPalId
                strPalId = "0" & strPalId
            Loop

            ' The padded value already has the target width, so this Right$ leaves it unchanged.
            strPalId = Right$(strPalId, lenPalId)

            'And the NVE is.....
            If externalILN = 0 Then
                lng = CStr(Betriebsnummer(man)) & strPalId
            Else
                lng = extILN & strPalId
            End If

            ' Example: extension digit 3, ILN 123456789 and pallet 1234 give "31234567890001234"
            ' (17 digits). EANPruefzifferCalc adds 4, which gives the 18-digit
            ' "312345678900012344".
            lng = CStr(ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203938))) & lng

            ' EAN-Prüfziffer
            If EANPruefzifferCalc(lng, calcEANPz) = True Then
                ' The check digit is computed over the full 17-digit body, extension digit
                ' included.
                lng = lng & calcEANPz
            Else
                lng = lng & "0"
                ' Inside the Try, Err.Raise throws an exception that the Catch below takes, so a
                ' failed check-digit calculation ends as an empty result rather than reaching the
                ' caller.
                Err.Raise(-2147216469, "BasicFunctions::gsPalettenID2Versandeinheit", LoadResString(1035))
                Exit Function
            End If
            result = lng

        Catch ex As Exception
            Dim message As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                message = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                message = ex.Message
            End If
            ' In debug mode the stack trace is logged as well. Callers only see the empty string
            ' and must test for it.
            System.Diagnostics.Trace.TraceError("BasicFunctions::PalettenID2Versandeinheit: {0}", message)

            result = String.Empty

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Computes a modulo-10 check digit over a digits-only string. Weights alternate starting with
    ''' 3 on the leftmost digit (3, 1, 3, …). The digit is (10 − sum mod 10), or 0 when the sum is a
    ''' multiple of 10. For example, "123" gives 1·3 + 2·1 + 3·3 = 14, so the digit is 6. Returns
    ''' False and leaves pz untouched for an empty string or any non-digit character.
    ''' </summary>
    Public Shared Function EANPruefzifferCalc(number As String, ByRef pz As String) As Boolean
        Dim summe As Integer
        Dim result As Boolean = False
        Dim i As Integer
        Dim lngLen As Integer = Len(number)

        ' An empty input skips the loop and returns False, so callers cannot mistake a blank
        ' number for a valid checksum.
        If lngLen > 0 Then
            Dim ziffer As Short
            Dim rest As Integer
            Dim faktor As Short, produkt As Short
            Dim letzterFaktor As Short = 1

            For i = 1 To lngLen
                ' Each character is tested on its own; the first one that fails IsNumeric aborts
                ' the whole calculation.
                If IsNumeric(Mid(number, i, 1)) Then
                    ziffer = CShort(Mid(number, i, 1))
                Else
                    Return result
                End If

                ' Gewichtung abwechselnd 3 und 1
                If letzterFaktor = 3 Then
                    faktor = 1
                Else
                    faktor = 3
                End If
                produkt = ziffer * faktor
                letzterFaktor = faktor
                summe = summe + produkt
            Next

            ' Math.DivRem returns its remainder in rest. A nonzero remainder r gives 10 − r, which
            ' is in the range 1 to 9.
            Math.DivRem(summe, 10, rest)
            If rest > 0 Then
                pz = CStr(10 - rest)
            Else
                pz = CStr(0)
            End If
            ' Makes sure pz is a single character.
            pz = Right$(pz, 1)
            result = True
        End If

        Return result
    End Function

#End Region

#Region "Etiketten Daten einlesen"

    ''' <summary>
    ''' Builds the print settings for a mixed pallet label. Each argument that is empty, not
    ''' positive, or False is replaced by its mandant property (250203926, 250203925, 250203927,
    ''' 250203928).
    ''' </summary>
    Public Shared Function MischPaletteReadEtikettData(man As Mandant, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As PrintConfig

        If String.IsNullOrEmpty(bericht) Then bericht = ConversionHelper.ToString(man.PropertyManager.GetValue(250203926))
        If String.IsNullOrEmpty(drucker) Then drucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203925))
        If anzahlEtiketten <= 0 Then anzahlEtiketten = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203927))
        ' A caller's False for preview is also replaced by the property, so preview can be
        ' switched on here but never forced off against the mandant setting.
        If preview = False Then preview = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203928))

        Return New PrintConfig(man, drucker, bericht, anzahlEtiketten, preview)
    End Function

    ''' <summary>
    ''' Collects the parent pallet label settings from the articles on the child pallets of the
    ''' given parent NVE and year. Precedence per field is the argument, then the first non-empty
    ''' article value read, then the mandant properties (250203956, 250203957, 250203955,
    ''' 250203954). The label count ends at no less than 1.
    ''' </summary>
    Public Shared Function VaterPaletteReadEtikettData(man As Mandant, versandeinheit As String, belegJahr As Integer, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As PrintConfig

        ' PalettenEtikettDaten laut Artikelstammdaten
        Dim strSql As New StringBuilder

        ' DISTINCT collapses child pallets that carry the same article settings, so each different
        ' combination is read once.
        strSql.Append("SELECT DISTINCT tA.USER_VaterpalettenEtikettBericht")
        strSql.Append(", tA.USER_VaterpalettenEtikettDrucker")
        strSql.Append(", tA.USER_VaterpalettenEtikettAnzahl")
        strSql.Append(" FROM abaPaletten tP WITH(ReadUncommitted) ")
        strSql.Append("  LEFT JOIN abaPalettenPos tPP WITH(ReadUncommitted) ")
        strSql.Append("   ON (tPP.Mandant = tP.Mandant) AND (tPP.Versandeinheit = tP.Versandeinheit) AND (tPP.Belegjahr = tP.Belegjahr)")
        strSql.Append("  LEFT JOIN ELBELORArtikel tA WITH(ReadUncommitted)")
        strSql.Append("   ON (tA.Mandant = tPP.Mandant) AND (tA.Artikelnummer = tPP.Artikelnummer)")
        strSql.Append(" WHERE (tP.Mandant = @Mandant)")
        strSql.Append(" AND (tP.VaterVersandeinheit = @Versandeinheit)")
        strSql.Append(" AND (tP.VaterBelegjahr = @Belegjahr)")
        ' Only positions with a positive base quantity take part, so emptied positions do not
        ' contribute label settings.
        strSql.Append(" AND (tPP.MengeBasis>0)")

        Dim printCmd As IGenericCommand
        printCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        printCmd.AppendInParameter("Mandant", GetType(System.Int16), man.Id)
        printCmd.AppendInParameter("Versandeinheit", GetType(System.Int64), versandeinheit)
        printCmd.AppendInParameter("Belegjahr", GetType(System.Int16), belegJahr)

        Try

            Using reader As IGenericReader = printCmd.ExecuteReader
                ' Each field is filled by the first row that supplies it. With several articles
                ' carrying different settings, which one wins depends on the order in which the
                ' reader returns rows.
                While reader.Read
                    If String.IsNullOrEmpty(bericht) Then bericht = reader.GetString("USER_VaterpalettenEtikettBericht")
                    If String.IsNullOrEmpty(drucker) Then drucker = reader.GetString("USER_VaterpalettenEtikettDrucker")
                    If anzahlEtiketten <= 0 Then anzahlEtiketten = ConversionHelper.ToInt16(reader.GetInt32("USER_VaterpalettenEtikettAnzahl"))
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try

        ' Mandant fallbacks apply only to fields that neither the arguments nor the article rows
        ' filled.
        If anzahlEtiketten <= 0 Then anzahlEtiketten = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203956))
        If preview = False Then preview = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203957))
        If String.IsNullOrEmpty(bericht) Then bericht = ConversionHelper.ToString(man.PropertyManager.GetValue(250203955))
        If String.IsNullOrEmpty(drucker) Then drucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203954))
        ' Last resort, so the PrintConfig never receives a zero or negative label count.
        If anzahlEtiketten <= 0 Then anzahlEtiketten = 1

        Return New PrintConfig(man, drucker, bericht, anzahlEtiketten, preview)
    End Function

    ''' <summary>
    ''' Returns the print settings for an article's pallet label, plus a second configuration for
    ''' the additional label when the article defines one. The main label's settings come from the
    ''' arguments, then the article, then mandant properties 250203955 and 250203954. preview is
    ''' passed through unchanged.
    ''' </summary>
    Public Shared Function ArtikelPaletteReadEtikettData(man As Mandant, artikelnummer As String, erfassungsart As Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As List(Of PrintConfig)

        Dim strParent As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203973))
        If String.IsNullOrEmpty(strParent) Or strParent = "0" Then strParent = artikelnummer

        ' PalettenEtikettDaten laut Artikelstammdaten
        Dim strSql As New StringBuilder

        Dim drucker2 As String = String.Empty
        Dim bericht2 As String = String.Empty
        Dim anzahlEtiketten2 As Short = 0

        strSql.Append("SELECT DISTINCT tA.USER_PalettenetikettName")
        strSql.Append(", tA.USER_PalettenetikettDrucker")
        strSql.Append(", tA.USER_PalettenetikettAnzahl")
        strSql.Append(", tA.USER_PalettenetikettName2")
        strSql.Append(", tA.USER_PalettenetikettDrucker2")
        strSql.Append(", tA.USER_PalettenetikettAnzahl2")

        ' The Vk columns fall back to the general columns in SQL, so sales documents get a value
        ' even when no sales-specific setting exists.
        strSql.Append(", ISNULL(tA.USER_PalettenetikettNameVk, tA.USER_PalettenetikettName) AS USER_PalettenetikettNameVk")
        strSql.Append(", ISNULL(tA.USER_PalettenetikettDruckerVk, tA.USER_PalettenetikettDrucker) AS USER_PalettenetikettDruckerVk")
        strSql.Append(", ISNULL(tA.USER_PalettenetikettAnzahlVk, tA.USER_PalettenetikettAnzahl) AS USER_PalettenetikettAnzahlVk")

        strSql.Append(" FROM ELBELORArtikel tA WITH(ReadUncommitted)")
        strSql.Append(" WHERE (tA.Mandant = @Mandant)")
        strSql.Append(" AND (tA.Artikelnummer = @Artikelnummer)")

        Dim printCmd As IGenericCommand
        printCmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        printCmd.AppendInParameter("Mandant", GetType(System.Int16), man.Id)
        printCmd.AppendInParameter("Artikelnummer", GetType(System.String), artikelnummer)

        Try

            Using reader As IGenericReader = printCmd.ExecuteReader
                While reader.Read

                    ' For sales documents the sales-specific settings are applied first; the
                    ' general settings below then only fill what is still empty.
                    If erfassungsart = Erfassungsart.Verkauf Then
                        If String.IsNullOrEmpty(bericht) Then bericht = reader.GetString("USER_PalettenetikettNameVk")
                        If String.IsNullOrEmpty(drucker) Then drucker = reader.GetString("USER_PalettenetikettDruckerVk")
                        If anzahlEtiketten <= 0 Then anzahlEtiketten = ConversionHelper.ToInt16(reader.GetValue("USER_PalettenetikettAnzahlVk"))
                    End If

                    ' For purchase and other entry types, these general columns are the only
                    ' article source.
                    If String.IsNullOrEmpty(bericht) Then bericht = reader.GetString("USER_PalettenetikettName")
                    If String.IsNullOrEmpty(drucker) Then drucker = reader.GetString("USER_PalettenetikettDrucker")
                    If anzahlEtiketten <= 0 Then anzahlEtiketten = ConversionHelper.ToInt16(reader.GetValue("USER_PalettenetikettAnzahl"))

                    ' Zusatzetikett Drucker
                    If Not String.IsNullOrEmpty(drucker) Then
                        ' The additional label prints on the main label's printer whenever one is
                        ' known at this point. USER_PalettenetikettDrucker2 is only used when the
                        ' arguments and the article supply no main printer.
                        drucker2 = drucker
                    Else
                        drucker2 = reader.GetString("USER_PalettenetikettDrucker2")
                    End If

                    ' Zusatzetikett BerichtName und Anzahl Etiketten
                    bericht2 = reader.GetString("USER_PalettenetikettName2")
                    ' Report and count of the additional label come straight from the row; with
                    ' several rows the last one wins.
                    anzahlEtiketten2 = ConversionHelper.ToInt16(reader.GetValue("USER_PalettenetikettAnzahl2"))

                End While
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        ' These fallbacks run after drucker2 was chosen, so a printer from the mandant properties
        ' is not copied to the additional label.
        If String.IsNullOrEmpty(bericht) Then bericht = ConversionHelper.ToString(man.PropertyManager.GetValue(250203955))
        If String.IsNullOrEmpty(drucker) Then drucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203954))
        If anzahlEtiketten <= 0 Then anzahlEtiketten = 1

        Dim lstConfig As New List(Of PrintConfig)
        Dim config = New PrintConfig(man, drucker, bericht, anzahlEtiketten, preview)
        lstConfig.Add(config)

        ' The additional label is added only with a non-blank report name and a positive count, so
        ' the list has either one or two entries.
        If Not String.IsNullOrWhiteSpace(bericht2) And anzahlEtiketten2 > 0 Then

            config = New PrintConfig(man, drucker2, bericht2, anzahlEtiketten2, preview)
            lstConfig.Add(config)
        End If

        Return lstConfig
    End Function

#End Region

#Region "Palettennummer, -manager und versandeinheit"

    ''' <summary>
    ''' Validates a number whose last character is its EAN check digit. Returns True only when the
    ''' digit matches EANPruefzifferCalc over the rest. For example, "1236" passes, because "123"
    ''' yields 6.
    ''' </summary>
    Public Shared Function EANPruefzifferCheck(number As String, errors As ApplicationStateInfo) As Boolean
        Dim currentpz As String
        Dim newnumber As String, calcpz As String = String.Empty
        Dim lngLen As Integer
        Dim lngResult As Boolean

        lngResult = False
        lngLen = Len(number)
        ' Exit Function returns the default False without adding any message to errors.
        If lngLen <= 1 Then 'Must be at least 2 chars! (1 + PZ)
            Exit Function
        End If

        'Ermitteln Us abtrennen der PZ.
        currentpz = Right$(number, 1)
        newnumber = Left$(number, Len(number) - 1)

        ' Non-numeric input is reported as an error, while a wrong digit is only reported as a
        ' warning below.
        If Not IsNumeric(currentpz) Or Not IsNumeric(newnumber) Then
            errors.AppendError(5028, LoadResString(1028)) ' Sie haben eine falsche Prüfziffer eingegeben!
            Exit Function
        End If

        ' A body that IsNumeric accepts but that contains a non-digit character, such as a sign or
        ' a separator, makes the calculation fail. That case returns False with no message.
        If EANPruefzifferCalc(newnumber, calcpz) = True Then
            If currentpz = calcpz Then
                lngResult = True 'it's all good!
            Else
                errors.AppendWarning(5028, LoadResString(1028)) ' Sie haben eine falsche Prüfziffer eingegeben!
            End If
        Else
            'Fehler bei Prüfzifferberechnung
        End If

        Return lngResult
    End Function

    ''' <summary>
    ''' Mit diesem Aufruf wird die nächst mögliche, freie Palettennummer ermittelt
    ''' und damit verplant. So wird eine Vergabe mehrerer gleicher Palettennummer durch
    ''' mehrere Anwender verhindert.
    ''' </summary>
    ''' <param name="man">Der aktuelle Mandant.</param>
    ''' <param name="arbeitsplatzNummer">Der Arbeitsplatz.</param>
    ''' <param name="addIn">Ein Objekt zur Ermittlung des AddIns, welches diese Funktion aufgerufen hat. (Für zukünftige Verwendung hier.)</param>
    ''' <returns>Eine Integer Zahl.</returns>
    Public Shared Function GetNextPalettennummer(man As Mandant, arbeitsplatzNummer As Short, ByRef addIn As Object, silentValidation As Boolean, errors As ApplicationStateInfo) As Integer

        ' Builds an integer of the form WW + six-digit counter, where WW is the last two digits of
        ' the workstation number. The counter comes from the number range "Palette-WW", so each
        ' workstation draws from its own range. addIn is only written to debug output.
        Dim result As Integer

        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        If addIn Is Nothing Then
            Debug.Print(String.Format("BasicFunctions::GetNextPalettennummer: Parameter addIn: {0}", "Nothing"))
        Else
            Debug.Print(String.Format("BasicFunctions::GetNextPalettennummer: Parameter addIn: {0}", addIn.ToString))
        End If

        Dim strArbeitsplatzNummer As String
        strArbeitsplatzNummer = CStr(arbeitsplatzNummer)
        ' Keeps only the last two digits. For example, workstation 123 uses "23", and workstation
        ' 7 becomes "07" after the padding loop.
        If Len(strArbeitsplatzNummer) > 2 Then strArbeitsplatzNummer = Right$(strArbeitsplatzNummer, 2)
        Do While 2 > Len(strArbeitsplatzNummer)
            strArbeitsplatzNummer = "0" & strArbeitsplatzNummer
        Loop

        ' Held den nächsten Nummernkreis aka Versandeinheit ...
        Dim nummernKreis As String
        ' Taking the number through GetPalettenTan reserves it, which is what keeps two users from
        ' receiving the same pallet number.
        nummernKreis = "Palette-" & strArbeitsplatzNummer

        ' Nächsten Self/Generator Key "Nummernkreis" holen.
        Dim nextTan As Integer = Basic.BasicFunctions.GetPalettenTan(man, nummernKreis, 1)

        Dim strTan As String
        strTan = CStr(nextTan)

        Dim iLen As Integer

        'HH01234(56)
        'max 8 Stellen(HH) 6 Stellen
        iLen = 6
        ' The counter is padded to six digits but never truncated, so a seven-digit counter makes
        ' the result one digit longer.
        Do While iLen > Len(strTan)
            strTan = "0" & strTan
        Loop
        strTan = strArbeitsplatzNummer & strTan

        ' Example: workstation 7 and counter 42 give "07000042", which is 7000042, because the
        ' leading zero is lost in the integer.
        nextTan = CInt(strTan)
        result = nextTan

        Return result

    End Function

#End Region

#Region "Betriebsnummer - Neu in 9.60"

    ''' <summary>
    ''' The company ILN from mandant property 250203920. PalettenID2Versandeinheit uses it when no
    ''' external ILN is given.
    ''' </summary>
    Public Shared ReadOnly Property Betriebsnummer(man As Mandant) As Integer
        Get
            Return ConversionHelper.ToInt32(man.PropertyManager.GetValue(250203920))
        End Get
    End Property

#End Region

#Region "Typsichere Paletten für Belege / Rückmeldungen und Container handling"

#Region "PalettenManager type safe handling for Belege"

    ' Auszug:
    ' Paletten.Items()
    ' (Position wird z.B. über Methode EingabeBelegpositionAnhängen(...) hinzugefügt)
    ' AddPalettenPos nimmt den PpsVerursacher aus der Paletten.Verursacher-Precondition mit.
    Public Shared Function GetPalettenManager(ByVal man As Mandant, beleg As Beleg) As PalettenManager

        ' Both arguments are required, because the manager is built from the mandant and cached on
        ' the document.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If beleg Is Nothing Then Throw New ArgumentNullException("Beleg")

        ' The manager is cached in the document's GarritixProperties under
        ' "belnetorPalettenManager", so every caller on the same document shares one instance
        ' and its pallets. A missing bag is created here.
        If Not beleg.GarritixProperties Is Nothing Then
            If beleg.GarritixProperties.ExistParameter("belnetorPalettenManager") Then
                Return CType(beleg.GarritixProperties.ObjectValues("belnetorPalettenManager"), PalettenManager)
            End If
        Else
            beleg.GarritixProperties = New ParameterBag
        End If

        ' Neu einen Paletten Manager erstellen.
        Dim eventType As TrackingEventType
        ' Purchase documents get the incoming-document behaviour; every other entry type gets the
        ' outgoing one.
        If beleg.Erfassungsart = Erfassungsart.Einkauf Then
            eventType = TrackingEventType.EingangsBeleg
        Else
            eventType = TrackingEventType.AusgangsBeleg

        End If
        ' The behaviour configuration is chosen by the document's Kennzeichen at first call only.
        ' A cached manager keeps that configuration even if the Kennzeichen changes later, unless
        ' it is replaced through SetPalettenManager2Beleg.
        Dim newManager = New PalettenManager(man, BehaviourConfigurationDataProvider.Create(man, eventType, beleg.Kennzeichen, Nothing, ""), True)

        ' Paletten Manager als ein GarritixProperty der Beleges merken.
        beleg.GarritixProperties.ObjectValues("belnetorPalettenManager") = newManager

        Return newManager
    End Function
#End Region

#Region "PalettenManager type safe handling for direkte Lagerbuchungen auf der Artikelsuche"

    ''' <summary>
    ''' Replaces the cached manager. Unlike the getter it does not create GarritixProperties, so the
    ''' bag must already exist.
    ''' </summary>
    Public Shared Sub SetPalettenManager2Lagerbuchung(palettenManager As PalettenManager, lagerBuchung As LagerplatzBuchung)
        ' Uses the same key that GetPalettenManager reads, so the next Get call on this booking
        ' returns the instance passed in here.
        lagerBuchung.GarritixProperties.ObjectValues("belnetorPalettenManager") = palettenManager
    End Sub

    ''' <summary>
    ''' Same caching scheme as the document overload, but on the stock booking's bag. Each booking
    ''' therefore has its own manager, independent of any document.
    ''' </summary>
    Public Shared Function GetPalettenManager(ByVal man As Mandant, lagerBuchung As LagerplatzBuchung) As PalettenManager

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If lagerBuchung Is Nothing Then Throw New ArgumentNullException("belnetorLagerplatzBuchung")

        If Not lagerBuchung.GarritixProperties Is Nothing Then
            If lagerBuchung.GarritixProperties.ExistParameter("belnetorPalettenManager") Then
                Return CType(lagerBuchung.GarritixProperties.ObjectValues("belnetorPalettenManager"), PalettenManager)
            End If
        Else
            lagerBuchung.GarritixProperties = New ParameterBag
        End If

        ' Neu einen Paletten Manager erstellen.
        Dim eventType = TrackingEventType.LagerbuchungArtikelsuche
        ' The behaviour configuration is keyed by the booking's movement type instead of a
        ' document Kennzeichen.
        Dim newManager = New PalettenManager(man, BehaviourConfigurationDataProvider.Create(man, eventType, lagerBuchung.Lagerbewegungsart.Bewegungsart, Nothing, ""), True)

        ' Paletten Manager als ein GarritixProperty der Lagerbuchung merken.
        lagerBuchung.GarritixProperties.ObjectValues("belnetorPalettenManager") = newManager

        Return newManager
    End Function

#End Region

#Region "Paletten Manager Handling für die Rückmeldungserfassung"


    ''' <summary>
    ''' Same precondition as SetPalettenManager2Lagerbuchung: GarritixProperties must already exist.
    ''' </summary>
    Public Shared Sub SetPalettenManager2Beleg(palettenManager As PalettenManager, beleg As Beleg)
        beleg.GarritixProperties.ObjectValues("belnetorPalettenManager") = palettenManager
    End Sub

#End Region

#Region "handled for Rückmeldungen"

    ' Auszug:
    ' Paletten.Items()
    ' (Position wird z.B. über Methode EingabeBelegpositionAnhängen(...) hinzugefügt)
    ' AddPalettenPos nimmt den PpsVerursacher aus der Paletten.Verursacher-Precondition mit.
    Public Shared Function GetPalettenManager(ByVal man As Mandant, rueckmeldung As Rueckmeldung) As PalettenManager

        ' Caches one manager per feedback record in its GarritixProperties, in the same way as the
        ' document and booking overloads.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If rueckmeldung Is Nothing Then Throw New ArgumentNullException("Rueckmeldung")

        If Not rueckmeldung.GarritixProperties Is Nothing Then
            If rueckmeldung.GarritixProperties.ExistParameter("belnetorPalettenManager") Then
                Return CType(rueckmeldung.GarritixProperties.ObjectValues("belnetorPalettenManager"), PalettenManager)
            End If
        Else
            rueckmeldung.GarritixProperties = New ParameterBag
        End If

        ' Neu einen Paletten Manager erstellen.
        Dim newManager As PalettenManager
        ' Feedback types 2, 6 and 7 select the time-recording behaviour with the codes "MA", "FM"
        ' and "VS".
        If rueckmeldung.RueckmeldungTyp = 2 Then
            ' Mitarbeiter
            newManager = New PalettenManager(man, BehaviourConfigurationDataProvider.Create(man, TrackingEventType.Zeiterfassung, "MA", Nothing, ""), True)
        ElseIf rueckmeldung.RueckmeldungTyp = 6 Then
            newManager = New PalettenManager(man, BehaviourConfigurationDataProvider.Create(man, TrackingEventType.Zeiterfassung, "FM", Nothing, ""), True)
        ElseIf rueckmeldung.RueckmeldungTyp = 7 Then
            newManager = New PalettenManager(man, BehaviourConfigurationDataProvider.Create(man, TrackingEventType.Zeiterfassung, "VS", Nothing, ""), True)
        Else
            ' Any other feedback type gets a default BehaviorConfiguration without loading
            ' settings from the mandant.
            newManager = New PalettenManager(man, New BehaviorConfiguration, True)
        End If

        ' Paletten Manager als ein GarritixProperty der Rueckmeldung merken.
        rueckmeldung.GarritixProperties.ObjectValues("belnetorPalettenManager") = newManager

        Return newManager
    End Function

    ''' <summary>
    ''' GarritixProperties must already exist here too.
    ''' </summary>
    Public Shared Sub SetPalettenManager2Rueckmeldung(palettenManager As PalettenManager, rueckmeldung As Rueckmeldung)
        ' Same key as the getter, so this instance is what later GetPalettenManager calls on the
        ' feedback return.
        rueckmeldung.GarritixProperties.ObjectValues("belnetorPalettenManager") = palettenManager
    End Sub

#End Region

#Region "LadungstraegerContainer type safe handling"

    ' Auszug:
    ' Paletten.Items()
    ' (GetLadungstraegerContainer(...) )
    ' Da der Ladungstraegercontainer für jeden Beleg eine unique PropertyList hat.
    ' Wird die Funktion als Extention über den Beleg angeboten.
    Public Shared Function GetLadungstraegerContainer(ByVal beleg As Beleg) As LadungstraegerContainer

        ' Without a document, a fresh container is returned that is neither cached nor
        ' initialised, so changes to it are not kept anywhere.
        If beleg Is Nothing Then Return New LadungstraegerContainer

        If beleg.GarritixProperties Is Nothing Then
            beleg.GarritixProperties = New ParameterBag
        End If

        ' The container uses its own key, separate from the pallet manager's, so resetting one
        ' does not touch the other.
        Dim lngParamName As String = "abaLadungstraegerCon"

        If beleg.GarritixProperties.ExistParameter(lngParamName) Then
            Return CType(beleg.GarritixProperties.ObjectValues(lngParamName), LadungstraegerContainer)
        End If

        Dim container As New LadungstraegerContainer
        ' Init runs only when the container is first created; later calls return the cached
        ' instance without reloading it.
        container.Init(beleg)
        beleg.GarritixProperties.ObjectValues(lngParamName) = container

        Return container
    End Function

    Public Shared Sub ResetLadungstraegerContainer(ByVal beleg As Beleg)
        Dim lngParamName As String = "abaLadungstraegerCon"
        Dim container As LadungstraegerContainer

        If beleg Is Nothing Then
            Throw New ArgumentNullException("beleg")
        End If

        If beleg.GarritixProperties Is Nothing Then
            beleg.GarritixProperties = New ParameterBag
        End If

        If beleg.GarritixProperties.ExistParameter(lngParamName) = False Then
            Exit Sub
        End If

        container = CType(beleg.GarritixProperties.ObjectValues(lngParamName), LadungstraegerContainer)
        If Not container Is Nothing Then
            ' The three lists are emptied before the key is removed, so code still holding the old
            ' container reference sees empty lists rather than stale carriers.
            container.LtAuto?.Clear()
            container.LtLief?.Clear()
            container.LtRueck?.Clear()
        End If

        ' After removal, the next GetLadungstraegerContainer call builds and initialises a new
        ' container.
        beleg.GarritixProperties.RemoveParameter(lngParamName)
    End Sub

    ''' <summary>
    ''' The order matters: Reset discards the cached container, and only then does Get create and
    ''' Init a new one from the document's current state.
    ''' </summary>
    Public Shared Sub RenewLadungstraegerContainer(beleg As Beleg)

        If beleg Is Nothing Then
            Throw New ArgumentNullException("beleg")
        End If

        ' GARRITIX Parameterliste löschen.
        ResetLadungstraegerContainer(beleg)

        ' Neuansatz Laden.
        GetLadungstraegerContainer(beleg)
    End Sub


#End Region

#End Region

#Region "Belegart"

    ' Belegart Lagerbuchungswirkung laden.
    Public Function BelegartLagerbuchungWirkung(ByVal man As Mandant, belegKennzeichen As String, ByVal lErfassungsart As Erfassungsart) As Short
        ' Resolves the document type through Belegarten and returns its LagerbuchungWirkung. This
        ' is an instance method, unlike most members here.
        Dim belegartBasic = New Belegarten
        Dim belegart = belegartBasic.Belegart(man, lErfassungsart, belegKennzeichen)
        Dim lagerbuchungWirkung = belegart.LagerbuchungWirkung

        belegartBasic = Nothing
        belegart = Nothing
        Return lagerbuchungWirkung
    End Function

    ''' <summary>
    ''' Reads the USER_MitLadungstraeger flag of the purchase or sales document type with the given
    ''' Kennzeichen. Returns False for an empty Kennzeichen, a missing row, or any lookup error.
    ''' </summary>
    Public Shared Function BelegartMitLadungstraeger(ByVal man As Mandant, belegKennzeichen As String, ByVal lErfassungsart As Erfassungsart) As Boolean
        Dim lngResult As Boolean
        Dim WhereFld As String
        Dim lngTableName As String = String.Empty
        Dim lngFld As String

        ' With Info.IsNullOrEmpty reporting the Kennzeichen, the default False is returned without
        ' a database lookup.
        If Info.IsNullOrEmpty(belegKennzeichen) Then
            Return lngResult
        End If

        'Zugriff auf die Tabelle ermitteln.
        lngFld = "USER_MitLadungstraeger"
        WhereFld = "Kennzeichen = " & SqlStrings.ToSqlString(belegKennzeichen)
        If lErfassungsart = Erfassungsart.Einkauf Then
            lngTableName = "KHKEKBelegarten"
        End If
        ' Entry types other than purchase and sales leave the table name empty, and the lookup's
        ' result is then subject to the error handling below.
        If lErfassungsart = Erfassungsart.Verkauf Then
            lngTableName = "KHKVKBelegarten"
        End If

        ' Any error in the lookup is skipped, and the function value stays False.
        On Error Resume Next
        BelegartMitLadungstraeger = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue(lngFld, lngTableName, WhereFld, 0))
        On Error GoTo 0

    End Function

    ' Neu! 9.60 Rel.
    Public Shared Function BelegartMitLadungstraegerAuto(ByVal man As Mandant, belegKennzeichen As String, ByVal erfassungsart As Erfassungsart) As Boolean
        ' Same pattern as BelegartMitLadungstraeger, but for the USER_MitLadungstraegerAuto flag:
        ' empty Kennzeichen, missing row or lookup error all yield False.
        Dim lngResult As Boolean
        Dim WhereFld As String
        Dim lngTableName As String = String.Empty
        Dim lngFld As String

        If Info.IsNullOrEmpty(belegKennzeichen) Then
            Return lngResult
        End If

        'Zugriff auf die Tabelle ermitteln.
        lngFld = "USER_MitLadungstraegerAuto"
        WhereFld = "Kennzeichen = " & SqlStrings.ToSqlString(belegKennzeichen)
        If erfassungsart = Erfassungsart.Einkauf Then
            lngTableName = "KHKEKBelegarten"
        ElseIf erfassungsart = Erfassungsart.Verkauf Then
            lngTableName = "KHKVKBelegarten"
        End If

        On Error Resume Next
        BelegartMitLadungstraegerAuto = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue(lngFld, lngTableName, WhereFld, 0))
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Reads USER_MitPaletten for the document type. Every entry type other than purchase reads the
    ''' sales table. Unlike the neighbouring flag readers, errors are neither caught nor is the
    ''' Kennzeichen checked for emptiness.
    ''' </summary>
    Public Shared Function BelegartMitPaletten(ByVal man As Mandant, belegKennzeichen As String, ByVal erfassungsart As Erfassungsart) As Boolean
        Dim tableName As String
        If erfassungsart = Erfassungsart.Einkauf Then
            tableName = "KHKEKBelegarten"
        Else
            tableName = "KHKVKBelegarten"

        End If

        Return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitPaletten", tableName, String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(belegKennzeichen)))
    End Function

    ''' <summary>
    ''' Reads the document type's user property USER_MitKalkulationGewichte as a short and returns
    ''' it as the KalkulationGewichte value.
    ''' </summary>
    Public Shared Function BelegartMitKalkulationGewichte(ByVal man As Mandant, beleg As Beleg) As abaEnumPal.KalkulationGewichte
        Return ConversionHelper.ToInt16(beleg.Belegart.UserProperties(man)("USER_MitKalkulationGewichte").Value)
    End Function

    ''' <summary>
    ''' Instance method with the same rules as BelegartMitLadungstraeger, for the
    ''' USER_MitPalettenErfassung flag.
    ''' </summary>
    Public Function BelegartMitPalettenErfassung(ByVal man As Mandant, belegKennzeichen As String, ByVal lErfassungsart As Erfassungsart) As Boolean
        Dim lngResult As Boolean
        Dim WhereFld As String
        Dim lngTableName As String = String.Empty
        Dim lngFld As String

        If Info.IsNullOrEmpty(belegKennzeichen) Then
            Return lngResult
        End If

        'Zugriff auf die Tabelle ermitteln.
        lngFld = "USER_MitPalettenErfassung"
        WhereFld = "Kennzeichen = " & SqlStrings.ToSqlString(belegKennzeichen)
        If lErfassungsart = Erfassungsart.Einkauf Then
            lngTableName = "KHKEKBelegarten"
        End If
        If lErfassungsart = Erfassungsart.Verkauf Then
            lngTableName = "KHKVKBelegarten"
        End If

        On Error Resume Next
        BelegartMitPalettenErfassung = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue(lngFld, lngTableName, WhereFld, 0))
        On Error GoTo 0

    End Function

#End Region

#Region "LTRegelwerk"

    ' neue Transporteinheit zu einer bestimmten NTE anlegen.
    Public Shared Function TransporteinheitGetZielLagerplatzID(ByVal man As Mandant, ByVal nte As String) As Integer

        ' Returns the target storage place of the transport unit, or what the lookup yields when
        ' none is found. An empty NTE returns 0 without a query.
        Dim sqlStatement As New StringBuilder

        If String.IsNullOrEmpty(nte) Then Return 0

        sqlStatement.AppendFormat("(Mandant = {0})", man.Id)
        sqlStatement.AppendFormat(" AND (Transporteinheit = {0})", SqlStrings.ToSqlString(nte))

        Return man.MainDevice.Lookup.GetInt32("ZielLagerplatzID", "abaTransporteinheiten", sqlStatement.ToString)
    End Function

    ' überprüfen ob ein Datensatz mit dieser NTE schon existiert.
    Public Shared Function TransporteinheitExist(ByVal man As Mandant, ByVal nte As String) As Boolean
        ' An empty NTE is reported as not existing without a query.
        Dim sqlStatement As New StringBuilder
        If String.IsNullOrEmpty(nte) Then Return False
        sqlStatement.AppendFormat("(Mandant = {0})", man.Id)
        sqlStatement.AppendFormat(" AND (Transporteinheit = {0})", SqlStrings.ToSqlString(nte))
        Return man.MainDevice.Lookup.RowExists("Transporteinheit", "abaTransporteinheiten", sqlStatement.ToString)
    End Function

    ''' <summary>
    ''' Inserts a new transport unit row and returns True. Returns False with error 25020 when the
    ''' NTE is empty or already exists, and returns False after logging when the insert throws.
    ''' </summary>
    Public Shared Function TransporteinheitErstellen(ByVal man As Mandant, nte As String, Optional ByVal ziellagerplatzID As Integer = 0,
                                          Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean

        Try
            ' A locally created errors object is not visible to the caller, so callers that pass
            ' Nothing only get the Boolean result.
            If errors Is Nothing Then
                errors = New ApplicationStateInfo
            End If

            If String.IsNullOrEmpty(nte) Then
                errors.AppendError(25020, String.Format(My.Resources.ErrorTransporteinheitInvalid, nte))
                Return False
            End If

            ' The existence check runs first, so an existing NTE is reported as error 25020 rather
            ' than surfacing as a database error.
            If TransporteinheitExist(man, nte) Then
                errors.AppendError(25020, String.Format(My.Resources.ErrorTranspoerteinheitExists, nte))
                Return False
            End If

            Dim sqlStmt As String
            Dim columnnames As String = "Mandant, Transporteinheit"
            Dim columnvalues As String = CStr(man.Id) & ", " & SqlStrings.ToSqlString(nte)

            ' A zero target storage place leaves the ZiellagerplatzID column out of the insert, so
            ' the table's own default applies.
            If ziellagerplatzID <> 0 Then
                columnnames = columnnames & ", ZiellagerplatzID"
                columnvalues = columnvalues & "," & ziellagerplatzID
            End If

            sqlStmt = "INSERT INTO abaTransporteinheiten"
            sqlStmt = sqlStmt & " (" & columnnames & ")"
            sqlStmt = sqlStmt & " VALUES (" & columnvalues & ")"
            man.MainDevice.GenericConnection.ExecuteNonQuery(sqlStmt)

            Return True

        Catch ex As Exception
            ' After logging, the function ends without an explicit Return and yields False.
            Tools.LogError(ex, errors)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reads a pallet's release status from the table of the given query area; any other area reads
    ''' the general abaPaletten table. The pallet is identified by mandant, NVE and document year.
    ''' </summary>
    Public Shared Function GetFreigabeStatusPalette(ByVal man As Mandant, NVE As String, belegjahr As Integer, abfBereich As abaEnumPal.aoAbfBereich) As abaEnum.abaFREIGABE_STATUS

        'abaPaletten

        Dim WhereFld As String
        Dim lngTableName As String = String.Empty

        'Zugriff auf die Tabelle ermitteln.
        Select Case abfBereich
            Case abaEnumPal.aoAbfBereich.AbfBereichEinkauf
                lngTableName = "abaEKPaletten"
            Case abaEnumPal.aoAbfBereich.AbfBereichVerkauf
                lngTableName = "abaVKPaletten"
            Case abaEnumPal.aoAbfBereich.AbfBereichKommissionierung
                lngTableName = "abaKomBelPaletten"
            ' Covers every area not listed above, including any added later.
            Case Else
                lngTableName = "abaPaletten"
        End Select

        WhereFld = "Mandant = " & man.Id
        WhereFld = WhereFld & " AND Versandeinheit = " & SqlStrings.ToSqlString(NVE)
        WhereFld = WhereFld & " AND Belegjahr = " & belegjahr

        ' The read uses ReadUncommitted, so it can see status changes from transactions that are
        ' still open.
        Return ConversionHelper.ToInt16(man.MainDevice.GenericConnection.Lookup.GetValue("FreigabeStatus", String.Format("{0} WITH (ReadUnCommitted)", lngTableName), WhereFld))

    End Function

    ''' <summary>
    ''' Sets the initial release status of a new pallet and does nothing if a status is already set.
    ''' The mandant property 250203970 wins when it holds a known status. Otherwise the status is
    ''' folded from all charges of all positions, and a pallet with no charges at all is released.
    ''' </summary>
    Public Shared Sub InitFreigabeStatus(pal As Palette)

        If pal.FreigabeStatus <> abaEnum.abaFREIGABE_STATUS.abaFreigabe_Unbekannt Then
            Exit Sub
        End If

        ' Falls eine Palette erzeugt und deren Freigabbestatus ist noch nicht gestezt ist,
        ' Dann hier den Freigabestatus so intitialisieren, dass bei Erzeugung der Palettenposition, die Freigabesperre
        ' aus den Chargen abgelesen und aufbereitet wird.

        ' Der Paletten Freigabestatus kan über die Mandanteneinstellungen vorbelegt sein.
        Dim statusPaletteFreigabestatus As abaEnum.abaFREIGABE_STATUS = CInt(pal.Mandant.PropertyManager.GetValue(250203970))

        ' A value other than Unbekannt in the property fixes the pallet's initial status
        ' regardless of its charges.
        If statusPaletteFreigabestatus <> abaEnum.abaFREIGABE_STATUS.abaFreigabe_Unbekannt Then
            ' Der Palettenstatus aus den Mandanteneinstellungen ist vorhanden.
            ' Das wird dann als initial Palettenfreigabestatus verwendet. (Override => PalettenfreigabeStatus aus den Mandanteneinstellungen bleibt auch bei NachTorkontrollen oder Rückmeldungserfassung so erhalten)
            pal.FreigabeStatus = statusPaletteFreigabestatus
        Else
            ' Paletten Freigabestatus soll beim Erzeuger (im Beleggen der Positionen) aus den Chargensperren aufgebaut werden.
            Dim hasChargen As Boolean = True
            ' hasChargen stays True only while no position has any charge entry; the first
            ' position with charges sets it to False.
            For Each palpos As PalettePosition In pal.Positionen
                If palpos.Chargen.Count > 0 Then
                    ' Belegt den Freigabestati der PalettenPosition aus den Chargensperren.
                    For Each eintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In palpos.Chargen
                        ' Each charge's release status is folded into the pallet's running status
                        ' by GetFreigabestatus, starting from Unbekannt.
                        pal.FreigabeStatus = Basic.BasicFunctions.GetFreigabestatus(pal.FreigabeStatus, Chargen.BasicFunctions.GetChargeFreigabestatus(pal.Mandant, palpos.Artikelnummer, palpos.AuspraegungID, eintrag.Charge))
                    Next
                    hasChargen = False
                End If
            Next

            ' Only a pallet whose positions all lack charges is released outright.
            If hasChargen = True Then
                ' Positionen ohne Chargen => palette wird als freigegeben angelegt.
                pal.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.abaFreigabe_Ja
            End If
        End If

        ' A status that is still unknown after folding becomes Nein. Only a Ja status, whether
        ' from the property or from the charges, gets a release date and releasing user.
        If pal.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.abaFreigabe_Unbekannt Then
            ' Unknown = 0 wird zu abaFreigabe_Nein = 2
            pal.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.abaFreigabe_Nein

        ElseIf pal.FreigabeStatus = abaEnum.abaFREIGABE_STATUS.abaFreigabe_Ja Then
            ' Ein Check auf das Freigabedatum "Ja" kann so auch ausgwertet werden.
            pal.Freigabedatum = DateTime.Now

            ' Der Freigeber Name wird nur gesetzt, wenn der Freigabestatus auf "Ja" gesetzt ist.
            pal.FreigegebenVon = pal.Mandant.Benutzer.Name
        End If
    End Sub

    ''' <summary>
    ''' Folds the pallet's own status with the status of each direct child pallet through
    ''' GetFreigabestatus. Grandchildren are not visited, so nested children must be refreshed first
    ''' for their statuses to carry upward.
    ''' </summary>
    Public Shared Sub RefreshFreigabeStatus(pal As Palette)

        Dim statusFreigabeStatus = pal.FreigabeStatus

        ' With no child pallets the pallet keeps its current status unchanged.
        For Each palChild As Palette In pal.ChildPaletten
            statusFreigabeStatus = Basic.BasicFunctions.GetFreigabestatus(statusFreigabeStatus, palChild.FreigabeStatus)
        Next

        ' FreigabeStatus
        pal.FreigabeStatus = statusFreigabeStatus

    End Sub

    Public Shared Function GetFreigabeStatus(ByVal statusCurrent As abaEnum.abaFREIGABE_STATUS, ByVal statusNeu As abaEnum.abaFREIGABE_STATUS) As abaEnum.abaFREIGABE_STATUS
        ' Pass-through to the GetFreigabestatus helper that InitFreigabeStatus and
        ' RefreshFreigabeStatus use, offered here for callers of this class.
        Return Basic.BasicFunctions.GetFreigabestatus(statusCurrent, statusNeu)
    End Function

    ''' <summary>
    ''' Interface members that delegate to the shared functions of this class and to the GARRITIX
    ''' helper.
    ''' </summary>
    Public Function GetLadungstraegerContainer1(beleg As Beleg) As ILadungstraegerContainer Implements IBasicFunctions.GetLadungstraegerContainer
        ' Interface callers get the same cached container as shared callers, or an uncached empty
        ' one for Nothing.
        Return GetLadungstraegerContainer(beleg)
    End Function

    Public Function GetDefinitionListname(garritixListId As abaEnum.abaGarritixListId) As String Implements IBasicFunctions.GetDefinitionListname
        Return RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(garritixListId)
    End Function

    Public Function GetPalettenManager4AbfBeleg(man As Mandant, beleg As Beleg) As IPalettenManager Implements IBasicFunctions.GetPalettenManager4AbfBeleg
        ' Returns the PalettenManager cached on the document, so interface and shared callers work
        ' on the same instance.
        Return GetPalettenManager(man, beleg)
    End Function

#Region "Handled GARRITIX Property abaPaletLagerplatzHandling"

    ''' <summary>
    ''' Reads the Lagerplatz handling value stored as an integer in the document's bag, and returns
    ''' None when it was never set. Even a read creates the bag if it is missing.
    ''' </summary>
    Public Shared Function GetPalettenLagerplatzHandling(beleg As Beleg) As abaEnumPal.PalettenLagerplatzHandlingEnum

        If beleg.GarritixProperties Is Nothing Then beleg.GarritixProperties = New ParameterBag

        If beleg.GarritixProperties.ExistParameter("belnetorPalettenLagerplatzHandling") Then
            ' The stored integer is cast back to the enum without a range check, so whatever
            ' SetPalettenLagerplatzHandling stored comes back as is.
            Return CType(beleg.GarritixProperties.IntegerValues("belnetorPalettenLagerplatzHandling"), abaEnumPal.PalettenLagerplatzHandlingEnum)
        End If

        Return abaEnumPal.PalettenLagerplatzHandlingEnum.None
    End Function

    ''' <summary>
    ''' Stores the handling as an integer under the same key that GetPalettenLagerplatzHandling
    ''' reads, creating the bag if needed.
    ''' </summary>
    Public Shared Sub SetPalettenLagerplatzHandling(ByVal handling As abaEnumPal.PalettenLagerplatzHandlingEnum, beleg As Beleg)
        If beleg.GarritixProperties Is Nothing Then beleg.GarritixProperties = New ParameterBag
        beleg.GarritixProperties.IntegerValues("belnetorPalettenLagerplatzHandling") = handling
    End Sub

#End Region

#Region "Freigabe-Schritt"

    ''' <summary>
    ''' Applies the article's QS blocking reason to every pallet of a purchase position. The work is
    ''' skipped for other entry types, non-normal positions, articles without USER_MitQSPruefung, an
    ''' empty pallet collection or an empty blocking reason.
    ''' </summary>
    Public Shared Sub CheckBelegPositionMitQSPruefung(man As Mandant, belegPosition As BelegPosition, paletten As PalettenCollection)

        ' Achtung kann nur über Prozess-Schritt durchgeführt werden.
        If belegPosition.Erfassungsart <> Erfassungsart.Einkauf Then Exit Sub
        ' The cheap checks on the position run before the two article lookups; the pallet count is
        ' checked before the second lookup.
        If belegPosition.Positionstyp <> Positionstyp.Normal Then Exit Sub

        ' Achtung Position Sperregrund eigens ermitteln
        Dim sqlString As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id.ToString, SqlStrings.ToSqlString(belegPosition.Artikelnummer))
        If Not ConversionHelper.ToBoolean(man.MainDevice.GenericConnection.Lookup.GetValue("USER_MitQSPruefung", "ELBELORArtikel WITH (ReadUnCommitted)", sqlString)) Then Exit Sub

        ' Exit Sub falls Paletten der Gültigen Paletten-Werte leer ist.
        If paletten.Count = 0 Then Exit Sub

        ' The blocking reason is stored as text on the article and converted with ToInt32 for each
        ' pallet below.
        Dim stringSperrgrund As String = man.MainDevice.GenericConnection.Lookup.GetString("USER_QSPruefungSperrgrund", "ELBELORArtikel WITH (ReadUnCommitted)", sqlString)

        If String.IsNullOrEmpty(stringSperrgrund) Then Exit Sub

        Try
            For Each pal As Palette In paletten
                ' Messages go to the errors of the position's parent document, so the document
                ' collects the results of all pallets.
                CheckBelegPositionMitQSPruefung(man, pal, ConversionHelper.ToInt32(stringSperrgrund), belegPosition.Parent.Errors)
            Next
        Catch ex As Exception
            ' The error is logged on the document and then rethrown, so the caller still sees the
            ' failure and any pallets after the failing one are not changed.
            Tools.LogError(ex, belegPosition.Parent.Errors)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sets the blocking reason and its description, taken from SperrgrundBezeichnung, on the
    ''' pallet identified by its NVE and document year, through
    ''' ChargenFunctions.PaletteSperrgrundAendern.
    ''' </summary>
    Public Shared Sub CheckBelegPositionMitQSPruefung(man As Mandant, palette As Palette, sperrgrund As Integer, errors As ApplicationStateInfo)
        ChargenFunctions.PaletteSperrgrundAendern(man, False, sperrgrund, Basic.BasicFunctions.SperrgrundBezeichnung(man, sperrgrund), "", "",
                                                  False, False, False, errors, palette.Versandeinheit, palette.Belegjahr, "", True, 0)
    End Sub

#End Region

End Class
