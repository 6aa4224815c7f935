' Reads one import row from a generic recordset and turns it into the values the document importer
' needs: quantities, article number and variant, shipping unit number (NVE) with its year,
' document year, recipient with VorgangID, expiry date, and whether a unit price may be taken from
' the file. Column names always come from the shared _mapping, and each value passes the same
' check before use: the column is present, not DBNull and not empty. Most lookups reset their
' ByRef outputs, try several sources in a fixed order of precedence and return True only when a
' usable value results. Several fall back to UIBelegDataProvider queries on Mandant, and the
' article and recipient lookups let a GARRITIX run over the row override the result. Class state
' such as _mapping, Mandant, MdeBelegart, _erfassungsart, Belegjahr and Importdefinition must be
' set before these methods are called.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports belnetor.OfficeLine.Wawi.UI.Belege.DataAccess

Namespace BusinessLogic

  Partial Public Class BelegImporter : Inherits belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.ImporterBase

    ''' <summary>
    ''' Builds an ImportMenge from the row; any field whose column is absent, DBNull or empty keeps
    ''' the default that ImportMenge gives it.
    ''' </summary>
    Private Function ImportMengen(ByVal rsUi As IGenericRecordset) As ImportMenge
      Dim importMenge As New ImportMenge
      Dim wert As String = ""
      Try
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Mengeart")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          ' A negative code leaves Mengenart at its default, so -1 is skipped while 0 and above
          ' are cast to ArtikelMengenart.
          If ConversionHelper.ToInt16(rsUi.GetValue(wert)) >= 0 Then
            importMenge.Mengenart = CType(ConversionHelper.ToInt16(rsUi.GetValue(wert)), ArtikelMengenart)
          End If
        End If

        wert = _mapping.GetImportSpalte("MdeBelegPosition", "MengeBasis")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            importMenge.MengeBasis = ConversionHelper.ToDecimal(rsUi.GetValue(wert))
          End If
        End If

        wert = _mapping.GetImportSpalte("MdeBelegPosition", "Menge")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            importMenge.Menge = ConversionHelper.ToDecimal(rsUi.GetValue(wert))
          End If
        End If

        ' Batch and serial numbers are read only for document types with MitNachweispflicht;
        ' otherwise those columns are ignored even when the file fills them.
        If Not MdeBelegart.MitNachweispflicht Then Return importMenge

        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Charge")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            importMenge.Charge = ConversionHelper.ToString(rsUi.GetValue(wert))
          End If
        End If

        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Seriennummer")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            importMenge.Seriennummer = ConversionHelper.ToString(rsUi.GetValue(wert))
          End If
        End If

        Return importMenge
      Catch ex As Exception
        ' Logged, then rethrown with a bare Throw, which keeps the original stack trace for the
        ' caller.
        Helper.TraceLog.LogException(ex)
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Resolves the article number in order of precedence: the direct Artikelnummer column, then an
    ''' EAN lookup, then the external article number or variant, and last a GARRITIX that may
    ''' replace the result. Returns False with empty outputs when no article number results.
    ''' </summary>
    Private Function LookupArtikelnummer(ByVal rsUi As IGenericRecordset, ByRef artikelnummerFound As String, ByRef auspraegungIdFound As Integer) As Boolean
      Dim wert As String = ""
      Dim artikelnummer As String = ""
      Dim auspraegungId As Integer = 0
      Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "gestartet.")
      Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "gestartet.")
      Try
        ' Outputs are cleared before any lookup, so a False return never hands back values from
        ' the caller's previous row.
        artikelnummerFound = String.Empty
        auspraegungIdFound = 0

        'Artikelnummer
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Artikelnummer")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            artikelnummer = ConversionHelper.ToString(rsUi.GetValue(wert))
          End If
        End If
        'Auspraegung
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "AuspraegungID")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            ' A variant read from the file stays with a direct article number; the EAN and
            ' external lookups below replace it.
            auspraegungId = ConversionHelper.ToInt32(rsUi.GetValue(wert))
          End If
        End If

        'Fehler 99596 Docking
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "EANNummer")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            Dim eannummer As String = ConversionHelper.ToString(rsUi.GetValue(wert))
            ' The EAN is consulted only when no article number came from the file, so a direct
            ' number wins over a conflicting EAN. A matching variant item supplies both the number
            ' and its AuspraegungID.
            If Info.IsNullOrEmpty(artikelnummer) AndAlso Not Info.IsNullOrEmpty(eannummer) Then
              Dim avitem As ArtikelVariantenItem = UIBelegDataProvider.GetArtikelVariantenItemByEannummer(Mandant, eannummer)
              If avitem IsNot Nothing Then
                artikelnummer = avitem.Artikelnummer
                auspraegungId = avitem.AuspraegungID
              End If
            End If
          End If
        End If

        If Info.IsNullOrEmpty(artikelnummer) Then
          Dim nummerExtern As String = ""
          Dim auspraegungExtern As String = ""
          wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "ArtikelnummerExtern")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              nummerExtern = ConversionHelper.ToString(rsUi.GetValue(wert))
            End If
          End If
          wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "ArtikelVarianteExtern")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              auspraegungExtern = ConversionHelper.ToString(rsUi.GetValue(wert))
            End If
          End If

          ' Either external value alone is enough to query; the one not read from the file is
          ' passed as an empty string.
          If Not Info.IsNullOrEmpty(nummerExtern) Or Not Info.IsNullOrEmpty(auspraegungExtern) Then
            Dim aitem As ArtikelItem = UIBelegDataProvider.GetArtikelItemByArtikelnummerExtern(Mandant, nummerExtern, auspraegungExtern)
            If aitem IsNot Nothing Then
              artikelnummer = aitem.Artikelnummer
              ' A match on the external number sets the variant to 0, discarding any AuspraegungID
              ' read from the file.
              auspraegungId = 0
            End If
          End If
        End If

        'Import BenutzerDefiniert Empfänger
        Dim status As Boolean = True
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "EmpfaengerBenutzerdefiniert")
        ' The column only has to be present; a DBNull value still runs the GARRITIX. Cancel aborts with
        ' False. Done overrides any article number found so far.
        If rsUi.Contains(wert) Then
          Dim dcmcontext As New GarritixContextUiBelegeValueImport(Me, wert, rsUi, True, Errors)
          Mandant.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.KundenBenutzerdefinierteHauptfelder), dcmcontext)
          If dcmcontext.Cancel Then Return False
          If dcmcontext.Done Then artikelnummer = DirectCast(dcmcontext.NewValue, String)
        End If

        ' Covers every path without a number, including a GARRITIX whose Done value is Nothing or
        ' empty.
        If Info.IsNullOrEmpty(artikelnummer) Then Return False

        artikelnummerFound = artikelnummer
        auspraegungIdFound = auspraegungId

        Return True
      Catch ex As Exception
        Throw
      Finally
        ' Runs on normal return and when an exception is rethrown, so the start and end log
        ' entries always pair up.
        Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "beendet.")
        Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupArtikelnummer", "beendet.")
      End Try
    End Function

    ''' <summary>
    ''' Reads an NVE from the row, brings it to 18 digits, accepts only 18-digit numbers that begin
    ''' with 3, and determines its year from existing data, else from UiTools.ManJahr. For an
    ''' Einkaufslieferung it throws when that year lies too far from the document year.
    ''' </summary>
    Private Function LookupVersandeinheit(ByVal rsUi As IGenericRecordset, ByRef versandeinheitFound As Long, ByRef belegjahrFound As Short) As Boolean
      Dim wert As String
      Dim nve As Long = 0
      Dim jahr As Short = 0

      Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupVersandeinheit", "gestartet.")
      Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupVersandeinheit", "gestartet.")
      Try
        ' Reset first so a False return reports 0 for both number and year.
        versandeinheitFound = 0
        belegjahrFound = 0

        'Versandeinheit
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Versandeinheit")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            'Nummer wie EU Artikelnummer behandeln, da führende Nullen aus Endgeräten unterdrückt sein können...
            wert = ConversionHelper.ToString(rsUi.GetValue(wert))
            wert = Trim(wert)
            ' Only values longer than 18 characters lose a leading "00": a 20-character "00" plus
            ' 18 digits becomes those 18 digits, while a 19-character value starting "00" becomes
            ' 17 characters and fails the length check below. Anything still over 18 is cut to its
            ' first 18 characters.
            If wert.Length > 18 AndAlso String.Equals(Left(wert, 2), "00") Then wert = Mid(wert, 3)
            If wert.Length > 18 Then wert = Left(wert, 18)
            ' Text that does not parse as a Long, such as letters or inner spaces, becomes 0 and
            ' makes the method return False.
            If Not Long.TryParse(ConversionHelper.ToString(wert), nve) Then
              nve = 0
            End If
          End If
        End If

        If nve > 0 Then
          ' The check runs on the parsed Long, so leading zeros count against it:
          ' "034012345678901234" parses to a 17-digit value and is rejected, and an 18-digit value
          ' passes only when its first digit is 3.
          Dim ok As Boolean = (Len(nve.ToString) = 18)
          If ok Then If Not (Left(nve.ToString, 1) = "3") Then ok = False
          If ok Then
            'alle Plausibilitäten passed
          Else
            nve = 0
          End If
        End If

        'Belegjahr bestimmen
        If nve > 0 Then
          ' A positive year reported by UIBelegDataProvider.GetMaxNveBelegjahr for this number
          ' becomes the result year.
          Dim nveJahr As Short = UIBelegDataProvider.GetMaxNveBelegjahr(Mandant, nve)
          If nveJahr > 0 Then jahr = nveJahr
          If _erfassungsart = AwsArt.Einkaufslieferung Then
            If nveJahr > 0 AndAlso Me.Belegjahr > 0 Then
              'Delta zwischen Belegjahr und NVE > +2 (z.B. 2011 - 2009 = 2) ist schon zu alt...
              If Math.Abs(Me.Belegjahr - nveJahr) > 2 Then
                Dim message As String = String.Format("Versandeinheit '{0}' aus Belegjahr {1} darf nicht mehr im Einkauf verwendet werden.", nve, nveJahr)
                Helper.TraceLog.LogError("[{0}] {1}: {2}", LogName, "LookupVersandeinheit", message)
                Throw New OfficeLineException(25020, message)
              End If
            End If
          End If
          ' Only valid numbers get a fallback year, so a non-positive year is never returned
          ' together with True.
          If jahr <= 0 Then jahr = belnetor.OfficeLine.Wawi.UI.Basic.Helper.UiTools.ManJahr
        End If

        If nve <= 0 Then Return False

        versandeinheitFound = nve
        belegjahrFound = jahr

        Return True
      Catch ex As Exception
        Helper.TraceLog.LogException(ex)
        Throw
      Finally
        Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupVersandeinheit", "beendet.")
        Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupVersandeinheit", "beendet.")
      End Try
    End Function

    ''' <summary>
    ''' Passes an empty article number and variant 0 so the base lookup searches by number and year
    ''' alone.
    ''' </summary>
    Private Function VersandeinheitSingleExists(ByVal rsUi As IGenericRecordset, ByVal nve As Long, jahr As Short, ByRef stIdFound As Integer, ByRef referenzStIdFound As Integer) As Boolean
      'es geht nur um die Suche nach einer eindeutig vorhandenen Nve....
      Return VersandeinheitBaseExists(nve, jahr, "", 0, "", "", stIdFound, referenzStIdFound, False)
    End Function

    ''' <summary>
    ''' Hands article, variant, batch and serial to the base lookup so that it can choose a more
    ''' specific branch, and passes allowMultiPos through unchanged.
    ''' </summary>
    Private Function VersandeinheitMischpaletteExists(ByVal rsUi As IGenericRecordset, ByVal nve As Long, jahr As Short, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal chargenNr As String, ByVal serienNr As String, ByRef stIdFound As Integer, ByRef referenzStIdFound As Integer, allowMultiPos As Boolean) As Boolean
      'sucht auch Mischpaletten heraus, daher besteht diese Methode neben dem Return der genügend differenzierteren Basismethode!
      Return VersandeinheitBaseExists(nve, jahr, artikelnummer, auspraegungId, chargenNr, serienNr, stIdFound, referenzStIdFound, allowMultiPos)
    End Function

    ''' <summary>
    ''' Chooses one of three GetNvePosKey overloads by how much article detail is given and returns
    ''' the found stock and reference IDs only on success; on False both outputs stay 0.
    ''' </summary>
    Private Function VersandeinheitBaseExists(ByVal nve As Long, jahr As Short, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal chargenNr As String, ByVal serienNr As String, ByRef stIdFound As Integer, ByRef referenzStIdFound As Integer, allowMultiPos As Boolean) As Boolean
      Dim stId As Integer = 0
      Dim referenzStId As Integer = 0
      Try
        stIdFound = 0
        referenzStIdFound = 0
        Dim exists As Boolean = False

        Select Case True
          ' Cases are tested from the top and the first match wins: with no article number and no
          ' variant the lookup uses number and year only; with an article but neither batch nor
          ' serial it uses the article overload; any batch or serial, even one of the two alone,
          ' reaches the last branch.
          Case Info.IsNullOrEmpty(artikelnummer) AndAlso Info.IsNullOrEmpty(auspraegungId)
            If UIBelegDataProvider.GetNvePosKey(Mandant, nve, jahr, stId, referenzStId) Then exists = True 'Achtung: durchgehende Mischnummer ergäbe keine Referenzeinzelnummer

          Case Info.IsNullOrEmpty(chargenNr) AndAlso Info.IsNullOrEmpty(serienNr) 'ohne Charge und SerienNr:
            If UIBelegDataProvider.GetNvePosKey(Mandant, nve, jahr, artikelnummer, auspraegungId, stId, referenzStId, allowMultiPos) Then exists = True

          Case Else 'mit Charge und SerienNr:
            If UIBelegDataProvider.GetNvePosKey(Mandant, nve, jahr, artikelnummer, auspraegungId, chargenNr, serienNr, stId, referenzStId, allowMultiPos) Then exists = True

        End Select

        ' Even when a key was found, a non-positive number or year gives False, so jahr = 0 always
        ' fails.
        If exists AndAlso nve > 0 AndAlso jahr > 0 Then
          stIdFound = stId
          referenzStIdFound = referenzStId
          Return True
        End If

        Return False
      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Takes the year from MdeBeleg.Belegjahr, else from Beleg.Belegdatum, else from
    ''' MdeBeleg.Belegdatum, each date mapped to the Jahr of the period the PeriodenManager assigns
    ''' to it. belegjahrFound is written only on success and keeps its value otherwise.
    ''' </summary>
    Private Function LookupBelegjahr(ByVal rsUi As IGenericRecordset, ByRef belegjahrFound As Short) As Boolean
      Dim wert As String
      Dim jahr As Short = 0
      Dim belegdatum As DateTime = Nothing
      Try

        wert = _mapping.GetImportSpalte("MdeBeleg", "Belegjahr")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            jahr = ConversionHelper.ToInt16(rsUi.GetValue(wert))
          End If
        End If

        If jahr <= 0 Then
          wert = _mapping.GetImportSpalte("Beleg", "Belegdatum")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              belegdatum = ConversionHelper.ToDateTime(rsUi.GetValue(wert))
            End If
          End If
          If DateTimeHelper.IsValidDate(belegdatum) Then
            ' The time of day is dropped before the date is mapped to a period.
            belegdatum = belegdatum.Date
            jahr = CShort(Mandant.PeriodenManager.Perioden.Date2Periode(belegdatum).Jahr)
          End If
        End If

        ' Reached only when neither the Belegjahr column nor Beleg.Belegdatum produced a positive
        ' year.
        If jahr <= 0 Then
          wert = _mapping.GetImportSpalte("MdeBeleg", "Belegdatum")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              belegdatum = ConversionHelper.ToDateTime(rsUi.GetValue(wert))
            End If
          End If
          If DateTimeHelper.IsValidDate(belegdatum) Then
            belegdatum = belegdatum.Date
            jahr = CShort(Mandant.PeriodenManager.Perioden.Date2Periode(belegdatum).Jahr)
          End If
        End If

        If jahr > 0 Then
          belegjahrFound = jahr
          Return True
        End If

        Return False
      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Resolves the recipient and an optional VorgangID: the direct Empfaenger column, the ILN, the
    ''' VorgangID column, then a reference number and an external number only while neither is
    ''' known, and last a GARRITIX that may override. Returns True when either a recipient or a
    ''' VorgangID is known.
    ''' </summary>
    Private Function LookupEmpfaenger(ByVal rsUi As IGenericRecordset, ByRef empfaengerFound As String, ByRef vorgangIdFound As Integer, ByRef referenzBelIdFound As Integer) As Boolean
      Dim wert As String
      Dim empfaenger As String = ""
      Dim vorgangId As Integer = 0
      Log.DebugFormat("[{0}] {1}: {2}", LogName, "LookupEmpfaenger", "gestartet.")
      Helper.TraceLog.LogVerbose("[{0}] {1}: {2}", LogName, "LookupEmpfaenger", "gestartet.")
      Try
        ' All three outputs start empty or 0; referenzBelIdFound is filled only through the
        ' reference-number lookup.
        empfaengerFound = String.Empty
        vorgangIdFound = 0
        referenzBelIdFound = 0

        'Kto/KtoExt
        wert = _mapping.GetImportSpalte("MdeBeleg", "Empfaenger")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            empfaenger = ConversionHelper.ToString(rsUi.GetValue(wert))
          End If
        End If
        'ILNNummer
        wert = _mapping.GetImportSpalte("MdeBeleg", "<Code>", "ILNNummer")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            Dim ilnnummer As String = ConversionHelper.ToString(rsUi.GetValue(wert))
            If Not Info.IsNullOrEmpty(ilnnummer) Then
              ' Runs whenever an ILN is present, even when a recipient was already read from the
              ' Empfaenger column.
              GetEmpfaengerByIln(ilnnummer, empfaenger)
            End If
          End If
        End If

        'Referenzbeleg ermitteln...
        'Vorgabe Referenzbeleg einer ähnlich/gleichen Branche. Bsp. Kommission aus Bestellung, Reparatur
        wert = _mapping.GetImportSpalte("MdeBeleg", "VorgangID")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            vorgangId = ConversionHelper.ToInt32(rsUi.GetValue(wert))
          End If
        End If
        'Externe Referenznummer, RmaNr....
        'Bei Einkauf z.B. Angebot, Lieferschein, Bestellung
        If Info.IsNullOrEmpty(empfaenger) AndAlso Info.IsNullOrEmpty(vorgangId) Then
          wert = _mapping.GetImportSpalte("MdeBeleg", "<Code>", "Referenznummer")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              Dim referenznummer As String = ConversionHelper.ToString(rsUi.GetValue(wert))
              GetEmpfaengerByReferenznummer(referenznummer, empfaenger, vorgangId, referenzBelIdFound)
            End If
          End If
        End If

        'Empfaenger über Debitornummer extern ... z.B. Lieferanten Import, Empfänger relevant!
        If Info.IsNullOrEmpty(empfaenger) And Info.IsNullOrEmpty(vorgangId) Then
          Dim extern As String = ""
          wert = _mapping.GetImportSpalte("MdeBeleg", "<Code>", "EmpfaengerExtern")
          If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
            If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
              extern = ConversionHelper.ToString(rsUi.GetValue(wert))
            End If
          End If
          If Not Info.IsNullOrEmpty(extern) Then
            Dim art As String = "D"
            ' The external reader gets the account type "D" by default and "K" for an
            ' Einkaufslieferung.
            If _erfassungsart = AwsArt.Einkaufslieferung Then art = "K"
            Using rd As IGenericReader = UIBelegDataProvider.GetEmpfaengerExternReader(Mandant, extern, art)
              ' Only the first row's Kto is used; with no row the recipient stays empty.
              If rd.Read Then
                empfaenger = rd.GetString("Kto")
              End If
              ToolsErrors.DisposeReader(rd)
            End Using
          End If
        End If

        'Import BenutzerDefiniert Empfänger
        Dim status As Boolean = True
        wert = _mapping.GetImportSpalte("MdeBeleg", "<Code>", "EmpfaengerBenutzerdefiniert")
        ' As in LookupArtikelnummer, column presence alone triggers the GARRITIX. Done overrides the
        ' recipient found so far.
        If rsUi.Contains(wert) Then
          Dim dcmcontext As New GarritixContextUiBelegeValueImport(Me, wert, rsUi, True, Errors)
          Mandant.ExecuteGARRITIX(UiGarritixHelper.GetDefinitionListname(UiGarritixHelper.UiGarritixListId.KundenBenutzerdefinierteHauptfelder), dcmcontext)
          If dcmcontext.Cancel Then Return False
          If dcmcontext.Done Then empfaenger = DirectCast(dcmcontext.NewValue, String)
        End If

        If Info.IsNullOrEmpty(empfaenger) AndAlso Info.IsNullOrEmpty(vorgangId) Then
          ' Cleared here so a reference document found by reference number is not reported when
          ' the lookup fails overall.
          referenzBelIdFound = 0
          Return False
        End If

        empfaengerFound = empfaenger
        ' With a positive VorgangID the lookup succeeds even when the recipient is empty, and
        ' vorgangIdFound stays 0 unless the ID is positive.
        If vorgangId > 0 Then vorgangIdFound = vorgangId

        Return True
      Catch ex As Exception
        Helper.TraceLog.LogException(ex)
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Returns True with the date only when the mapped column holds a value that
    ''' DateTimeHelper.IsValidDate accepts; otherwise verfallsdatumFound is left as it was. Unlike
    ''' the document date, the time part is kept.
    ''' </summary>
    Private Function LookupVerfallsdatum(ByVal rsUi As IGenericRecordset, ByRef verfallsdatumFound As DateTime) As Boolean
      Try
        Dim wert As String
        Dim verfallsdatum As DateTime = Nothing
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "<Code>", "Verfallsdatum")
        If rsUi.Contains(wert) AndAlso Not rsUi.IsDBNull(wert) Then
          If Not Info.IsNullOrEmpty(rsUi.GetValue(wert)) Then
            verfallsdatum = ConversionHelper.ToDateTime(rsUi.GetValue(wert))
          End If
        End If
        If DateTimeHelper.IsValidDate(verfallsdatum) Then
          verfallsdatumFound = verfallsdatum
          Return True
        End If

        Return False

      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' True only when the active import definition has a name, that definition registers an
    ''' Einzelpreis column for the ERFASSUNG app, and the row contains the mapped price column.
    ''' </summary>
    Private Function EinzelpreisImportDefinitionAndMappingExists(ByVal rsUi As IGenericRecordset) As Boolean
      Try
        Dim wert As String
        'Einzelpreis aus der Datei kann nur erfolgen, wenn
        '1. in der Importdefinition die Spalte eingerichtet ist
        '2. ein Mapping existiert
        If Not Info.IsNullOrEmpty(Importdefinition.DefinitionName) Then
          If UIBasicDataProvider.ImportDefinitionSpalteExists(Mandant, UIEnum.SECURITY_APPS.ERFASSUNG, Importdefinition.DefinitionName, "Einzelpreis") Then
            'ok
          Else
            Return False
          End If
        Else
          Return False
        End If
        wert = _mapping.GetImportSpalte("BelegPosition", "Einzelpreis")
        ' Only the column's presence is checked, so a row whose price is DBNull or empty still
        ' returns True. The BelegPosition mapping is tried before MdeBelegPosition.
        If rsUi.Contains(wert) Then
          Return True
        End If
        wert = _mapping.GetImportSpalte("MdeBelegPosition", "Einzelpreis")
        If rsUi.Contains(wert) Then
          Return True
        End If

        Return False

      Catch ex As Exception
        Throw
      End Try
    End Function

  End Class

End Namespace
