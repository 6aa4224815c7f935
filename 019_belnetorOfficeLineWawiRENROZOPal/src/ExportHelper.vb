' Exports the pallet data of a warehouse document to text files and, when a recipient is
' configured, e-mails the file. There are two export paths. ExportBelegTransporteinheiten collects
' the transport units of the picked pallets on stock-managed positions, closes any open ones and
' hands each to TransporteinheitExport, which writes fixed-width lines shaped by the target
' storage's user fields. ExportBelegPaletten and ExportBelegPaletten2 write one
' semicolon-separated file with a header for all pallets of a document, and they attach a
' transport unit to those pallets. Both paths delete the older protocol rows of the export id,
' insert one protocol row for each line they write, and stamp ExportiertDatum on the unit.
' TransporteinheitExport accepts a unit only once it has a GeschlossenDatum, so closing has to
' come first. PrepareBelegForTransporteinheitExport is separate: it moves pallets whose unit
' targets another storage onto new units, one per base storage place.
Imports System.Globalization

Imports Renlarex.Core.SystemUtilities
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

' INTEGRATION
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

' WAWI
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic

''' <summary>
''' Holds only Shared members and keeps no instance or static fields. Everything it reads or changes
''' lives in the database tables named below and in the export files on disk, so calls can be made
''' in any order except where a method checks closing or export dates.
''' </summary>
Public Class ExportHelper


#Region "Konstanten"

    ''' <summary>
    ''' Names of the pallet master table and its position, batch and serial-number tables, used as
    ''' the stock-side view of a pallet. Several TABLE_ and TBL_ constants below hold the same
    ''' names, so renaming a table means changing every constant that carries it.
    ''' </summary>
    Public Const TABLE_PALETTEN As String = "abaPaletten"
    Public Const TABLE_PALETTEN_POS As String = "abaPalettenPos"
    Public Const TABLE_PALETTEN_POS_CHARGEN As String = "abaPalettenPosChargen"
    Public Const TABLE_PALETTEN_POS_SERIENR As String = "abaPalettenPosSerienNr"
    ''' <summary>
    ''' Protocol table that receives one INSERT per exported line, keyed by Mandant, BelID (the
    ''' export id) and BelPosID (the running line number). DeleteTransporteinheitExportProtokoll
    ''' clears it per export id before a new run.
    ''' </summary>
    Public Const TABLE_PROTOKOLL_NTE_EXPORT As String = "abaPalettenExportProtokoll"
    ''' <summary>
    ''' Transport unit table. The code here reads GeschlossenDatum, ExportiertDatum and
    ''' ZielLagerplatzID from it and updates the two dates;
    ''' GetTransporteinheitLagerDetailsSelectCommand joins it to the target place and storage.
    ''' </summary>
    Public Const TABLE_TRANSPORTEINHEITEN As String = "abaTransporteinheiten"

    ''' <summary>
    ''' Second set of names for the transport unit and protocol tables, with the same values as the
    ''' TABLE_ constants above; both spellings are used in the SQL of this class.
    ''' </summary>
    Public Const TBL_TRANSPORTEINHEITEN As String = "abaTransporteinheiten"
    Public Const TBL_PROTOKOLL_NTE_EXPORT As String = "abaPalettenExportProtokoll"

    ''' <summary>
    ''' Document-side pallet tables that link pallets to purchase (EK) or sales (VK) documents
    ''' through BelID and BelPosID.
    ''' </summary>
    Public Const TABLE_EK_PALETTEN As String = "abaEKPaletten"
    Public Const TABLE_VK_PALETTEN As String = "abaVKPaletten"

    ''' <summary>
    ''' TBL_ variants of the pallet table names; the archive table name is not referenced by the
    ''' code in this class.
    ''' </summary>
    Public Const TBL_PALETTEN As String = "abaPaletten"
    Public Const TBL_PALETTEN_POS As String = "abaPalettenPos"
    Public Const TBL_PALETTEN_POS_CHARGEN As String = "abaPalettenPosChargen"
    Public Const TBL_PALETTEN_POS_SERIENR As String = "abaPalettenPosSerienNr"
    Public Const TBL_PALETTEN_EK As String = "abaEKPaletten"
    Public Const TBL_PALETTEN_VK As String = "abaVKPaletten"
    Public Const TBL_PALETTENARCHIV As String = "abaPalettenArchiv"


    ''' <summary>
    ''' Sales-side pallet tables that replace the $TBL_EKVK_...$ and $TBL_PAL...$ placeholders in
    ''' the SQL whenever the Erfassungsart is not EK.
    ''' </summary>
    Public Const TBL_VKPALETTEN As String = "abaVKPaletten"
    Public Const TBL_VKPALETTEN_POS As String = "abaVKPalettenPos"
    Public Const TBL_VKPALETTEN_POS_CHARGEN As String = "abaVKPalettenPosChargen"
    Public Const TBL_VKPALETTEN_POS_SERIENR As String = "abaVKPalettenPosSerienNr"

    ''' <summary>
    ''' Purchase-side pallet tables that replace the same placeholders when the Erfassungsart is EK.
    ''' </summary>
    Public Const TBL_EKPALETTEN As String = "abaEKPaletten"
    Public Const TBL_EKPALETTEN_POS As String = "abaEKPalettenPos"
    Public Const TBL_EKPALETTEN_POS_CHARGEN As String = "abaEKPalettenPosChargen"
    Public Const TBL_EKPALETTEN_POS_SERIENR As String = "abaEKPalettenPosSerienNr"

    ''' <summary>
    ''' Tracking table names. The stock-view select in
    ''' GetTransporteinheitExportPalettenSelectCommand writes its tracking table names literally
    ''' instead of using these constants.
    ''' </summary>
    Public Const TBL_TRACKING_PALETTEN As String = "abaTrackingPaletten"
    Public Const TBL_TRACKING_PALETTEN_POS As String = "abaTrackingPalettenPos"


    ' Prefix für TANs beim Anlegen von Daten
    Public Const TAN_PRAEFIX_TRANSPORTEINHEIT As String = "abaTransporteinheitNr"
    ''' <summary>
    ''' Prefix passed to GetPalettenTan with count 1 to draw a fresh export id (the BelID of
    ''' protocol rows) whenever a caller does not supply one; the transport unit prefix above serves
    ''' CreateNewTransporteinheit in the same way.
    ''' </summary>
    Public Const TAN_PRAEFIX_EXPORT_PALETTEN As String = "Export_Palettendaten"

    ' eigene Userfelder im Stammdatengrid  

    Public Const USERFIELD_LAGER_EXPORT_MIT_CHARGEN As String = "USER_ExportMitChargen"
    ''' <summary>
    ''' User fields of ELBELORLagerorte, read for the target storage location of a transport unit.
    ''' </summary>
    Public Const USERFIELD_LAGER_EXPORT_DATEI As String = "USER_ExportDateiname"
    ''' <summary>
    ''' Used together with the file-name field: when the storage record holds an address,
    ''' TransporteinheitExport mails the finished file to it after writing; an empty or missing
    ''' field means no mail.
    ''' </summary>
    Public Const USERFIELD_LAGER_EXPORT_EMAIL As String = "USER_ExportEMailEmpfaenger"

    ''' <summary>
    ''' When this storage flag is true, each fixed-width line gets an extra 12-digit quantity in
    ''' thousandths, and the protocol keeps the unrounded quantity instead of the rounded one.
    ''' </summary>
    Public Const USERFIELD_LAGER_EXPORT_MENGE_MIT_NACHKOMMASTELLEN As String = "USER_ExportMengeMitNks"


    ' Statuskürzel
    Public Const KZ_FREIGEGEBEN As String = "  "
    ''' <summary>
    ''' Together with KZ_FREIGEGEBEN (two blanks) these codes are exactly two characters wide, which
    ''' matches the 2-character status field of the fixed-width line. QU is written only by the
    ''' fixed-width export, for rows whose IstFreigegeben is NULL.
    ''' </summary>
    Public Const KZ_GESPERRT As String = "GS"
    Public Const KZ_QUARANTAENE As String = "QU"


    ''' <summary>
    ''' Document header and position tables. A header lookup by BelID picks the EK pair when the
    ''' Erfassungsart is EK and the VK pair in every other case.
    ''' </summary>
    Public Const TBL_EKBEL As String = "KHKEKBelege"
    Public Const TBL_EKBELPOS As String = "KHKEKBelegePositionen"
    Public Const TBL_VKBEL As String = "KHKVKBelege"
    Public Const TBL_VKBELPOS As String = "KHKVKBelegePositionen"


    ''' <summary>
    ''' Property ids read through man.PropertyManager: a contact-person name for lookups, a default
    ''' export file name, an e-mail text holding Absender, Betreff and Nachrichtentext parameters,
    ''' and a parameter string with SMTP settings for this export.
    ''' </summary>
    Public Const MANPROP_EXPORT_ANSPRECHPARTNER As Int32 = 250203706
    Public Const MANPROP_EXPORT_DATEINAME As Int32 = 250203707
    Public Const MANPROP_EXPORT_EMAIL_VERSAND As Int32 = 250203708
    Public Const MANPROP_EXPORT_EMAIL_TEXT As Int32 = 250203709
    Public Const MANPROP_EXPORT_EMAIL_KONFIG As Int32 = 250203710

    ''' <summary>
    ''' User field of ELBELORAnsprechpartner holding an export file name.
    ''' </summary>
    Public Const USERFIELD_ANSPRECHP_EXPORTDATEI As String = "USER_PalettenExportDateiname"

#End Region


#Region "Export von Palettendaten"

    ''' <summary>
    ''' Exports every transport unit reached by the picked pallets of the document's stock-managed
    ''' positions. Unit membership is taken from each pallet's master record (GetPaletteStamm).
    ''' Pallets without a unit are collected but dropped before the export step. Each unit is closed
    ''' if still open and then exported from the document's EK or VK pallet tables. Any collected
    ''' error raises OfficeLineException 25020 with the summary, while warnings alone are copied to
    ''' beleg.Errors.
    ''' </summary>
    Public Shared Sub ExportBelegTransporteinheiten(ByVal man As Mandant, _
                                                    ByVal beleg As Beleg, _
                                                    Optional ByVal cultureInvariant As Boolean = True)

        ' One ApplicationStateInfo is shared by all unit exports in the loop, so a single summary
        ' at the end reports the errors and warnings of every unit together.
        Dim errors As New ApplicationStateInfo

        ' Distinct unit names in the order they are first met; this order decides the order of the
        ' exports and of the files they write.
        Dim transporteinheiten As IList(Of String) = New List(Of String)

        Try

            ' A setting of 0 on the document type switches this export off, and the method returns
            ' without touching pallets or units.
            If Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.BelegartTransporteinheitenExport(man, beleg.Belegart) = 0 Then
                ' für den aktuellen Beleg soll kein Transporteinheitenexport durchgeführt werden
                Exit Sub
            End If


            ' bereitstellen des Palettenmanagers für das Handling der Palettenstrukturen
            Dim palManager As PalettenManager = BasicFunctions.GetPalettenManager(man, beleg)

            ' laden der Palettenstrukturen zu dem Beleg 
            Dim belPaletten As PalettenCollection = Nothing
            ' Loaded once for the whole document and used only to look up the document-side pallet
            ' that matches a Versandeinheit and Belegjahr.
            belPaletten = PalettenDataProvider.GetPaletten(man, beleg, True)

            ' Collection für die Paletten ohne Transporteinheit
            Dim transporteinheitenPaletten As PalettenCollection = New PalettenCollection(man, Nothing, Nothing)


            ' AUSSCHLIESSLICH LAGERFÜHRENDE POSITIONEN BEACHTEN

            Dim positionen As IList(Of BelegPosition) = _
                        beleg.Positionen.Where( _
                           Function(p) p.Positionstyp = 1 AndAlso _
                                     p.HatLagerfuehrung AndAlso _
                                     Not p.Lagerplatz Is Nothing AndAlso _
                                     p.Lagerplatz.Any).ToList


            ' durchlaufen der relevanten Belegpositionen und zusammentragen der
            ' Transporteinheiten, denen die Paletten zugeordnet sind
            For Each pos In positionen

                Dim pick As Boolean = False

                ' Pallets are loaded per position, so only pallets linked to one of the filtered
                ' stock-managed positions take part. A pallet position with both Menge and
                ' MengeBasis at 0 counts as not picked and is skipped.
                Dim posPaletten As PalettenCollection = PalettenDataProvider.GetPaletten(man, pos)

                ' durchlaufen der zur Position gehörenden Paletten
                For Each pal As Palette In posPaletten

                    ' durchlaufen der Palettenpositionen
                    For Each palPos As PalettePosition In pal.Positionen

                        ' es sollen nur die gepickten Versandeinheiten exportiert werden
                        If palPos.Menge = 0 AndAlso palPos.MengeBasis = 0 Then
                            ' die aktuelle Palettenposition wurde nicht gepickt
                            Continue For
                        End If

                        ' laden des Paletten-Stammdatensatzes um dessen Transporteinheiten-Zugehörigkeit feststellen zu können
                        Dim packDaten As Palette = palManager.GetPaletteStamm(palPos.Versandeinheit, palPos.Belegjahr)

                        ' Finds the document's own record of the same pallet. Versandeinheit plus
                        ' Belegjahr identify a pallet throughout this class.
                        Dim belPalette As Palette = CType(belPaletten.Where(Function(b) b.Versandeinheit = palPos.Versandeinheit And b.Belegjahr = palPos.Belegjahr).FirstOrDefault, Palette)

                        ' prüfen Palettenzugehörigkeit
                        Dim nte As String = String.Empty
                        If Not belPalette Is Nothing Then
                            nte = belPalette.Transporteinheit
                        End If

                        ' The decision uses the master record packDaten, not belPalette, so a unit
                        ' recorded only on the document side does not count here.
                        If String.IsNullOrEmpty(packDaten.Transporteinheit) Then
                            ' Palette gehört nicht zu einer Transporteinheit
                            If Not transporteinheitenPaletten.Contains(packDaten.ToString) Then
                                transporteinheitenPaletten.Add(packDaten)
                            End If
                        Else
                            ' Aufnahme der Transporteinheit in die Liste zur Verarbeitung
                            If Not transporteinheiten.Contains(packDaten.Transporteinheit) Then
                                ' The Contains check keeps a unit from being exported twice when
                                ' several pallets or positions belong to it.
                                transporteinheiten.Add(packDaten.Transporteinheit)
                            End If
                        End If

                    Next
                Next

            Next

            ' Pallets without a unit are discarded at this point; only the units gathered in
            ' transporteinheiten are processed further.
            transporteinheitenPaletten.Clear()

            ' durchlaufen der Transporteinheiten, schließen und exportieren
            For Each te In transporteinheiten
                ' TransporteinheitExport refuses an open unit with an exception, which it turns
                ' into an error entry, so an open unit is closed here first.
                If Not LookupTransporteinheitGeschlossen(man, te) Then
                    TransporteinheitSchliessen(man, te)
                End If

                ' Export id 0 makes each unit draw its own id. The empty file name lets the target
                ' storage's USER_ExportDateiname decide, and platzId 0 with an empty lagerkennung
                ' selects the unit export rather than a stock export. mitUrsprungsMenge False
                ' reads the document pallet tables and needs the beleg argument. The Boolean
                ' result is ignored; failures arrive through errors.
                TransporteinheitExport(man, _
                                    te, _
                                    False, _
                                    0, _
                                    "", _
                                    0, _
                                    "", _
                                    cultureInvariant, _
                                    errors, _
                                    beleg)
            Next


            ' Any error from any unit aborts with one exception after all units have been tried.
            ' Files and export dates written for the units that succeeded stay in place.
            If errors.NumberOfErrors > 0 Then
                Throw New OfficeLineException(25020, errors.GetDescriptionSummary())
            End If

            ' Warnings, such as a unit that was already exported, do not stop the caller; they are
            ' only passed on to the document's error list.
            If errors.NumberOfWarnings > 0 Then
                errors.CopyTo(beleg.Errors)
            End If


        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes one fixed-width line per row of GetTransporteinheitExportPalettenSelectCommand for a
    ''' closed unit, or for the stock of a place or storage when platzId or lagerkennung is given.
    ''' Each line also goes into the protocol table. Afterwards the unit's ExportiertDatum is set
    ''' and, when the target storage has an address, the file is mailed. The method returns False,
    ''' without writing anything, when no file name can be found. Any exception is appended to
    ''' errors and also yields False, so callers have to inspect errors. exportBelegId and
    ''' exportDateiname return the id and the final name used.
    ''' </summary>
    Public Shared Function TransporteinheitExport(ByVal man As Mandant, _
                                               ByVal transporteinheit As String, _
                                               ByVal mitUrsprungsMenge As Boolean, _
                                               Optional ByRef exportBelegId As Int32 = 0, _
                                               Optional ByRef exportDateiname As String = "", _
                                               Optional ByVal platzId As Int32 = 0, _
                                               Optional ByVal lagerkennung As String = "", _
                                               Optional ByVal cultureInvariant As Boolean = True, _
                                               Optional ByVal errors As ApplicationStateInfo = Nothing, _
                                               Optional ByVal beleg As Beleg = Nothing) As Boolean
        ' The mode is chosen by precedence: a positive platzId selects place stock even when a
        ' lagerkennung is also passed. For example, platzId 5 with lagerkennung "L1" exports place
        ' 5 only; platzId 0 with "L1" exports the storage L1.
        Dim exportLagerplatzbestand As Boolean = False
        Dim exportLagerbestand As Boolean = False

        Try
            ' Falls eine Liste welche Ergebnisdaten akkumuliert 
            ' übergeben wurde, soll diese befüllt werden
            If errors Is Nothing Then errors = New ApplicationStateInfo

            ' bestimmen ob ein Lagerplatz- oder Lagerbestand exportiert werden soll
            If platzId > 0 Then
                exportLagerplatzbestand = True
            ElseIf Not Info.IsNullOrEmpty(lagerkennung) Then
                exportLagerbestand = True
            End If

            ' An empty unit name is rejected before any lookup, because every later query and the
            ' file-name placeholder depend on it.
            If Info.IsNullOrEmpty(transporteinheit) Then
                Throw New OfficeLineException(25020, _
                                              String.Format("'{0}' ist keine zulässige Transporteinheit.", transporteinheit))
            End If

            ' prüfen ob die Transporteinheit bereits geschlossen ist
            If Not LookupTransporteinheitGeschlossen(man, transporteinheit) Then
                ' This path does not close the unit itself. Callers such as
                ' ExportBelegTransporteinheiten must call TransporteinheitSchliessen first.
                Throw New OfficeLineException(25020, _
                                              String.Format("Transporteinheit '{0}' ist noch nicht geschlossen.", _
                                                            transporteinheit))
            End If

            Dim meldungExportiert As String

            ' prüfen ob Transporteinheit bereits exportiert wurde
            If LookupTransporteinheitExportiert(man, transporteinheit) Then
                ' A repeated export is allowed: it adds only a warning, rewrites the file and sets
                ' ExportiertDatum again.
                meldungExportiert = String.Format("Transporteinheit '{0}' wurde bereits exportiert.", _
                                                  transporteinheit)
                errors.AppendWarning(25020, meldungExportiert)
            End If

            ' ermitteln einer neuen Export-BelegID
            If Not exportBelegId > 0 Then
                ' A caller-supplied positive id is reused, which together with the delete below
                ' lets a re-export replace its earlier protocol rows instead of adding to them.
                exportBelegId = Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(man, TAN_PRAEFIX_EXPORT_PALETTEN, 1)
            End If

            ' löschen der (evtl.) bereits vorher erstellten Exportprotokollzeilen
            DeleteTransporteinheitExportProtokoll(man, exportBelegId)

            ' ermitteln des Zählers
            '   Ermitteln max 'BelPosID' im Exportprotokoll
            '   ist kein Exportbeleg vorhanden wird der Wert 0 zurückgegeben
            Dim exportBelPosId As Int32 = 0
            ' The protocol rows of this id were deleted just before, so the maximum BelPosID found
            ' is normally none, and the lines are numbered 1, 2, 3 and so on by the loop below.
            Dim builder As New Text.StringBuilder
            builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, exportBelegId)
            exportBelPosId = ConversionHelper.ToInt32(man.MainDevice.GenericConnection.Lookup.Max("BelPosID", _
                                                                        "abaPalettenExportProtokoll", _
                                                                        builder.ToString))

            ' Einstellungen des Ziellagers aus den Userfeldern lesen
            Dim userfeldLagerExportDateiname As String
            ' Defaults that apply when the unit has no storage row or a user field is missing: no
            ' mail, batch numbers included, and whole quantities only.
            Dim userfeldLagerExportEMailAdresse As String = ""

            Dim exportMitChargen As Boolean = True
            Dim userfeldLagerExportMengeMitNKS As Boolean = False

            ' Reads the unit's target storage place and its storage record. Only the first row is
            ' used; the LEFT JOINs still return the unit's row when the place or storage is
            ' missing.
            Using deviceSN As IGenericReader = GetTransporteinheitLagerDetailsSelectCommand(man, transporteinheit).ExecuteReader
                If deviceSN.Read Then
                    userfeldLagerExportDateiname = ""

                    ' A missing user field throws, and the exception is swallowed, so reading
                    ' stops at that field. For example, if USER_ExportDateiname is absent,
                    ' exportMitChargen keeps what was read before it, while the e-mail and decimal
                    ' flag keep their defaults.
                    Try
                        exportMitChargen = deviceSN.GetBoolean(USERFIELD_LAGER_EXPORT_MIT_CHARGEN)
                        userfeldLagerExportDateiname = deviceSN.GetString(USERFIELD_LAGER_EXPORT_DATEI)

                        userfeldLagerExportEMailAdresse = deviceSN.GetString(USERFIELD_LAGER_EXPORT_EMAIL)

                        userfeldLagerExportMengeMitNKS = deviceSN.GetBoolean(USERFIELD_LAGER_EXPORT_MENGE_MIT_NACHKOMMASTELLEN)

                        ' Wenn der Exportpfad und Dateiname am Lager eingegeben wurde, muss er hier
                        ' ebenfalls berücksichtigt werden
                        If Info.IsNullOrEmpty(exportDateiname) AndAlso Not Info.IsNullOrEmpty(userfeldLagerExportDateiname) Then
                            ' A file name passed by the caller wins over the storage setting,
                            ' which is used only as a fallback.
                            exportDateiname = userfeldLagerExportDateiname
                        End If
                    Catch ex As Exception
                        ' Userfeld nicht vorhanden
                    End Try
                End If
            End Using


            ' prüfen ob ein Dateiname vorhanden ist
            If Info.IsNullOrEmpty(exportDateiname) Then
                ' Returning False here appends nothing to errors, and it leaves the file, the
                ' protocol and ExportiertDatum untouched. Only the protocol rows of the id deleted
                ' above are already gone.
                Return False
            End If


            ' Platzhalter im Dateinamen durch die tatsächlichen Werte austauschen
            Try
                ' The placeholder $&$ in the configured name becomes the unit number. For example,
                ' out\TE_$&$.txt with unit 4711 becomes out\TE_4711.txt.
                exportDateiname = StringHelper.ReplaceString(exportDateiname, transporteinheit, "$&$")

                If Not beleg Is Nothing Then
                    ' With a document, $Belegart$ becomes the document type's Bezeichnung; without
                    ' one, it becomes "-".
                    exportDateiname = StringHelper.ReplaceString(exportDateiname, beleg.Belegart.Bezeichnung, "$Belegart$")
                Else
                    exportDateiname = StringHelper.ReplaceString(exportDateiname, "-", "$Belegart$")
                End If

                ' prüfen ob der Dateiname dem Windows-Standard entspricht
                ValidateFilename(exportDateiname)

                ' erstellen der Textdatei falls diese noch nicht vorhanden ist
                If Not IO.File.Exists(exportDateiname) Then
                    ' CreateTextFile also creates a missing directory, so FileOpen below finds
                    ' both the path and the file.
                    CreateTextFile(exportDateiname)
                End If

            Catch ex As Exception
                ' Validation and creation errors are wrapped into OfficeLineException 25020, which
                ' the outer catch turns into an error entry and a False result.
                Throw New OfficeLineException(25020, _
                                             String.Format("Fehler bei Dateioperation. {0}", ex.Message))
            End Try


            ' die Datei wird im Share Modus geöffnet
            Dim nDatei As Int32 = FreeFile()
            Try
                ' OpenMode.Output truncates an existing file, so each run replaces the previous
                ' content instead of appending to it. OpenShare.Shared lets other processes open
                ' the file while it is being written.
                FileOpen(nDatei, exportDateiname, OpenMode.Output, OpenAccess.Write, OpenShare.Shared)
            Catch ex As Exception
                Throw New OfficeLineException(25020, _
                                              String.Format("Fehler bei Dateioperation. {0} '{1}'", _
                                                            ex.Message, exportDateiname))
            End Try


            ' This Try exists so that the VB file number is closed when the select, the protocol
            ' insert or a write fails; the rethrow then reaches the outer catch, which returns
            ' False.
            Try
            ' selektieren der Paletten die aufgenommen werden sollen
            Using deviceZeile As IGenericReader = GetTransporteinheitExportPalettenSelectCommand(man, transporteinheit, mitUrsprungsMenge, beleg, lagerkennung, platzId, exportLagerbestand, exportLagerplatzbestand).ExecuteReader
                ' übernehmen der Daten in das Verarbeitungsformat
                Dim textZeile As String = ""

                ' Rows come in the order of the query: by pallet, article and batch for a unit, or
                ' by article, batch and pallet for stock.
                While deviceZeile.Read

                    textZeile = ""

                    ' The counter rises before the line is built, so BelPosID in the protocol
                    ' matches the line's position in the file, starting at 1 after the deletion
                    ' above.
                    exportBelPosId += 1

                    ' BuildExportTransporteinheitenDataText inserts the protocol row before it
                    ' returns the text, and it returns True or throws, so every line printed has a
                    ' protocol row.
                    If BuildExportTransporteinheitenDataText(man, _
                                                             deviceZeile, _
                                                             exportBelegId, _
                                                             exportBelPosId, _
                                                             transporteinheit, _
                                                             exportMitChargen, _
                                                             userfeldLagerExportMengeMitNKS, _
                                                             cultureInvariant, _
                                                             textZeile) Then
                        ' die Zeile in die Exportdatei schreiben
                        PrintLine(nDatei, textZeile)
                    End If

                End While

            End Using
            Catch ex As Exception
                ' The handle is closed before rethrowing; the partly written file stays on disk
                ' with the lines written so far.
                FileClose(nDatei)
                Throw
            End Try

            ' FreeFile hands out positive numbers, so this close runs after a successful loop.
            ' ExportiertDatum is stamped only after the file is complete and closed.
            If nDatei > 0 Then
                FileClose(nDatei)
            End If

            ' Exportdatum an der Transporteinheit speichern
            TransporteinheitSetExportDatum(man, transporteinheit, Date.Now)

            ' The Idea:
            '   Wenn eine E-Mail Adresse am Lager hinterlegt ist soll im Anschluss an das Schreiben der Datei
            '   die gesamte Exportdatei als Anhang an die E-Mail Adresse versendet werden
            If Not Info.IsNullOrEmpty(userfeldLagerExportEMailAdresse) Then
                ' The mail step runs only when the target storage carries an address, and it
                ' attaches the whole export file.
                Dim lagerumbuchungEmailversandIn As String = ""

                Dim absender As String = ""
                Dim betreff As String = ""
                Dim nachrichtentext As String = ""

                ' The e-mail text property is a parameter string; Expression.GetParameter pulls
                ' Absender, Betreff and Nachrichtentext from it and falls back to an empty string
                ' for each one that is missing.
                lagerumbuchungEmailversandIn = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_EMAIL_TEXT, ""))

                If Info.IsNullOrEmpty(absender) Then absender = Expression.GetParameter(lagerumbuchungEmailversandIn, "Absender", "")
                If Info.IsNullOrEmpty(betreff) Then betreff = Expression.GetParameter(lagerumbuchungEmailversandIn, "Betreff", "")
                If Info.IsNullOrEmpty(nachrichtentext) Then nachrichtentext = Expression.GetParameter(lagerumbuchungEmailversandIn, "Nachrichtentext", "")

                Dim isOK As Boolean = False
                ' errors is passed as Nothing, so a mail failure throws OfficeLineException. The
                ' outer catch then returns False even though the file, the protocol rows and
                ' ExportiertDatum are already written. A missing mail configuration makes
                ' SendSmtpMail return False silently, and that result is not checked.
                SendSmtpMail(man, userfeldLagerExportEMailAdresse, _
                             absender, betreff, nachrichtentext, _
                             exportDateiname, ",", Nothing)
            End If


            ' OK
            Return True


        Catch ex As Exception
            ' Every exception, including the validation ones thrown above, ends here as an entry
            ' in errors; nothing propagates to the caller.
            errors.AppendException(ex)
            Return False
        End Try

    End Function

#End Region

#Region "Export von Belegpaletten"

    ''' <summary>
    ''' Export der Paletten eines Beleges
    ''' </summary>
    ''' <param name="beleg"></param>
    ''' <remarks></remarks>
    Public Shared Sub ExportBelegPaletten(ByVal man As Mandant, _
                                     ByVal beleg As Beleg)

        ' Exports all pallets of the document through ExportBelegPaletten2, with a new export id,
        ' a file name resolved from contact or property settings, and a newly created unit. The
        ' False results (export switched off for the type, no file name) pass silently. Warnings
        ' are copied to the document, and exceptions are appended to beleg.Errors and rethrown.
        Try
            Dim errors As New ApplicationStateInfo
            Dim ret As Boolean = True

            Try
                ' The skipped optional arguments keep their defaults: export id 0, empty file name
                ' and empty unit. This makes ExportBelegPaletten2 resolve the file and create a
                ' fresh unit.
                ExportBelegPaletten2(man, _
                                     beleg.Handle, _
                                     beleg.Erfassungsart, _
                                     , , , , , True, errors)

                ' Collected warnings are copied only when the call returns normally; on an
                ' exception the outer handler records the exception instead.
                errors.CopyTo(beleg.Errors)
            Catch ex As Exception
                Throw
            End Try

        Catch ex As Exception
            ' The exception lands in the document's error list and still reaches the caller.
            beleg.Errors.AppendException(ex)
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Writes a semicolon-separated file with a header line and one line per row of
    ''' GetExportPalettenSelectCommand for the document BelID. Each line gets a protocol row. The
    ''' unit is closed if needed and its ExportiertDatum set, the unit is written onto the
    ''' document's master pallets when none of them carries one, and the file is mailed to the
    ''' recipient's contact addresses. It returns False when the document type disables the export
    ''' or no file name is found. Other failures propagate as exceptions; errors receives only the
    ''' already-exported warning.
    ''' </summary>
    Public Shared Function ExportBelegPaletten2(ByVal man As Mandant, _
                                    ByVal belId As Int32, _
                                    ByVal erfassungsart As Erfassungsart, _
                                    Optional ByRef exportBelegId As Int32 = 0, _
                                    Optional ByRef exportDateiname As String = "", _
                                    Optional ByVal transporteinheit As String = "", _
                                    Optional ByVal transporteinheitKennzeichen As String = "", _
                                    Optional ByVal transporteinheitFahrer As String = "", _
                                    Optional ByVal cultureInvariant As Boolean = True, _
                                    Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean

        Try
            ' Falls eine Liste welche Ergebnisdaten akkumuliert 
            ' übergeben wurde, soll diese befüllt werden
            If errors Is Nothing Then errors = New ApplicationStateInfo

            ' über die Einstellung an der Belegart wird gesteuert, ob der Palettenexport durchgeführt werden soll
            Dim belegartExport As Boolean = True

            Dim builder As New Text.StringBuilder

            Dim belegKennzeichen As String

            ' bestimmen der Belegart
            ' Es wird nach dem Belegkennzeichen und der Erfassungsart unterschieden
            builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, belId)

            ' The type is found from the Belegkennzeichen of the header record. The lookup falls
            ' back to an empty string when no header with this BelID exists.
            If erfassungsart = Erfassungsart.EK Then
                belegKennzeichen = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", TBL_EKBEL, builder.ToString, ""))
            Else
                belegKennzeichen = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("Belegkennzeichen", TBL_VKBEL, builder.ToString, ""))
            End If

            Dim belegartenListe As New Belegarten
            ' The Belegart is resolved from the Erfassungsart together with the Kennzeichen,
            ' because the same Kennzeichen can belong to a purchase or a sales type.
            Dim theBelegart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart = belegartenListe.Belegart(man, erfassungsart, belegKennzeichen)

            ' Setting 0 on the resolved type means no export, and False is returned before any
            ' unit, file or protocol row is touched.
            If Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.BelegartPalettenExport(man, theBelegart) = 0 Then
                ' für diese Belegart hat kein Palettenexport zu erfolgen
                Return False
            End If


            ' File name resolution order: the caller's name first, then
            ' USER_PalettenExportDateiname of matching contact persons, then the default from
            ' MANPROP_EXPORT_DATEINAME. Only the first of these that is not empty is used.
            If Info.IsNullOrEmpty(exportDateiname) Then

                Try
                    builder = New Text.StringBuilder
                    builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, belId)

                    Dim ansprechparter As String

                    If erfassungsart = Erfassungsart.EK Then
                        ' The recipient account A0Empfaenger is the Kto that
                        ' AnsprechpartnerGetDateiname matches against the Kontokorrent table.
                        ansprechparter = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_EKBEL, builder.ToString, ""))
                    Else
                        ansprechparter = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_VKBEL, builder.ToString, ""))
                    End If

                    ' The property value is used as the contact-person name in the lookup. When
                    ' several contact records match, their file names are joined with ",".
                    Dim ansprechPartnerExportDateiPfad As String = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_ANSPRECHPARTNER, ""))
                    exportDateiname = AnsprechpartnerGetDateiname(man, _
                                                                  ansprechparter, _
                                                                  ansprechPartnerExportDateiPfad, _
                                                                  ",")


                    ' Grundeinstellung (ExportDatei-Pfad) abfragen
                    If Info.IsNullOrEmpty(exportDateiname) Then
                        ' The client-wide default is used when the contact person yields no file
                        ' name.
                        exportDateiname = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_DATEINAME, ""))
                    End If

                    ' Without any file name the export ends with False before a transport unit is
                    ' created or closed.
                    If Info.IsNullOrEmpty(exportDateiname) Then
                        Return False
                    End If

                Catch ex As Exception
                    Throw
                End Try

            End If


            ' prüfen ob bereits ein Transporteinheitenname vorgegeben wurde.
            ' sofern kein Name vorgegeben wurde, wird ein TAN erzeugt
            If Info.IsNullOrEmpty(transporteinheit) Then
                ' A generated unit gets target place 0. Its number comes from
                ' CreateNewTransporteinheit, which throws if the unit cannot be created.
                transporteinheit = CreateNewTransporteinheit(man, 0)
            End If

            If Info.IsNullOrEmpty(transporteinheit) Then
                Throw New OfficeLineException(25020, _
                                              String.Format("'{0}' ist keine zulässige Transporteinheit.", transporteinheit))
            End If

            ' prüfen ob die Transporteinheit bereits geschlossen ist und diese ggf. schließen
            If Not LookupTransporteinheitGeschlossen(man, transporteinheit) Then
                ' Unlike TransporteinheitExport, this path closes the unit itself, so callers do
                ' not need to close it first.
                TransporteinheitSchliessen(man, transporteinheit)
            End If

            Dim meldungExportiert As String


            ' prüfen ob die Transporteinheit bereits exportiert wurde
            If LookupTransporteinheitExportiert(man, transporteinheit) Then
                ' Re-exporting an exported unit is allowed; it only adds this warning to errors.
                meldungExportiert = String.Format("Transporteinheit '{0}' wurde bereits exportiert.", _
                                                  transporteinheit)
                errors.AppendWarning(25020, meldungExportiert)
            End If

            ' ExportDateiErsetzePlatzhalter fills $&$, $BelID$, $Belegnummer$, $Belegdatum$ and
            ' $A0Empfaenger$. Validation runs afterwards because the inserted values may bring
            ' characters that a file name cannot hold.
            Try
                ' Platzhalter im Dateinamen ersetzen
                exportDateiname = ExportDateiErsetzePlatzhalter(man, exportDateiname, belId, erfassungsart, transporteinheit)

                ' der Dateiname hat sich durch die Platzhalter verändert
                ValidateFilename(exportDateiname)

                ' CreateTextFile creates missing directories before the empty file.
                If Not IO.File.Exists(exportDateiname) Then
                    CreateTextFile(exportDateiname)
                End If
            Catch ex As Exception
                Throw New OfficeLineException(25020, _
                                              String.Format("Fehler bei Dateioperation. {0}", ex.Message))
            End Try



            ' die Datei wird im Share Modus geöffnet
            Dim nDatei As Int32 = FreeFile()
            Try
                ' Output mode truncates an existing file, so the header and lines below replace
                ' older content.
                FileOpen(nDatei, exportDateiname, OpenMode.Output, OpenAccess.Write, OpenShare.Shared)
            Catch ex As Exception
                Throw New OfficeLineException(25020, _
                                              String.Format("Fehler bei Dateioperation. {0} '{1}'", _
                                                            ex.Message, exportDateiname))
            End Try


            ' The export id and the protocol cleanup happen after the file is open and inside this
            ' Try, so a database failure here still closes the file handle before rethrowing.
            Try
            ' ermitteln einer neuen Export-BelegID
            If Not exportBelegId > 0 Then
                exportBelegId = Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(man, TAN_PRAEFIX_EXPORT_PALETTEN, 1)
            End If

            ' löschen der (evtl.) bereits vorher erstellten Exportprotokollzeilen
            DeleteTransporteinheitExportProtokoll(man, exportBelegId)

            ' ermitteln des Zählers
            '   Ermitteln max 'BelPosID' im Exportprotokoll
            '   ist kein Exportbeleg vorhanden wird der Wert 0 zurückgegeben
            Dim exportBelPosId As Int32 = 0
            builder = New Text.StringBuilder
            builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", man.Id, exportBelegId)
            ' After the deletion of this id's rows, the maximum is normally none, and line
            ' numbering starts at 1.
            exportBelPosId = ConversionHelper.ToInt32(man.MainDevice.GenericConnection.Lookup.Max("BelPosID", _
                                                                        "abaPalettenExportProtokoll", _
                                                                        builder.ToString))

            ' Spaltenüberschriften
            Dim heading As String = ""

            ' The 22 header columns match the field order of BuildExportPalettenDataText one by
            ' one; the last column, FaBelID, receives ProdAuftragNr. A new column has to be added
            ' in both places.
            heading = "BelID;Vorgang;Belegnummer;A0Empfaenger;Belegdatum;Belegart;Referenzzeichen;"
            heading &= "Referenznummer;BelPosID;Artikelnummer;AusraegungID;Bezeichnung;"
            heading &= "Versandeinheit;Belegjahr;Herstellungsdatum;Menge;Charge;"
            heading &= "Erstellungsdatum;Verfallsdatum;Freigabestatus;Transporteinheit;FaBelID"

            PrintLine(nDatei, heading)

            ' selektieren der Paletten die aufgenommen werden sollen
            Using deviceZeile As IGenericReader = GetExportPalettenSelectCommand(man, belId, erfassungsart).ExecuteReader
                ' übernehmen der Daten in das Verarbeitungsformat
                Dim textZeile As String = ""

                ' Rows come ordered by document position index, pallet, article and batch, which
                ' gives the line order of the file.
                While deviceZeile.Read

                    textZeile = ""

                    ' The counter is raised before each line, so the BelPosID written in the line
                    ' and in the protocol runs 1, 2, 3 and so on in file order.
                    exportBelPosId += 1

                    ' BuildExportPalettenDataText writes the protocol row before it returns the
                    ' line, and it returns True or throws, so each printed line has its protocol
                    ' row.
                    If BuildExportPalettenDataText(man, _
                                                   deviceZeile, _
                                                   erfassungsart, _
                                                   exportBelegId, _
                                                   exportBelPosId, _
                                                   transporteinheit, _
                                                   cultureInvariant, _
                                                   textZeile) Then
                        ' die Zeile in die Exportdatei schreiben
                        PrintLine(nDatei, textZeile)
                    End If

                End While

            End Using
            Catch ex As Exception
                FileClose(nDatei)
                Throw
            End Try

            ' FreeFile numbers are positive, so the file is always closed here after a successful
            ' loop, before ExportiertDatum is set.
            If nDatei > 0 Then
                FileClose(nDatei)
            End If

            ' Exportdatum an der Transporteinheit speichern
            TransporteinheitSetExportDatum(man, transporteinheit, Date.Now)


            ' jetzt noch die Paletten des Beleges auf die Transporteinheit aktualisieren
            Dim Transporteinheiten As String = String.Empty

            ' Reads the units already present on the master pallets of this document. The joined
            ' string is only tested for emptiness below.
            Dim SQL As String = "SELECT DISTINCT abaPaletten.Transporteinheit"
            SQL &= " FROM abaPaletten WITH(ReadUncommitted)"
            SQL &= " INNER JOIN $TBL_EKVK_PALETTEN$ WITH(ReadUncommitted)"
            SQL &= " On abaPaletten.Mandant = $TBL_EKVK_PALETTEN$.Mandant "
            SQL &= " And abaPaletten.Versandeinheit = $TBL_EKVK_PALETTEN$.Versandeinheit "
            SQL &= " And abaPaletten.BelegJahr = $TBL_EKVK_PALETTEN$.BelegJahr "
            SQL &= " WHERE (abaPaletten.Mandant = " & man.Id & ")"
            SQL &= " And (abaPaletten.Transporteinheit Is Not NULL)"
            SQL &= " And ($TBL_EKVK_PALETTEN$.BelID = " & CStr(belId) & ")"

            If erfassungsart = Erfassungsart.EK Then
                ' The placeholder table becomes the EK or VK pallet table, matching the
                ' Erfassungsart used for the rest of the export.
                SQL = StringHelper.ReplaceString(SQL, TBL_EKPALETTEN, "$TBL_EKVK_PALETTEN$")
            Else
                SQL = StringHelper.ReplaceString(SQL, TBL_VKPALETTEN, "$TBL_EKVK_PALETTEN$")
            End If

            ' Auslesen ob auf den Paletten die Transporteinheit fehlt und ggf. nachholen
            Using dataReader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(SQL)
                While dataReader.Read

                    ' Empty unit names are skipped so that a blank value does not count as an
                    ' existing assignment.
                    If Not String.IsNullOrEmpty(dataReader.GetString("Transporteinheit")) Then
                        If Transporteinheiten.Length > 0 Then
                            Transporteinheiten &= "; "
                        End If

                        Transporteinheiten &= dataReader.GetString("Transporteinheit")
                    End If
                End While
            End Using

            ' The unit is written onto all master pallets of the document only when none of them
            ' has a unit yet. If even one pallet carries a unit, no pallet is updated.
            If String.IsNullOrEmpty(Transporteinheiten) Then
                SQL = "UPDATE abaPaletten"
                SQL &= " Set Transporteinheit = " & SqlStrings.ToSqlString(transporteinheit)
                SQL &= " FROM abaPaletten"
                SQL &= " INNER JOIN $TBL_EKVK_PALETTEN$"
                SQL &= " On abaPaletten.Mandant = $TBL_EKVK_PALETTEN$.Mandant "
                SQL &= " And abaPaletten.Versandeinheit = $TBL_EKVK_PALETTEN$.Versandeinheit "
                SQL &= " And abaPaletten.BelegJahr = $TBL_EKVK_PALETTEN$.BelegJahr "
                SQL &= " WHERE (abaPaletten.Mandant = " & man.Id & ")"
                SQL &= " And ($TBL_EKVK_PALETTEN$.BelID = " & CStr(belId) & ")"

                If erfassungsart = Erfassungsart.EK Then
                    SQL = StringHelper.ReplaceString(SQL, TBL_EKPALETTEN, "$TBL_EKVK_PALETTEN$")
                Else
                    SQL = StringHelper.ReplaceString(SQL, TBL_VKPALETTEN, "$TBL_EKVK_PALETTEN$")
                End If

                ' This update and the other database writes of the method are separate statements,
                ' so an exception after a write leaves the earlier writes in place.
                man.MainDevice.GenericConnection.ExecuteNonQuery(SQL, True)
            End If

            ' die E-Mail Adresse(n) werden dem Ansprechpartner-Stammsatz des Empfängers entnommen
            Dim isOK As Boolean = True

            Dim exportEmailText As String = ""
            Dim exportEmpfaengerEmail As String = ""
            Dim absender As String = ""
            Dim betreff As String = ""
            Dim nachrichtentext As String = ""
            Dim a0empfaenger As String = ""
            Dim ansprechPartner As String = ""


            ' ermitteln des Empfängers
            builder = New Text.StringBuilder
            builder.AppendFormat("(Mandant = {0}) And (BelID = {1})", man.Id, belId)

            If erfassungsart = Erfassungsart.EK Then
                ' The recipient account is needed again to find the contact persons whose e-mail
                ' addresses receive the file.
                a0empfaenger = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_EKBEL, builder.ToString, ""))
            Else
                a0empfaenger = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_VKBEL, builder.ToString, ""))
            End If

            ' The same property as in the file-name lookup supplies the contact-person name.
            ansprechPartner = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_ANSPRECHPARTNER, ""))

            exportEmailText = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_EMAIL_TEXT, ""))
            ' Distinct addresses of all matching contact records come back joined with ",". An
            ' empty result means no mail is sent.
            exportEmpfaengerEmail = AnsprechpartnerGetEmailAdr(man, a0empfaenger, ansprechPartner, ",")

            ' Absender, Betreff und Text für die E-Mail aus der Einstellung ermitteln
            If Info.IsNullOrEmpty(absender) Then absender = Expression.GetParameter(exportEmailText, "Absender", "")
            If Info.IsNullOrEmpty(betreff) Then betreff = Expression.GetParameter(exportEmailText, "Betreff", "")
            If Info.IsNullOrEmpty(nachrichtentext) Then nachrichtentext = Expression.GetParameter(exportEmailText, "Nachrichtentext", "")


            ' Ist nun eine oder mehrere E-Mail Adressen ermittelt worden, wird versendet
            If Not Info.IsNullOrEmpty(exportEmpfaengerEmail) Then
                Dim gesendet As Boolean = False
                ' errors is Nothing here, so a send failure throws out of this method after the
                ' file, the protocol, the export date and the pallet update are already written. A
                ' missing mail configuration returns False silently, and that result is ignored.
                SendSmtpMail(man, exportEmpfaengerEmail, _
                             absender, betreff, nachrichtentext, _
                             exportDateiname, ",", Nothing)
            End If

            ' OK
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "TE chaotisch"

    ''' <summary>
    ''' For the document's picked stock-managed positions, groups the master pallets by the source
    ''' place of each pallet reference and splits them into pallets with a unit and pallets without
    ''' one. A pallet is moved when the storage of its source place differs from the storage of its
    ''' current unit's target place. The move puts it on a unit created for the source storage's
    ''' base place, one unit per base place. The new unit is set on the in-memory master pallet and
    ''' on the matching document pallet; no UPDATE for this reassignment is issued here.
    ''' </summary>
    Public Shared Sub PrepareBelegForTransporteinheitExport(ByVal man As Mandant, ByVal beleg As Beleg)

        ' Dictionary zum Merken der neu angelegten Transporteinheiten mit der zugehörigen Lagerplatz ID
        Dim nteDictionary As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        ' Any exception is rethrown unchanged; units already created by CreateNewTransporteinheit
        ' stay in the database.
        Try

            ' The same document-type switch as the export decides whether the preparation runs at
            ' all.
            If Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.BelegartTransporteinheitenExport(man, beleg.Belegart) = 0 Then
                ' für den aktuellen Beleg soll kein Transporteinheitenexport durchgeführt werden
                Exit Sub
            End If

            ' bereitstellen des Palettenmanagers für das Handling der Palettenstrukturen
            Dim palManager As PalettenManager = BasicFunctions.GetPalettenManager(man, beleg)

            ' laden der Palettenstrukturen zu dem Beleg 
            Dim belPaletten As PalettenCollection = Nothing
            ' The document-side pallets are loaded once, so that a reassigned unit can also be set
            ' on the pallet record belonging to the document.
            belPaletten = PalettenDataProvider.GetPaletten(man, beleg, True)

            ' Paletten ohne und mit Transporteinheit, jeweils je Lagerplatz
            Dim collectionPaletten As IDictionary(Of Int32, PalettenCollection) = New Dictionary(Of Int32, PalettenCollection)
            ' Both dictionaries are keyed by the source place id from the pallet reference, so the
            ' same pallet can appear under two places when two of its references point to
            ' different places.
            Dim collectionNteZugeordnet As IDictionary(Of Int32, PalettenCollection) = New Dictionary(Of Int32, PalettenCollection)


            ' AUSSCHLIESSLICH LAGERFÜHRENDE POSITIONEN BEACHTEN
            Dim positionen As IList(Of BelegPosition)

            ' Only article positions (Positionstyp 1) with stock management and at least one place
            ' assignment are considered, the same filter the export uses.
            positionen = beleg.Positionen.Where( _
                         Function(p) p.Positionstyp = 1 AndAlso _
                                   p.HatLagerfuehrung AndAlso _
                                   Not p.Lagerplatz Is Nothing AndAlso _
                                   p.Lagerplatz.Any).ToList


            ' durchlaufen der relevanten Belegpositionen und zusammentragen der
            ' Paletten je Lagerplatz
            For Each pos In positionen

                ' ermitteln der zu der Position gehörenden Palettenreferenzen
                Dim posReferencePaletten As PalettePosReferenceCollection = PalPosReferenceDataProvider.GetPalPosReferencen(man, pos)

                ' Pallet references give the place id per pallet, which the plain pallet
                ' collection used by the export does not provide.
                For Each palRef As PalettePosReference In posReferencePaletten

                    ' A reference whose booked quantity and base quantity are both 0 counts as not
                    ' picked and is skipped.
                    If palRef.ToLagerPos.Menge = 0 AndAlso palRef.ToLagerPos.MengeBasis = 0 Then
                        ' die aktuelle Palettenreferenz wurde nicht gepickt
                        Continue For
                    End If

                    ' laden des Paletten-Stammdatensatzes um dessen Transporteinheiten-Zugehörigkeit feststellen zu können
                    Dim packDaten As Palette = palManager.GetPaletteStamm(palRef.Versandeinheit, palRef.BelegJahr)

                    ' Looked up so that a later reassignment can also be set on the document's
                    ' copy of the pallet.
                    Dim belPalette As Palette = CType(belPaletten.Where(Function(b) b.Versandeinheit = palRef.Versandeinheit And b.Belegjahr = palRef.BelegJahr).FirstOrDefault, Palette)

                    ' prüfen Palettenzugehörigkeit
                    Dim nte As String = String.Empty
                    If Not belPalette Is Nothing Then
                        nte = belPalette.Transporteinheit
                    End If

                    ' in dieser Datenbank wird die Transporteinheit bei Belegen der Belegart 'EPS' zurückgesetzt
                    If man.MainDevice.SourceConfiguration.DatabaseName.Contains("MKV") Then
                        ' In a database whose name contains MKV, a pallet with a unit on a
                        ' document of type EPS loses its unit. This is done both in memory and in
                        ' the table, so the pallet is handled below as a pallet without a unit.
                        If Not String.IsNullOrEmpty(packDaten.Transporteinheit) And (Not beleg Is Nothing AndAlso beleg.Belegart.Kennzeichen = "EPS") Then
                            packDaten.Transporteinheit = String.Empty
                            ' Versandeinheit is quoted with ToSqlString, while Mandant and
                            ' Belegjahr are inserted as plain numbers.
                            man.MainDevice.GenericConnection.ExecuteNonQuery(String.Format("UPDATE abaPaletten SET Transporteinheit = NULL WHERE Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2}", _
                                                                                           man.Id, SqlStrings.ToSqlString(packDaten.Versandeinheit), packDaten.Belegjahr))
                        End If
                    End If

                    ' Membership is judged from the master record, as in the export method.
                    If String.IsNullOrEmpty(packDaten.Transporteinheit) Then
                        ' Palette gehört nicht zu einer Transporteinheit

                        If Not collectionPaletten.ContainsKey(palRef.PlatzId) Then
                            ' The collection for a place is created on first use, so only places
                            ' that actually hold picked pallets appear.
                            collectionPaletten.Add(palRef.PlatzId, New PalettenCollection(man, Nothing, Nothing))
                        End If

                        ' The Contains check on the pallet's string form keeps one entry per
                        ' pallet and place, even when several references point to the same pallet.
                        If Not collectionPaletten(palRef.PlatzId).Contains(packDaten.ToString) Then
                            collectionPaletten(palRef.PlatzId).Add(packDaten)
                        End If

                    Else
                        ' Palette gehört zu einer Transporteinheit

                        If Not collectionNteZugeordnet.ContainsKey(palRef.PlatzId) Then
                            collectionNteZugeordnet.Add(palRef.PlatzId, New PalettenCollection(man, Nothing, Nothing))
                        End If

                        If Not collectionNteZugeordnet(palRef.PlatzId).Contains(packDaten.ToString) Then
                            collectionNteZugeordnet(palRef.PlatzId).Add(packDaten)
                        End If

                    End If

                Next

            Next

            ' Paletten mit Transporteinheit: bei abweichendem Ziellager eine passende Transporteinheit zuordnen
            If collectionNteZugeordnet.Any Then

                ' Each place is resolved to its storage code and to that storage's base place; the
                ' base place is used as the target of any unit created for it.
                For Each platzPaletten As KeyValuePair(Of Int32, PalettenCollection) In collectionNteZugeordnet

                    ' The storage code of the source place is what gets compared with the storage
                    ' of the unit's target place.
                    Dim platzKennung As String = LagerIntegration.Lagerplatz2Lagerkennung(man, platzPaletten.Key)
                    Dim basisLagerplatzId As Integer = LagerIntegration.GetBasisLagerplatzID(man, platzKennung)

                    For Each te As Palette In platzPaletten.Value

                        ' Ziellager der aktuell zugeordneten Transporteinheit ermitteln
                        Dim teTransporteinheit As String = te.Transporteinheit
                        ' A unit without a ZielLagerplatzID, or one not found, yields 0 from the
                        ' lookup.
                        Dim zielLagerplatzId As Integer = LookupTransporteinheitZielLagerplatzId(man, teTransporteinheit)
                        Dim zielKennung As String = LagerIntegration.Lagerplatz2Lagerkennung(man, zielLagerplatzId)

                        ' String.Equals compares ordinally and case-sensitively; equal storage
                        ' codes leave the pallet on its current unit.
                        If Not String.Equals(platzKennung, zielKennung) Then
                            Dim neueTransporteinheit As String = String.Empty

                            ' je Basis-Lagerplatz wird nur eine neue Transporteinheit angelegt
                            If Not nteDictionary.Where(Function(kvp) kvp.Value = basisLagerplatzId).Any Then
                                ' Created with the base place as target, so a later export reads
                                ' that storage's file, e-mail and batch settings.
                                neueTransporteinheit = CreateNewTransporteinheit(man, basisLagerplatzId)
                                nteDictionary.Add(neueTransporteinheit, basisLagerplatzId)
                            Else
                                ' Reuses the unit already created for this base place in this
                                ' call.
                                neueTransporteinheit = nteDictionary.Where(Function(kvp) kvp.Value = basisLagerplatzId).First.Key
                            End If

                            ' Nothing changes when creation yielded an empty name or the pallet
                            ' already has this unit.
                            If Not String.IsNullOrEmpty(neueTransporteinheit) AndAlso Not String.Equals(te.Transporteinheit, neueTransporteinheit) Then
                                te.Transporteinheit = neueTransporteinheit

                                ' The document-side copy is updated as well, when one exists, so
                                ' both views name the same unit.
                                Dim belPalette As Palette = CType(belPaletten.Where(Function(b) b.Versandeinheit = te.Versandeinheit And b.Belegjahr = te.Belegjahr).FirstOrDefault, Palette)
                                If Not belPalette Is Nothing Then
                                    belPalette.Transporteinheit = neueTransporteinheit
                                End If
                            End If
                        End If

                    Next

                Next

            End If

            ' Paletten ohne Transporteinheit: bei abweichendem Ziellager eine passende Transporteinheit zuordnen
            If collectionPaletten.Any Then

                ' Same rule for pallets without a unit. Their empty unit name normally finds no
                ' unit row, so the target place is 0 and the comparison uses the storage code
                ' returned for place 0.
                For Each platzPaletten As KeyValuePair(Of Int32, PalettenCollection) In collectionPaletten

                    Dim platzKennung As String = LagerIntegration.Lagerplatz2Lagerkennung(man, platzPaletten.Key)
                    Dim basisLagerplatzId As Integer = LagerIntegration.GetBasisLagerplatzID(man, platzKennung)

                    For Each te As Palette In platzPaletten.Value

                        Dim teTransporteinheit As String = te.Transporteinheit
                        ' With an empty unit name this lookup runs against the unit table with an
                        ' empty key.
                        Dim zielLagerplatzId As Integer = LookupTransporteinheitZielLagerplatzId(man, teTransporteinheit)
                        Dim zielKennung As String = LagerIntegration.Lagerplatz2Lagerkennung(man, zielLagerplatzId)

                        ' Whenever the codes differ, the pallet receives the unit of its base
                        ' place, created or reused as above.
                        If Not String.Equals(platzKennung, zielKennung) Then
                            Dim neueTransporteinheit As String = String.Empty

                            If Not nteDictionary.Where(Function(kvp) kvp.Value = basisLagerplatzId).Any Then
                                neueTransporteinheit = CreateNewTransporteinheit(man, basisLagerplatzId)
                                nteDictionary.Add(neueTransporteinheit, basisLagerplatzId)
                            Else
                                neueTransporteinheit = nteDictionary.Where(Function(kvp) kvp.Value = basisLagerplatzId).First.Key
                            End If

                            If Not String.IsNullOrEmpty(neueTransporteinheit) AndAlso Not String.Equals(te.Transporteinheit, neueTransporteinheit) Then
                                te.Transporteinheit = neueTransporteinheit

                                Dim belPalette As Palette = CType(belPaletten.Where(Function(b) b.Versandeinheit = te.Versandeinheit And b.Belegjahr = te.Belegjahr).FirstOrDefault, Palette)
                                If Not belPalette Is Nothing Then
                                    belPalette.Transporteinheit = neueTransporteinheit
                                End If
                            End If
                        End If

                    Next

                Next

            End If

            ' Clearing only empties the local dictionaries; the pallet objects changed above keep
            ' their new units.
            collectionPaletten.Clear()
            collectionNteZugeordnet.Clear()

        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Schließt die Transporteinheit, indem das Schließdatum gesetzt wird
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="nte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TransporteinheitSchliessen(ByVal man As Mandant, ByVal nte As String) As Boolean

        ' Closes a unit by setting GeschlossenDatum to now. An empty name returns False without
        ' any work. An unknown name creates a new unit with target 0, and that new unit is closed
        ' instead; the caller still holds the name it passed. Closing a unit that is already
        ' closed throws OfficeLineException 25020 with the earlier date.
        Try
            If Info.IsNullOrEmpty(nte) Then
                Exit Function
            End If

            ' prüfen ob die Transporteinheit bereits angelegt wurde und
            ' diese gegebenenfalls anlegen
            If Not BasicFunctions.TransporteinheitExist(man, nte) Then
                ' nte is ByVal, so the generated name is used only inside this method and is not
                ' returned to the caller.
                nte = CreateNewTransporteinheit(man, 0)
            End If


            ' prüfen ob die Transporteinheit bereits geschlossen wurde
            Dim builder As New Text.StringBuilder
            builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                                 man.Id, SqlStrings.ToSqlString(nte))

            ' The lookup returns Date.MinValue when it finds no value; IsValidDate then decides
            ' whether a real closing date exists.
            Dim geschlossenDatum As Date = ConversionHelper.ToDateTime(man.MainDevice.GenericConnection.Lookup.GetDateTime("GeschlossenDatum", TBL_TRANSPORTEINHEITEN, builder.ToString, Date.MinValue))

            ' Callers check LookupTransporteinheitGeschlossen first because of this exception;
            ' calling this method directly on a closed unit fails.
            If DateTimeHelper.IsValidDate(geschlossenDatum) Then
                ' Fehler, da die Transporteinheit bereits geschlossen wurde
                Throw New OfficeLineException(25020, _
                                              String.Format("Achtung! Transporteinheit '{0}' wurde bereits am {1} geschlossen. ", _
                                                             nte, geschlossenDatum))
            End If


            ' die eigentliche Verbuchung
            Dim sqlCmdStr As String
            builder = New Text.StringBuilder
            builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                                 man.Id, SqlStrings.ToSqlString(nte))

            ' The current time is converted into a SQL literal by DateToAdo and written without a
            ' parameter; the WHERE clause quotes the unit name with ToSqlString.
            sqlCmdStr = "UPDATE " & TBL_TRANSPORTEINHEITEN & " SET GeschlossenDatum = " & DateTimeHelper.DateToAdo(Date.Now, True)
            sqlCmdStr &= " WHERE " & builder.ToString
            man.MainDevice.GenericConnection.ExecuteNonQuery(sqlCmdStr, True)


            Return True

        Catch ex As Exception
            Throw

        End Try

    End Function

#End Region

#Region "Export von Palettendaten Hilfsfunktionen"


    ' MakeString
    ' Auffüllen des Datenbankfeldes, damit die Struktur der Textexportdatei
    ' stimmig ist
    Private Shared Function MakeString(ByVal sText As String, ByVal sFillChar As String, ByVal lLength As Int32, ByVal bFillupLeft As Boolean) As String

        ' --------------------------------------------------------------------
        ' MakeString
        ' 
        ' Ist der Text zu kurz, wird das Feld mit Füllzeichen aufgefüllt
        ' --------------------------------------------------------------------

        Dim ndx As Int32
        ' Pads or cuts a value to a fixed width for the fixed-width export lines.
        Dim nLen As Int32

        ' Examples: ("123", "0", 9, True) gives "000000123"; ("ABCDEFGHIJ", " ", 8, True) gives
        ' "ABCDEFGH", because Left cuts from the right end even when padding left; a Nothing text
        ' gives lLength fill characters.
        MakeString = sText

        ' A longer fill string is cut to its first character, e.g. "ab" pads with "a". An empty
        ' fill string adds nothing, so the result can be shorter than lLength.
        If Len(sFillChar) > 1 Then sFillChar = Left(sFillChar, 1)

        ' Cutting comes first, so the padding count below is never negative.
        MakeString = Left(MakeString, lLength)
        ' nLen is 0 when the text was already as long as lLength or longer, and then the loop does
        ' not run.
        nLen = lLength - Len(MakeString)
        For ndx = 1 To nLen
            If bFillupLeft Then
                MakeString = sFillChar & MakeString
            Else
                MakeString = MakeString & sFillChar
            End If
        Next

        Return MakeString
    End Function

    ''' <summary>
    ''' Returns the distinct e-mail addresses of contact persons with the given name whose address
    ''' belongs to account sKto, joined with sDel. It returns Nothing when either argument is empty,
    ''' and an empty string when no row has an address.
    ''' </summary>
    Private Shared Function AnsprechpartnerGetEmailAdr(ByVal oMan As Mandant, _
                                                ByVal sKto As String, _
                                                ByVal sAnsprechpartner As String, _
                                                Optional ByVal sDel As String = ",") As String

        Dim sPath As String = ""
        Dim sPathCheck As String

        Try
            ' Or evaluates both sides; that is harmless here because both are plain checks.
            If Info.IsNullOrEmpty(sKto) Or Info.IsNullOrEmpty(sAnsprechpartner) Then Exit Function

            Dim sSql As String
            sSql = "SELECT DISTINCT"
            sSql &= " ELBELORAnsprechpartner.EMail"
            sSql &= " FROM ELBELORAnsprechpartner WITH (ReadUncommitted)"
            sSql &= " INNER JOIN ELBELORAdressen WITH (ReadUncommitted)"
            sSql &= "  ON (ELBELORAdressen.Adresse = ELBELORAnsprechpartner.Adresse)"
            sSql &= "  AND (ELBELORAdressen.Mandant = ELBELORAnsprechpartner.Mandant)"
            sSql &= " INNER JOIN ELBELORKontokorrent WITH (ReadUncommitted)"
            sSql &= "  ON (ELBELORKontokorrent.Mandant = ELBELORAdressen.Mandant)"
            sSql &= "  AND (ELBELORKontokorrent.Adresse = ELBELORAdressen.Adresse)"
            sSql &= " WHERE (ELBELORAnsprechpartner.Mandant = " & CStr(oMan.Id) & ")"
            ' The name and account are quoted with ToSqlString, while the Mandant number is
            ' inserted as plain text.
            sSql &= " AND (ELBELORAnsprechpartner.Ansprechpartner = " & SqlStrings.ToSqlString(sAnsprechpartner) & ")"
            sSql &= " AND (ELBELORKontokorrent.Kto= " & SqlStrings.ToSqlString(sKto) & ")"

            Dim oRec As IGenericRecordset = oMan.MainDevice.GenericConnection.OpenRecordset(sSql)

            ' Rows are walked until EOF; rows with an empty address are skipped, so no empty
            ' entries or doubled separators appear.
            While oRec.EOF = False
                If Not Info.IsNullOrEmpty(ConversionHelper.ToString(oRec("EMail"))) Then
                    sPathCheck = ConversionHelper.ToString(oRec("EMail"))

                    ' The separator goes only between entries: two addresses A and B become "A,B".
                    If Len(sPath) > 0 Then sPath &= sDel

                    sPath &= sPathCheck
                End If
                oRec.MoveNext()
            End While
            oRec.Close()
            oRec = Nothing

            ' Zurückgabewert ...
            AnsprechpartnerGetEmailAdr = sPath

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same joins as AnsprechpartnerGetEmailAdr, but parameterised; it collects
    ''' USER_PalettenExportDateiname of the matching contact persons. It returns "" when an argument
    ''' is empty or no row has a value, and joins several names with del.
    ''' </summary>
    Private Shared Function AnsprechpartnerGetDateiname(ByVal man As Mandant, _
                                                       ByVal kto As String, _
                                                       ByVal ansprechpartner As String, _
                                                       Optional ByVal del As String = ",") As String
        Dim dateiPfad As String = ""

        Dim builder As New Text.StringBuilder

        Try
            ' Both values are required; with either one missing, no query is run.
            If Info.IsNullOrEmpty(kto) Or Info.IsNullOrEmpty(ansprechpartner) Then
                Return String.Empty
            End If

            builder.Append("SELECT DISTINCT")
            builder.AppendFormat(" ELBELORAnsprechpartner.{0}", USERFIELD_ANSPRECHP_EXPORTDATEI)
            builder.Append(" FROM ELBELORAnsprechpartner WITH (ReadUncommitted)")
            builder.Append(" INNER JOIN ELBELORAdressen WITH (ReadUncommitted)")
            builder.Append("  ON (ELBELORAdressen.Adresse = ELBELORAnsprechpartner.Adresse)")
            builder.Append("  AND (ELBELORAdressen.Mandant = ELBELORAnsprechpartner.Mandant)")
            builder.Append(" INNER JOIN ELBELORKontokorrent WITH (ReadUncommitted)")
            builder.Append("  ON (ELBELORKontokorrent.Mandant = ELBELORAdressen.Mandant)")
            builder.Append("  AND (ELBELORKontokorrent.Adresse = ELBELORAdressen.Adresse)")
            builder.Append(" WHERE (ELBELORAnsprechpartner.Mandant = @Mandant)")
            builder.Append(" AND (ELBELORAnsprechpartner.Ansprechpartner = @Ansprechpartner)")
            builder.Append(" AND (ELBELORKontokorrent.Kto= @Kto)")

            ' The column name comes from a constant, and the user values go in as parameters.
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(builder.ToString)
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
            cmd.AppendInParameter("Ansprechpartner", GetType(String), ansprechpartner)
            cmd.AppendInParameter("Kto", GetType(String), kto)

            Using dataReader As IGenericReader = cmd.ExecuteReader()
                While dataReader.Read
                    If Not Info.IsNullOrEmpty(dataReader.GetString(USERFIELD_ANSPRECHP_EXPORTDATEI)) Then
                        ' The separator is placed only between non-empty names: "a.csv" and
                        ' "b.csv" become "a.csv,b.csv".
                        If dateiPfad.Length > 0 Then
                            dateiPfad &= del
                        End If
                        dateiPfad &= dataReader.GetString(USERFIELD_ANSPRECHP_EXPORTDATEI)

                    End If
                End While
            End Using

            ' Zurückgabewert ...
            Return dateiPfad

        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Builds one SQL template with $TBL_EKVK_...$ placeholders and swaps in the EK or VK tables at
    ''' the end. It returns one row per document pallet, pallet position and batch, joined with the
    ''' master pallet, the batch record and the unit. The WHERE clause tests StuecklistenTyp of the
    ''' pallet position, so rows without a pallet position drop out despite the LEFT JOINs, and only
    ''' positions with StuecklistenTyp 0 remain.
    ''' </summary>
    Private Shared Function GetExportPalettenSelectCommand(ByVal man As Mandant, _
                                                    ByVal belId As Int32, _
                                                    ByVal belegErfassungsart As Erfassungsart) As IGenericCommand

        Try

            Dim builder As New Text.StringBuilder
            builder.Append("SELECT $TBL_EKVK_BEL$.Belegkennzeichen AS Belegkennzeichen")
            builder.Append(", $TBL_EKVK_BEL$.Belegart")
            builder.Append(", $TBL_EKVK_BEL$.Belegjahr")
            builder.Append(", $TBL_EKVK_BEL$.Belegnummer")
            builder.Append(", $TBL_EKVK_BEL$.VorID")
            builder.Append(", $TBL_EKVK_BEL$.A0Empfaenger")
            builder.Append(", $TBL_EKVK_BEL$.Belegdatum")
            ' Semicolons are removed in SQL because these free-text fields go unquoted into the
            ' semicolon-separated export line.
            builder.Append(", REPLACE($TBL_EKVK_BEL$.Referenzzeichen, ';', '') AS Referenzzeichen")
            builder.Append(", REPLACE($TBL_EKVK_BEL$.Referenznummer, ';', '') AS Referenznummer")
            builder.Append(", $TBL_EKVK_BELPOS$.BelPosID AS BelPosID")
            ' Index is quoted because it is a reserved word in SQL.
            builder.Append(", $TBL_EKVK_BELPOS$.""Index""")
            ' The * brings the remaining columns that BuildExportPalettenDataText reads, such as
            ' Versandeinheit, without listing them.
            builder.Append(", $TBL_EKVK_PALETTEN$.*")
            ' ++ 1975
            builder.Append(", abaPaletten.ProdAuftragNr")
            ' -- 1975
            ' ++ 1979
            builder.Append(", abaPaletten.Herstellungsdatum")
            ' -- 1979
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.Artikelnummer AS Artikelnummer")
            builder.Append(", REPLACE($TBL_EKVK_PALETTEN_POS$.Bezeichnung1, ';', '') AS Bezeichnung1")
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.AuspraegungID AS AuspraegungID")
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.Menge AS Menge")
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.StID AS StID")
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.ReferenzStID AS ReferenzStID")
            ' One row per batch of a pallet position; a position without batches yields one row
            ' with a NULL Charge.
            builder.Append(", $TBL_EKVK_PALETTEN_POS_CHARGEN$.Charge AS Charge")
            builder.Append(", $TBL_EKVK_PALETTEN_POS_CHARGEN$.Menge AS MengeCharge")
            builder.Append(", ELBELORChargen.Verfallsdatum")
            builder.Append(", ELBELORChargen.USER_ErstelltDatum")
            builder.Append(", abaTransporteinheiten.GeschlossenDatum")
            ' ++ 1984
            builder.Append(", abaTransporteinheiten.ExportiertDatum")
            ' -- 1984
            builder.Append(" FROM $TBL_EKVK_BEL$ WITH (ReadUncommitted)")
            builder.Append(" LEFT JOIN $TBL_EKVK_BELPOS$ WITH (ReadUncommitted)")
            builder.Append("  ON ($TBL_EKVK_BELPOS$.Mandant = $TBL_EKVK_BEL$.Mandant)")
            builder.Append("  AND ($TBL_EKVK_BELPOS$.BelID = $TBL_EKVK_BEL$.BelID)")
            builder.Append(" LEFT JOIN $TBL_EKVK_PALETTEN$ WITH (ReadUncommitted)")
            builder.Append("  ON ($TBL_EKVK_PALETTEN$.Mandant = $TBL_EKVK_BELPOS$.Mandant)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN$.BelID = $TBL_EKVK_BELPOS$.BelID)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN$.BelPosID = $TBL_EKVK_BELPOS$.BelPosID)")
            ' ++ 1975
            builder.Append(" LEFT JOIN abaPaletten WITH (ReadUncommitted)")
            ' The master pallet supplies ProdAuftragNr, Herstellungsdatum and the unit name used
            ' for the unit join below.
            builder.Append("  ON (abaPaletten.Mandant = $TBL_EKVK_PALETTEN$.Mandant)")
            builder.Append("  AND (abaPaletten.Versandeinheit = $TBL_EKVK_PALETTEN$.Versandeinheit)")
            builder.Append("  AND (abaPaletten.Belegjahr = $TBL_EKVK_PALETTEN$.Belegjahr)")
            ' -- 1975
            builder.Append(" LEFT JOIN $TBL_EKVK_PALETTEN_POS$ WITH (ReadUncommitted)")
            builder.Append("  ON ($TBL_EKVK_PALETTEN_POS$.Mandant = $TBL_EKVK_PALETTEN$.Mandant)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS$.BelID = $TBL_EKVK_PALETTEN$.BelID)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS$.BelPosID = $TBL_EKVK_PALETTEN$.BelPosID)")
            ' Sales pallet tables are keyed by BelPosStID as well, so these join conditions are
            ' added only for VK; the EK tables are joined without them.
            If belegErfassungsart = Erfassungsart.VK Then
                builder.Append("  AND ($TBL_EKVK_PALETTEN_POS$.BelPosStID = $TBL_EKVK_PALETTEN$.BelPosStID)")
            End If
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS$.Versandeinheit = $TBL_EKVK_PALETTEN$.Versandeinheit)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS$.Belegjahr = $TBL_EKVK_PALETTEN$.Belegjahr)")
            builder.Append(" LEFT JOIN $TBL_EKVK_PALETTEN_POS_CHARGEN$ WITH (ReadUncommitted)")
            builder.Append("  ON ($TBL_EKVK_PALETTEN_POS_CHARGEN$.Mandant = $TBL_EKVK_PALETTEN_POS$.Mandant)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.BelID = $TBL_EKVK_PALETTEN_POS$.BelID)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.BelPosID = $TBL_EKVK_PALETTEN_POS$.BelPosID)")
            If belegErfassungsart = Erfassungsart.VK Then
                builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.BelPosStID = $TBL_EKVK_PALETTEN_POS$.BelPosStID)")
            End If
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.Versandeinheit = $TBL_EKVK_PALETTEN_POS$.Versandeinheit)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.Belegjahr = $TBL_EKVK_PALETTEN_POS$.Belegjahr)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_CHARGEN$.StID = $TBL_EKVK_PALETTEN_POS$.StID)")
            builder.Append(" LEFT JOIN $TBL_EKVK_PALETTEN_POS_SERIENR$ WITH (ReadUncommitted)")
            builder.Append("  ON ($TBL_EKVK_PALETTEN_POS_SERIENR$.Mandant = $TBL_EKVK_PALETTEN_POS$.Mandant)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.BelID = $TBL_EKVK_PALETTEN_POS$.BelID)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.BelPosID = $TBL_EKVK_PALETTEN_POS$.BelPosID)")
            If belegErfassungsart = Erfassungsart.VK Then
                builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.BelPosStID = $TBL_EKVK_PALETTEN_POS$.BelPosStID)")
            End If
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.Versandeinheit = $TBL_EKVK_PALETTEN_POS$.Versandeinheit)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.Belegjahr = $TBL_EKVK_PALETTEN_POS$.Belegjahr)")
            builder.Append("  AND ($TBL_EKVK_PALETTEN_POS_SERIENR$.StID = $TBL_EKVK_PALETTEN_POS$.StID)")
            ' The batch record supplies Verfallsdatum and USER_ErstelltDatum; a row without a
            ' batch gets NULLs here.
            builder.Append(" LEFT OUTER JOIN ELBELORChargen WITH (ReadUncommitted)")
            builder.Append("  ON (ELBELORChargen.Mandant = $TBL_EKVK_PALETTEN_POS$.Mandant)")
            builder.Append("   AND (ELBELORChargen.Artikel = $TBL_EKVK_PALETTEN_POS$.Artikelnummer)")
            builder.Append("   AND (ELBELORChargen.Charge = $TBL_EKVK_PALETTEN_POS_CHARGEN$.Charge)")
            ' The unit is reached through the master pallet's unit name, not through the
            ' document-side pallet.
            builder.Append(" LEFT JOIN abaTransporteinheiten WITH (ReadUncommitted)")
            builder.Append(" ON (abaTransporteinheiten.Mandant = $TBL_EKVK_PALETTEN$.Mandant)")
            builder.Append(" AND (abaTransporteinheiten.Transporteinheit = abaPaletten.Transporteinheit)")
            builder.Append(" WHERE ($TBL_EKVK_BEL$.Mandant = @Mandant)")
            builder.Append(" AND ($TBL_EKVK_BEL$.BelID = @BelID)")
            ' This filter on the pallet position table is what removes document positions without
            ' pallets.
            builder.Append(" AND ($TBL_EKVK_PALETTEN_POS$.StuecklistenTyp = 0)")
            ' The ordering decides the line order in the export file: document position index,
            ' then pallet, article and batch.
            builder.Append(" ORDER BY $TBL_EKVK_BELPOS$.""Index""")
            builder.Append(" ,$TBL_EKVK_PALETTEN$.Versandeinheit")
            builder.Append(", $TBL_EKVK_PALETTEN_POS$.Artikelnummer")
            builder.Append(", $TBL_EKVK_PALETTEN_POS_CHARGEN$.Charge")


            ' Each placeholder ends with $, so the shorter ones do not match inside longer ones
            ' ($TBL_EKVK_PALETTEN$ is not found in $TBL_EKVK_PALETTEN_POS$), and the replacement
            ' order does not matter.
            If belegErfassungsart = Erfassungsart.EK Then
                builder.Replace("$TBL_EKVK_BEL$", TBL_EKBEL)
                builder.Replace("$TBL_EKVK_BELPOS$", TBL_EKBELPOS)
                builder.Replace("$TBL_EKVK_PALETTEN$", TBL_EKPALETTEN)
                builder.Replace("$TBL_EKVK_PALETTEN_POS$", TBL_EKPALETTEN_POS)

                builder.Replace("$TBL_EKVK_PALETTEN_POS_CHARGEN$", TBL_EKPALETTEN_POS_CHARGEN)
                builder.Replace("$TBL_EKVK_PALETTEN_POS_SERIENR$", TBL_EKPALETTEN_POS_SERIENR)
            Else
                builder.Replace("$TBL_EKVK_BEL$", TBL_VKBEL)
                builder.Replace("$TBL_EKVK_BELPOS$", TBL_VKBELPOS)
                builder.Replace("$TBL_EKVK_PALETTEN$", TBL_VKPALETTEN)
                builder.Replace("$TBL_EKVK_PALETTEN_POS$", TBL_VKPALETTEN_POS)

                builder.Replace("$TBL_EKVK_PALETTEN_POS_CHARGEN$", TBL_VKPALETTEN_POS_CHARGEN)
                builder.Replace("$TBL_EKVK_PALETTEN_POS_SERIENR$", TBL_VKPALETTEN_POS_SERIENR)
            End If

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(builder.ToString, True)
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
            cmd.AppendInParameter("BelID", GetType(Int32), belId)

            Return cmd

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the select for TransporteinheitExport in one of two modes. With mitUrsprungsMenge, it
    ''' reads the stock-side tables, takes quantities from tracking rows of EventTyp 11 when
    ''' present, and keeps active pallets only. Without it, a document is required: the document's
    ''' EK or VK pallet tables are joined to the master pallet and filtered by the document's BelID.
    ''' The result is then limited either to stock (IstInBestand plus a place or a storage) or to
    ''' one unit.
    ''' </summary>
    Private Shared Function GetTransporteinheitExportPalettenSelectCommand(ByVal man As Mandant, _
                                                    ByVal transporteinheit As String, _
                                                    ByVal mitUrsprungsMenge As Boolean, _
                                                    ByVal beleg As Beleg, _
                                                    ByVal lagerkennung As String, _
                                                    ByVal lagerplatzId As Int32, _
                                                    ByVal exportLagerbestand As Boolean, _
                                                    ByVal exportLagerplatzbestand As Boolean) As IGenericCommand

        Try

            Dim builder As New Text.StringBuilder

            Dim palettenBelegExport As Boolean = False

            ' Only the document mode needs beleg; stock mode accepts Nothing and leaves
            ' palettenBelegExport False.
            If mitUrsprungsMenge Then

            Else
                If beleg Is Nothing Then
                    Throw New ArgumentNullException("beleg")
                End If
                palettenBelegExport = True
            End If


            ' In stock mode $TBL_PAL$ is the master table itself, so its * already carries
            ' Transporteinheit, Herstellungsdatum and ProdAuftragNr; document mode has to fetch
            ' them from the master join.
            builder.Append("SELECT $TBL_PAL$.*")
            If palettenBelegExport Then
                ' These three columns come from the master pallet, because the document-side
                ' pallet tables are read as $TBL_PAL$ in this mode.
                builder.Append(", $TBL_PAL_STAMM$.Transporteinheit")
                builder.Append(", $TBL_PAL_STAMM$.Herstellungsdatum")
                builder.Append(", $TBL_PAL_STAMM$.ProdAuftragNr")
            End If
            builder.Append(", $TBL_PAL_POS$.Artikelnummer AS Artikelnummer")
            builder.Append(", $TBL_PAL_POS$.AuspraegungID AS AuspraegungID")
            ' Document mode uses the quantity booked on the document. Stock mode takes Menge from
            ' one tracking position with EventTyp 11 for the same pallet, and falls back to the
            ' pallet position's Menge through ISNULL.
            If palettenBelegExport Then
                builder.Append(", $TBL_PAL_POS$.Menge AS Menge")
            Else
                ' versuche die Menge des zugehörigen Tracking-Eintrags zu ermitteln (es handelt sich um 
                ' Pakete welche durch Entnahme von Seiten des Lagers gebucht wurden)
                builder.Append(", ISNULL((SELECT TOP (1) abaTrackingPalettenPos.Menge")
                builder.Append("   FROM abaTrackingPalettenPos")
                builder.Append("    INNER JOIN abaTrackingEvent")
                builder.Append("     ON abaTrackingEvent.TrackingID = abaTrackingPalettenPos.TrackingID")
                builder.Append("   WHERE abaTrackingPalettenPos.Mandant = $TBL_PAL_POS$.Mandant")
                builder.Append("    AND abaTrackingPalettenPos.Versandeinheit = $TBL_PAL_POS$.Versandeinheit")
                builder.Append("    AND abaTrackingPalettenPos.Belegjahr = $TBL_PAL_POS$.Belegjahr")
                builder.Append("    AND abaTrackingEvent.EventTyp = 11), $TBL_PAL_POS$.Menge) AS Menge")
            End If
            builder.Append(", $TBL_PAL_POS$.StID AS StID")
            builder.Append(", $TBL_PAL_POS$.ReferenzStID AS ReferenzStID")
            builder.Append(", $TBL_PAL_POS_CHARGEN$.Charge AS Charge")
            ' The batch quantity follows the same rule. Among several tracking batch rows of
            ' EventTyp 11 for the pallet, the highest TrackingID wins because of ORDER BY DESC.
            If palettenBelegExport Then
                builder.Append(", $TBL_PAL_POS_CHARGEN$.Menge AS MengeCharge")
            Else
                ' versuche die Menge des zugehörigen Tracking-Eintrags zu ermitteln (es handelt sich um 
                ' Pakete welche durch Entnahme von Seiten des Lagers gebucht wurden)
                builder.Append(", ISNULL((SELECT TOP (1) abaTrackingPalettenPosChargen.Menge")
                builder.Append("   FROM abaTrackingPalettenPosChargen")
                builder.Append("    INNER JOIN abaTrackingEvent")
                builder.Append("     ON abaTrackingEvent.TrackingID = abaTrackingPalettenPosChargen.TrackingID")
                builder.Append("   WHERE abaTrackingPalettenPosChargen.Mandant = $TBL_PAL_POS_CHARGEN$.Mandant")
                builder.Append("    AND abaTrackingPalettenPosChargen.Versandeinheit = $TBL_PAL_POS_CHARGEN$.Versandeinheit")
                builder.Append("    AND abaTrackingPalettenPosChargen.Belegjahr = $TBL_PAL_POS_CHARGEN$.Belegjahr")
                builder.Append("    AND abaTrackingEvent.EventTyp = 11 ")
                builder.Append("    ORDER BY abaTrackingPalettenPosChargen.TrackingID DESC), $TBL_PAL_POS_CHARGEN$.Menge) AS MengeCharge")
            End If
            builder.Append(", ELBELORChargen.Verfallsdatum")
            ' ++ 1753
            builder.Append(", abaTransporteinheiten.GeschlossenDatum")
            ' -- 1753
            builder.Append(" FROM $TBL_PAL$ With(ReadUncommitted) ")
            ' An INNER JOIN here drops document pallets that have no master record.
            If palettenBelegExport Then
                If Not beleg Is Nothing Then
                    builder.Append(" INNER JOIN $TBL_PAL_STAMM$ With(ReadUncommitted) ")
                    builder.Append("  ON ($TBL_PAL_STAMM$.Mandant = $TBL_PAL$.Mandant)")
                    builder.Append("  AND ($TBL_PAL_STAMM$.Versandeinheit = $TBL_PAL$.Versandeinheit)")
                    builder.Append("  AND ($TBL_PAL_STAMM$.Belegjahr = $TBL_PAL$.Belegjahr)")
                Else
                    ' keine extra Joins notwendig
                End If
            End If
            builder.Append(" LEFT JOIN $TBL_PAL_POS$ With(ReadUncommitted) ")
            builder.Append("  ON ($TBL_PAL_POS$.Mandant = $TBL_PAL$.Mandant)")
            builder.Append("  AND ($TBL_PAL_POS$.Versandeinheit = $TBL_PAL$.Versandeinheit)")
            builder.Append("  AND ($TBL_PAL_POS$.Belegjahr = $TBL_PAL$.Belegjahr)")
            ' With a document, positions are matched on BelID and BelPosID as well, so that pallet
            ' positions of other documents for the same pallet are not mixed in.
            If Not beleg Is Nothing Then
                builder.Append("  AND ($TBL_PAL_POS$.BelID = $TBL_PAL$.BelID)")
                builder.Append("  AND ($TBL_PAL_POS$.BelPosID = $TBL_PAL$.BelPosID)")
            End If

            builder.Append(" LEFT JOIN $TBL_PAL_POS_CHARGEN$ With(ReadUncommitted) ")
            builder.Append("  ON ($TBL_PAL_POS_CHARGEN$.Mandant = $TBL_PAL_POS$.Mandant)")
            builder.Append("  AND ($TBL_PAL_POS_CHARGEN$.Versandeinheit = $TBL_PAL_POS$.Versandeinheit)")
            builder.Append("  AND ($TBL_PAL_POS_CHARGEN$.Belegjahr = $TBL_PAL_POS$.Belegjahr)")
            builder.Append("  AND ($TBL_PAL_POS_CHARGEN$.StID = $TBL_PAL_POS$.StID)")
            If Not beleg Is Nothing Then
                builder.Append("  AND ($TBL_PAL_POS_CHARGEN$.BelID = $TBL_PAL_POS$.BelID)")
                builder.Append("  AND ($TBL_PAL_POS_CHARGEN$.BelPosID = $TBL_PAL_POS$.BelPosID)")
            End If

            builder.Append(" LEFT JOIN $TBL_PAL_POS_SERIENR$ With(ReadUncommitted) ")
            builder.Append("  ON ($TBL_PAL_POS_SERIENR$.Mandant = $TBL_PAL_POS$.Mandant)")
            builder.Append("  AND ($TBL_PAL_POS_SERIENR$.Versandeinheit = $TBL_PAL_POS$.Versandeinheit)")
            builder.Append("  AND ($TBL_PAL_POS_SERIENR$.Belegjahr = $TBL_PAL_POS$.Belegjahr)")
            builder.Append("  AND ($TBL_PAL_POS_SERIENR$.StID = $TBL_PAL_POS$.StID)")
            If Not beleg Is Nothing Then
                builder.Append("  AND ($TBL_PAL_POS_SERIENR$.BelID = $TBL_PAL_POS$.BelID)")
                builder.Append("  AND ($TBL_PAL_POS_SERIENR$.BelPosID = $TBL_PAL_POS$.BelPosID)")
            End If
            builder.Append(" LEFT OUTER JOIN ELBELORChargen With(ReadUncommitted) ")
            builder.Append("  ON (ELBELORChargen.Mandant = $TBL_PAL_POS$.Mandant)")
            builder.Append("   AND (ELBELORChargen.Artikel = $TBL_PAL_POS$.Artikelnummer)")
            builder.Append("   AND (ELBELORChargen.Charge = $TBL_PAL_POS_CHARGEN$.Charge)")
            builder.Append(" LEFT JOIN abaTransporteinheiten With(ReadUncommitted) ")

            ' The unit is joined through the master pallet in document mode and through $TBL_PAL$
            ' in stock mode, which is the same master table there.
            If palettenBelegExport Then
                builder.Append(" ON (abaTransporteinheiten.Mandant = $TBL_PAL_STAMM$.Mandant)")
                builder.Append(" AND (abaTransporteinheiten.Transporteinheit = $TBL_PAL_STAMM$.Transporteinheit)")
            Else
                builder.Append(" ON (abaTransporteinheiten.Mandant = $TBL_PAL$.Mandant)")
                builder.Append(" AND (abaTransporteinheiten.Transporteinheit = $TBL_PAL$.Transporteinheit)")
            End If

            ' INNER JOINs to place and storage drop pallets whose LagerplatzID has no place row;
            ' they also make the storage's Lagerkennung available for the stock filter.
            builder.Append(" INNER JOIN ELBELORLagerplaetze")
            builder.Append("  ON (ELBELORLagerplaetze.Mandant = $TBL_PAL$.Mandant)")
            builder.Append("  AND (ELBELORLagerplaetze.PlatzID = $TBL_PAL$.LagerplatzID)")
            builder.Append(" INNER JOIN ELBELORLagerorte")
            builder.Append("  ON (ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant)")
            builder.Append("  AND (ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung)")
            builder.Append(" WHERE ($TBL_PAL$.Mandant = @Mandant)")
            builder.Append(" AND ($TBL_PAL_POS$.StuecklistenTyp = 0)")

            If palettenBelegExport Then

            Else
                ' Stock mode exports only active pallets; document mode does not filter on Aktiv.
                builder.Append(" AND NOT($TBL_PAL$.Aktiv = 0)")
            End If
            If palettenBelegExport Then
                ' Filter auf den Beleg, sofern ein Beleg angegeben ist
                If Not beleg Is Nothing Then
                    builder.Append("  AND ($TBL_PAL$.BelID = @BelID)")
                End If
            Else
            End If

            ' Export eines Lager- bzw. Lagerplatzbestandes oder einer Transporteinheit
            If exportLagerbestand Or exportLagerplatzbestand Then
                ' Stock exports take only pallets with IstInBestand -1 and sort by article, batch
                ' and pallet; the place filter takes precedence over the storage filter.
                builder.Append(" AND ($TBL_PAL$.IstInBestand = -1)")

                If exportLagerplatzbestand Then
                    builder.Append(" AND ($TBL_PAL$.LagerplatzID = @LagerplatzID)")
                ElseIf exportLagerbestand Then
                    builder.Append("  AND (ELBELORLagerorte.Lagerkennung = @Lagerkennung)")
                End If

                builder.Append(" ORDER BY $TBL_PAL_POS$.Artikelnummer")
                builder.Append(", $TBL_PAL_POS_CHARGEN$.Charge")
                builder.Append(", $TBL_PAL$.Versandeinheit")
            Else
                ' A unit export needs a matching unit row, because the condition tests the joined
                ' unit table and not the pallet's own column.
                builder.Append(" AND (abaTransporteinheiten.Transporteinheit = @Transporteinheit)")

                builder.Append(" ORDER BY $TBL_PAL$.Versandeinheit")
                builder.Append(", $TBL_PAL_POS$.Artikelnummer")
                builder.Append(", $TBL_PAL_POS_CHARGEN$.Charge")

            End If


            ' Document mode swaps in the EK or VK pallet tables according to the document's
            ' Erfassungsart, and the master stays the stock pallet table.
            If palettenBelegExport AndAlso Not beleg Is Nothing Then
                ' Tabellen der Belegpaletten
                builder.Replace("$TBL_PAL_STAMM$", "abaPaletten")
                If beleg.Erfassungsart = Erfassungsart.EK Then
                    builder.Replace("$TBL_PAL$", TBL_EKPALETTEN)
                    builder.Replace("$TBL_PAL_POS$", TBL_EKPALETTEN_POS)
                    builder.Replace("$TBL_PAL_POS_CHARGEN$", TBL_EKPALETTEN_POS_CHARGEN)
                    builder.Replace("$TBL_PAL_POS_SERIENR$", TBL_EKPALETTEN_POS_SERIENR)
                Else
                    builder.Replace("$TBL_PAL$", TBL_VKPALETTEN)
                    builder.Replace("$TBL_PAL_POS$", TBL_VKPALETTEN_POS)
                    builder.Replace("$TBL_PAL_POS_CHARGEN$", TBL_VKPALETTEN_POS_CHARGEN)
                    builder.Replace("$TBL_PAL_POS_SERIENR$", TBL_VKPALETTEN_POS_SERIENR)
                End If
            Else
                ' Bearbeitung der Paletten aus Sicht des Lagers
                builder.Replace("$TBL_PAL$", "abaPaletten")
                builder.Replace("$TBL_PAL_POS$", "abaPalettenPos")
                builder.Replace("$TBL_PAL_POS_CHARGEN$", "abaPalettenPosChargen")
                builder.Replace("$TBL_PAL_POS_SERIENR$", "abaPalettenPosSerienNr")
            End If

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(builder.ToString, True)
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)

            ' All three filter parameters are added whether or not the statement references them;
            ' BelID is added only in document mode.
            cmd.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
            cmd.AppendInParameter("LagerplatzID", GetType(Int32), lagerplatzId)
            cmd.AppendInParameter("Transporteinheit", GetType(String), transporteinheit)
            If palettenBelegExport Then
                If Not beleg Is Nothing Then
                    cmd.AppendInParameter("BelID", GetType(Int32), beleg.Handle)
                End If
            Else
            End If

            Return cmd

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads ELBELORLagerorte.*, including the USER_Export fields, for the unit's target storage place.
    ''' The LEFT JOINs still return the unit's row when the place or storage is missing, with NULL
    ''' storage fields.
    ''' </summary>
    Private Shared Function GetTransporteinheitLagerDetailsSelectCommand(ByVal man As Mandant, _
                                                                         ByVal transporteinheit As String) As IGenericCommand

        ' Any failure is rethrown to the caller, which runs the reader inside its own Try.
        Try

            Dim builder As New Text.StringBuilder

            ' ZielLagerplatzID is selected next to the storage's * columns, which include the
            ' USER_Export fields that TransporteinheitExport reads by name.
            builder.AppendFormat("SELECT {0}.ZielLagerplatzID AS ZielLagerplatzID", ExportHelper.TABLE_TRANSPORTEINHEITEN)
            builder.Append(", ELBELORLagerorte.*")
            builder.AppendFormat(" FROM {0}  WITH (ReadUncommitted)", ExportHelper.TABLE_TRANSPORTEINHEITEN)
            builder.Append(" LEFT JOIN ELBELORLagerplaetze")
            builder.AppendFormat("  ON (ELBELORLagerplaetze.Mandant = {0}.Mandant)", ExportHelper.TABLE_TRANSPORTEINHEITEN)
            builder.AppendFormat("  AND (ELBELORLagerplaetze.PlatzID = {0}.ZielLagerplatzID)", ExportHelper.TABLE_TRANSPORTEINHEITEN)
            builder.Append(" LEFT JOIN ELBELORLagerorte")
            builder.Append("  ON (ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant)")
            builder.Append("  AND (ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung)")
            builder.AppendFormat(" WHERE ({0}.Mandant = @Mandant)", ExportHelper.TABLE_TRANSPORTEINHEITEN)
            builder.AppendFormat(" AND ({0}.Transporteinheit = @Transporteinheit)", ExportHelper.TABLE_TRANSPORTEINHEITEN)

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(builder.ToString, True)
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
            cmd.AppendInParameter("Transporteinheit", GetType(String), transporteinheit)

            Return cmd

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds one fixed-width line and inserts a protocol row with the same values. The line fields
    ''' in order, all padded on the left: unit 8, pallet 18, article 15, whole quantity 9, status 2,
    ''' production date and time 12, expiry date 8, export time 12, batch 20 when enabled, quantity
    ''' in thousandths 12 when enabled, and ProdAuftragNr 10. That gives 94 characters, 114 with
    ''' batches and 126 with both. AuspraegungID and Belegjahr go only into the protocol. The method
    ''' returns True or throws.
    ''' </summary>
    Private Shared Function BuildExportTransporteinheitenDataText(ByVal man As Mandant, _
                                                  ByVal reader As IGenericReader, _
                                                  ByVal exportBelegId As Int32, _
                                                  ByVal exportBelPosId As Int32, _
                                                  ByVal transporteinheit As String, _
                                                  ByVal exportMitChargen As Boolean, _
                                                  ByVal exportMengeMitDezimalstellen As Boolean, _
                                                  ByVal cultureInvariant As Boolean, _
                                                  ByRef dataText As String) As Boolean

        Try

            dataText = String.Empty

            Dim textBuilder As New Text.StringBuilder

            Dim tmp As String
            Dim tmpVal As String

            Dim mengeDecimal As Decimal

            Dim ganzeMenge As Int32
            Dim ganzeMengeLong As Int64
            Dim quant As Double
            Dim dzt As DateTime

            tmp = ""
            Dim mengeMitCharge As Boolean = False

            ' erstellen und befüllen eines dynamischen Strings der die relevanten
            ' Datenbank-Felder enthält welche zu der entsprechenden Buchungszeile zugeordnet werden
            Dim tableExportFields As New Text.StringBuilder
            Dim tableExportValues As New Text.StringBuilder

            tableExportFields.Append("Mandant, BelID, BelPosID")
            ' Column names and values are collected in two parallel builders; every field appended
            ' to one needs its value appended to the other in the same order, or the INSERT
            ' mismatches.
            tableExportValues.AppendFormat("{0}, {1}, {2}", ConversionHelper.ToString(man.Id), ConversionHelper.ToString(exportBelegId), ConversionHelper.ToString(exportBelPosId))

            ' prüfen ob es sich um eine chargenbehaftete Abbuchung handelt
            If reader.GetDecimal("MengeCharge") <> 0 And Not Info.IsNullOrEmpty(reader.GetString("Charge")) Then
                ' The batch quantity is used only when it is non-zero and a batch number exists;
                ' otherwise the position quantity is used.
                mengeMitCharge = True
            End If

            ' Nummer der Transporteinheit
            tmpVal = ConversionHelper.ToString(transporteinheit)
            ' Example: unit "4711" becomes "    4711"; a name longer than 8 characters is cut to
            ' its first 8.
            tmp = MakeString(tmpVal, " ", 8, True)

            textBuilder.Append(tmp)

            ' speichern Transporteinheitsnr
            tableExportFields.Append(", Transporteinheit")
            tableExportValues.AppendFormat(", {0}", SqlStrings.ToSqlString(tmpVal))

            ' Nummer der Versandeinheit
            tmpVal = ConversionHelper.ToString(reader.GetInt64("Versandeinheit"))
            ' The pallet number is right-aligned in 18 characters, padded with blanks.
            tmp = MakeString(tmpVal, " ", 18, True)

            textBuilder.Append(tmp)

            ' speichern Versandeinheit
            tableExportFields.Append(", Versandeinheit")
            tableExportValues.AppendFormat(", {0}", tmpVal)

            ' BelegJahr
            tmpVal = ConversionHelper.ToString(reader.GetInt16("Belegjahr"))

            ' speichern BelegJahr
            tableExportFields.Append(", Belegjahr")
            ' Belegjahr goes only into the protocol, as an unquoted number; the line has no field
            ' for it.
            tableExportValues.AppendFormat(", {0}", tmpVal)

            ' Artikelnummer
            tmpVal = reader.GetString("Artikelnummer")
            ' The protocol stores the full article number, while the line holds at most the first
            ' 15 characters.
            tmp = MakeString(tmpVal, " ", 15, True)

            textBuilder.Append(tmp)

            ' speichern Artikelnummer
            tableExportFields.Append(", Artikelnummer")
            tableExportValues.AppendFormat(", {0}", SqlStrings.ToSqlString(tmpVal))

            ' AuspraegungsID
            tmpVal = ConversionHelper.ToString(reader.GetInt32("AuspraegungID"))
            ' The zero-padded value is built but not appended to the line; only the protocol
            ' receives AuspraegungID.
            tmp = MakeString(tmpVal, "0", 8, True)

            ' speichern AuspraegungsID
            tableExportFields.Append(", AuspraegungID")
            tableExportValues.AppendFormat(", {0}", tmpVal)

            mengeDecimal = 0
            ganzeMenge = 0

            ' Menge
            If mengeMitCharge Then
                ' The sign is dropped, so a negative booking exports the same amount as a positive
                ' one.
                mengeDecimal = Math.Abs(reader.GetDecimal("MengeCharge"))
            Else
                mengeDecimal = Math.Abs(reader.GetDecimal("Menge"))
            End If

            ' sofern Nachkommastellen existieren wird auf die nächste ganze Stückzahl aufgerundet
            If mengeDecimal <> Fix(mengeDecimal) Then
                ' Any fractional part rounds up to the next whole piece: 12.3 becomes 13 and 12
                ' stays 12; because of Math.Abs above, -2.5 becomes 3.
                mengeDecimal = Fix(mengeDecimal) + 1
            End If

            ' Fix leaves a whole number at this point; ConversionHelper.ToInt32 turns it into the
            ' integer that is formatted for the 9-character field.
            ganzeMenge = ConversionHelper.ToInt32(Fix(mengeDecimal))

            If cultureInvariant Then
                tmpVal = ganzeMenge.ToString(CultureInfo.InvariantCulture)
            Else
                tmpVal = ganzeMenge.ToString(CultureInfo.CurrentCulture)
            End If

            ' Example: 13 becomes "000000013". A quantity with more than 9 digits would be cut to
            ' its first 9.
            tmp = MakeString(tmpVal, "0", 9, True)


            textBuilder.Append(tmp)

            If exportMengeMitDezimalstellen Then
                ' die Menge wird weiter unten mit Nachkommastellen gespeichert
            Else
                ' Without the decimal option, the protocol stores the rounded-up quantity, e.g. 13
                ' for 12.3, matching the line.
                tmpVal = mengeDecimal.ToString(CultureInfo.InvariantCulture)

                ' speichern Menge
                tableExportFields.Append(", Menge")
                tableExportValues.AppendFormat(", {0}", (tmpVal))
            End If


            ' Freigabe-kennzeichen
            If reader.IsDBNull("IstFreigegeben") Then
                ' NULL maps to QU, true to two blanks (released) and false to GS, each exactly two
                ' characters wide.
                tmpVal = ConversionHelper.ToString(KZ_QUARANTAENE)
                tmp = MakeString(tmpVal, " ", 2, True)
            Else
                If ConversionHelper.ToBoolean(reader.GetValue("IstFreigegeben")) Then
                    tmpVal = ConversionHelper.ToString(KZ_FREIGEGEBEN)
                    tmp = MakeString(tmpVal, " ", 2, True)
                Else
                    tmpVal = ConversionHelper.ToString(KZ_GESPERRT)
                    tmp = MakeString(tmpVal, " ", 2, True)
                End If
            End If

            textBuilder.Append(tmp)

            ' speichern FreigabeKz
            tableExportFields.Append(", Freigabe")
            tableExportValues.AppendFormat(", {0}", SqlStrings.ToSqlString(tmpVal))

            ' Herstellungsdatum
            dzt = reader.GetDateTime("Herstellungsdatum")

            ' The date is formatted yyyyMMdd, and the time of day is appended as hhmm; as a
            ' TimeSpan format, 14:05 gives "1405".
            tmpVal = dzt.Date.ToString("yyyyMMdd")
            tmpVal = MakeString(tmpVal, "0", 8, True)

            ' On a TimeSpan, hh is the hour component 00 to 23, so the time field is four digits
            ' on a 24-hour clock.
            Dim isoZeit As String = dzt.TimeOfDay.ToString("hhmm")
            isoZeit = MakeString(isoZeit, "0", 4, True)

            tmp = tmpVal & isoZeit

            textBuilder.Append(tmp)

            ' speichern ProduktionsDatum
            tableExportFields.Append(", Produktionsdatum")
            ' The protocol keeps the full production timestamp, while the line holds minutes
            ' precision only.
            tableExportValues.AppendFormat(", {0}", DateTimeHelper.DateToAdo(dzt, True))

            ' Verfallsdatum
            dzt = reader.GetDateTime("Verfallsdatum")

            ' The expiry carries only the date part; there is no time field for it in the line.
            tmpVal = dzt.Date.ToString("yyyyMMdd")
            tmp = MakeString(tmpVal, "0", 8, True)

            textBuilder.Append(tmp)

            ' speichern Verfallsdatum
            tableExportFields.Append(", MHD")
            tableExportValues.AppendFormat(", {0}", DateTimeHelper.DateToAdo(dzt, False))

            ' aktueller Zeitpunkt
            dzt = Date.Now

            ' The export time is taken anew for each row, so rows written across a minute boundary
            ' can differ in this field.
            tmpVal = dzt.Date.ToString("yyyyMMdd")
            tmpVal = MakeString(tmpVal, "0", 8, True)

            isoZeit = dzt.TimeOfDay.ToString("hhmm")
            isoZeit = MakeString(isoZeit, "0", 4, True)

            tmp = tmpVal & isoZeit

            textBuilder.Append(tmp)

            ' Chargennummer
            If exportMitChargen Then
                ' The batch field is right-aligned in 20 blanks-padded characters and is present
                ' only when the storage enables batches, which changes the positions of the fields
                ' after it.
                tmpVal = reader.GetString("Charge")
                tmp = MakeString(tmpVal, " ", 20, True)

                textBuilder.Append(tmp)

                ' speichern Chargennummer
                tableExportFields.Append(", Charge")
                tableExportValues.AppendFormat(", {0}", SqlStrings.ToSqlString(tmpVal))
            End If


            ' Menge mit Nachkommastellen (in Tausendstel)
            If exportMengeMitDezimalstellen Then
                ' The quantity is reread unrounded from the reader here. Example: 12.3456 times
                ' 1000 gives 12345.6, Fix makes it 12345, the line gets "000000012345", and the
                ' protocol stores 12.3456.
                mengeDecimal = Nothing
                quant = 0
                ganzeMenge = 0
                ganzeMengeLong = 0

                ' Menge
                If mengeMitCharge Then
                    mengeDecimal = Math.Abs(reader.GetDecimal("MengeCharge"))
                Else
                    mengeDecimal = Math.Abs(reader.GetDecimal("Menge"))
                End If

                ' The multiplication is done in Double before Fix cuts the fraction; Fix drops the
                ' fraction without rounding.
                quant = Convert.ToDouble(mengeDecimal) * 1000
                quant = Fix(quant)
                ganzeMengeLong = CLng(quant)

                If cultureInvariant Then
                    tmpVal = ganzeMengeLong.ToString(CultureInfo.InvariantCulture)
                Else
                    tmpVal = ganzeMengeLong.ToString(CultureInfo.CurrentCulture)
                End If

                ' A thousandths value needs at most 12 digits to fit; longer ones are cut to their
                ' first 12 by MakeString.
                tmp = MakeString(tmpVal, "0", 12, True)

                textBuilder.Append(tmp)

                ' speichern Menge
                tmpVal = mengeDecimal.ToString(CultureInfo.InvariantCulture)

                tableExportFields.Append(", Menge")
                tableExportValues.AppendFormat(", {0}", (tmpVal))

            End If

            ' Produktionsauftragsnummer
            tmpVal = ConversionHelper.ToString(reader.GetInt32("ProdAuftragNr"))
            ' ProdAuftragNr is right-aligned in 10 blanks, and it is stored unquoted in the
            ' protocol.
            tmp = MakeString(tmpVal, " ", 10, True)

            textBuilder.Append(tmp)

            ' speichern ProdAuftragNr
            tableExportFields.Append(", ProdAuftragNr")
            tableExportValues.AppendFormat(", {0}", tmpVal)

            ' speichern kompletten Datensatz
            Dim SQL As Text.StringBuilder

            SQL = New Text.StringBuilder()
            ' The protocol row is inserted before the line is handed back, so a failing insert
            ' throws and the line is never printed.
            SQL.AppendFormat("INSERT INTO {0}", TABLE_PROTOKOLL_NTE_EXPORT)
            SQL.AppendFormat(" ({0}) VALUES ({1})", tableExportFields.ToString, tableExportValues.ToString)

            man.MainDevice.GenericConnection.ExecuteNonQuery(SQL.ToString, True)

            ' Exportzeile übergeben
            dataText = textBuilder.ToString()

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Builds one semicolon-separated line of 22 fields in the order of the header in
    ''' ExportBelegPaletten2, and inserts a protocol row for it. Values are not padded. Dates are
    ''' written yyyyMMdd, with hhmm appended for the production and creation dates. Quantities keep
    ''' their decimals without a sign. The method returns True or throws.
    ''' </summary>
    Private Shared Function BuildExportPalettenDataText(ByVal man As Mandant, _
                                                  ByVal reader As IGenericReader, _
                                                  ByVal belegErfassungsart As Erfassungsart, _
                                                  ByVal exportBelegId As Int32, _
                                                  ByVal exportBelPosId As Int32, _
                                                  ByVal transporteinheit As String, _
                                                  ByVal cultureInvariant As Boolean, _
                                                  ByRef dataText As String) As Boolean

        Try

            dataText = String.Empty

            Dim textBuilder As New Text.StringBuilder

            Dim mengeMitCharge As Boolean = False

            ' erstellen und befüllen eines dynamischen Strings der die relevanten
            ' Datenbank-Felder enthält welche zu der entsprechenden Buchungszeile zugeordnet werden
            Dim tableExportFields As New Text.StringBuilder
            Dim tableExportValues As New Text.StringBuilder

            ' Column names and values grow in parallel; each field added to one builder needs its
            ' counterpart in the other.
            tableExportFields.Append("Mandant")
            tableExportValues.Append(ConversionHelper.ToString(man.Id))

            ' prüfen ob es sich um eine chargenbehaftete Abbuchung handelt
            If reader.GetDecimal("MengeCharge") <> 0 And Not Info.IsNullOrEmpty(reader.GetString("Charge")) Then
                ' The batch quantity is used only when it is non-zero and a batch number is
                ' present.
                mengeMitCharge = True
            End If

            ' Export-BelegID
            textBuilder.Append(ConversionHelper.ToString(exportBelegId))

            tableExportFields.Append(", BelID")
            tableExportValues.Append(", " & (exportBelegId))

            ' Vorgang
            textBuilder.AppendFormat(";{0}", reader.GetInt32("VorID"))

            ' Belegnummer
            If belegErfassungsart = Erfassungsart.EK Then
                ' The document number is formatted by the EK or VK method of WawiMethods from
                ' Belegjahr and Belegnummer, so it matches the numbering shown elsewhere for that
                ' document kind.
                textBuilder.AppendFormat(";{0}", man.WawiMethods.FormatBelegnummerEK( _
                    reader.GetInt16("Belegjahr"), _
                    reader.GetInt32("Belegnummer")))
            Else
                textBuilder.AppendFormat(";{0}", man.WawiMethods.FormatBelegnummer( _
                    reader.GetInt16("Belegjahr"), _
                    reader.GetInt32("Belegnummer")))
            End If


            ' A0Empfaenger
            textBuilder.AppendFormat(";{0}", reader.GetString("A0Empfaenger"))

            ' Belegdatum
            textBuilder.AppendFormat(";{0}", reader.GetDateTime("Belegdatum").Date.ToString("yyyyMMdd"))

            ' Belegart
            textBuilder.AppendFormat(";{0}", reader.GetString("Belegart"))

            ' Referenzzeichen (Semikola werden bereits in der Abfrage entfernt)
            textBuilder.AppendFormat(";{0}", reader.GetString("Referenzzeichen"))

            ' Referenznummer
            textBuilder.AppendFormat(";{0}", reader.GetString("Referenznummer"))


            ' Positionsnummer im Export
            textBuilder.AppendFormat(";{0}", ConversionHelper.ToString(exportBelPosId))
            ' The line and the protocol carry the export line number, not the document's own
            ' BelPosID.
            tableExportFields.Append(", BelPosID")
            tableExportValues.Append(", " & ConversionHelper.ToString(exportBelPosId))

            ' Artikelnummer
            textBuilder.AppendFormat(";{0}", reader.GetString("Artikelnummer"))
            tableExportFields.Append(", Artikelnummer")
            tableExportValues.Append(", " & SqlStrings.ToSqlString(reader.GetString("Artikelnummer")))


            ' AuspraegungID
            textBuilder.AppendFormat(";{0}", ConversionHelper.ToString(reader.GetInt32("AuspraegungID")))
            tableExportFields.Append(", AuspraegungID")
            tableExportValues.Append(", " & ConversionHelper.ToString(reader.GetInt32("AuspraegungID")))

            ' Artikelbezeichnung
            textBuilder.AppendFormat(";{0}", reader.GetString("Bezeichnung1"))

            ' Versandeinheit
            textBuilder.AppendFormat(";{0}", ConversionHelper.ToString(reader.GetInt64("Versandeinheit")))
            ' The pallet number is read as Int64 and written unpadded.
            tableExportFields.Append(", Versandeinheit")
            tableExportValues.Append(", " & ConversionHelper.ToString(reader.GetInt64("Versandeinheit")))

            ' Belegjahr
            textBuilder.AppendFormat(";{0}", ConversionHelper.ToString(reader.GetInt16("Belegjahr")))
            tableExportFields.Append(", Belegjahr")
            tableExportValues.Append(", " & ConversionHelper.ToString(reader.GetInt16("Belegjahr")))


            ' Herstellungsdatum
            textBuilder.AppendFormat(";{0}", reader.GetDateTime("Herstellungsdatum").Date.ToString("yyyyMMdd"))
            ' Zeit
            textBuilder.Append(reader.GetDateTime("Herstellungsdatum").TimeOfDay.ToString("hhmm"))
            tableExportFields.Append(", Produktionsdatum")
            ' The protocol receives the full production timestamp, while the line has date and
            ' minutes only.
            tableExportValues.Append(", " & (DateTimeHelper.DateToAdo(reader.GetDateTime("Herstellungsdatum"), True)))

            ' Menge (ohne Vorzeichen)
            tableExportFields.Append(", Menge")
            ' With cultureInvariant False the decimal separator follows the current culture: 2.5
            ' becomes "2,5" under a German culture. The protocol value always stays invariant, so
            ' it remains valid SQL.
            If mengeMitCharge Then
                If cultureInvariant Then
                    textBuilder.AppendFormat(";{0}", Math.Abs(reader.GetDecimal("MengeCharge")).ToString(CultureInfo.InvariantCulture))
                Else
                    textBuilder.AppendFormat(";{0}", Math.Abs(reader.GetDecimal("MengeCharge")).ToString(CultureInfo.CurrentCulture))
                End If
                ' The protocol stores the unsigned batch quantity as a plain invariant number,
                ' without quotes.
                tableExportValues.Append(", " & Math.Abs(reader.GetDecimal("MengeCharge")).ToString(CultureInfo.InvariantCulture))
            Else
                If cultureInvariant Then
                    textBuilder.AppendFormat(";{0}", Math.Abs(reader.GetDecimal("Menge")).ToString(CultureInfo.InvariantCulture))
                Else
                    textBuilder.AppendFormat(";{0}", Math.Abs(reader.GetDecimal("Menge")).ToString(CultureInfo.CurrentCulture))
                End If
                tableExportValues.Append(", " & Math.Abs(reader.GetDecimal("Menge")).ToString(CultureInfo.InvariantCulture))
            End If

            ' Charge
            textBuilder.AppendFormat(";{0}", reader.GetString("Charge"))
            tableExportFields.Append(", Charge")
            tableExportValues.Append(", " & SqlStrings.ToSqlString(reader.GetString("Charge")))

            ' Erstellungsdatum
            textBuilder.AppendFormat(";{0}", reader.GetDateTime("USER_Erstelltdatum").Date.ToString("yyyyMMdd"))
            ' Zeit
            textBuilder.Append(reader.GetDateTime("USER_Erstelltdatum").TimeOfDay.ToString("hhmm"))


            ' Verfallsdatum
            textBuilder.AppendFormat(";{0}", reader.GetDateTime("Verfallsdatum").Date.ToString("yyyyMMdd"))
            tableExportFields.Append(", MHD")
            tableExportValues.Append(", " & DateTimeHelper.DateToAdo(reader.GetDateTime("Verfallsdatum"), False))

            ' Freigabestatus
            tableExportFields.Append(", Freigabe")
            ' A non-zero IstFreigegeben writes two blanks, and every other value writes GS. This
            ' export has no quarantine code.
            If ConversionHelper.ToInt16(reader.GetValue("IstFreigegeben")) <> 0 Then
                textBuilder.AppendFormat(";{0}", KZ_FREIGEGEBEN)
                tableExportValues.Append(", " & SqlStrings.ToSqlString(KZ_FREIGEGEBEN))
            Else
                textBuilder.AppendFormat(";{0}", KZ_GESPERRT)
                tableExportValues.Append(", " & SqlStrings.ToSqlString(KZ_GESPERRT))
            End If


            ' Transporteinheit
            textBuilder.AppendFormat(";{0}", transporteinheit)
            ' The unit name comes from the caller, not from the row, so every line of one export
            ' carries the same unit.
            tableExportFields.Append(", Transporteinheit")
            tableExportValues.Append(", " & SqlStrings.ToSqlString(transporteinheit))

            ' Produktionsauftragsnummer
            textBuilder.AppendFormat(";{0}", ConversionHelper.ToString(reader.GetInt32("ProdAuftragNr")))
            ' This value fills the last header column, FaBelID.
            tableExportFields.Append(", ProdAuftragNr")
            tableExportValues.Append(", " & ConversionHelper.ToString(reader.GetInt32("ProdAuftragNr")))


            ' speichern kompletten Datensatz
            Dim SQL As New Text.StringBuilder
            ' The INSERT runs before the line is returned; a failure throws, and the caller closes
            ' the file.
            SQL.AppendFormat("INSERT INTO {0}", TABLE_PROTOKOLL_NTE_EXPORT)
            SQL.AppendFormat(" ({0}) VALUES ({1})", tableExportFields.ToString, tableExportValues.ToString)

            man.MainDevice.GenericConnection.ExecuteNonQuery(SQL.ToString, True)

            ' Exportzeile übergeben
            dataText = textBuilder.ToString()

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Removes every protocol row of the export id, so that a run that reuses an id starts
    ''' numbering afresh instead of adding to older rows.
    ''' </summary>
    Private Shared Sub DeleteTransporteinheitExportProtokoll(ByVal man As Mandant, _
                                                ByVal exportBelegId As Int32)

        Dim builder As New Text.StringBuilder

        builder.AppendFormat("DELETE FROM {0}", ExportHelper.TABLE_PROTOKOLL_NTE_EXPORT)

        builder.Append(" WHERE Mandant = @Mandant")
        builder.Append(" AND BelID = @BelID")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(builder.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("BelID", GetType(Int32), exportBelegId)

        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Replaces the placeholders of a configured file name. $&amp;$ is always replaced; $BelID$,
    ''' $Belegnummer$, $Belegdatum$ and $A0Empfaenger$ each trigger a header lookup only when
    ''' present. Example: out\$&amp;$_$BelID$.txt with unit 4711 and BelID 123 becomes
    ''' out\4711_123.txt. Values are inserted as read, and ValidateFilename checks the result
    ''' afterwards.
    ''' </summary>
    Private Shared Function ExportDateiErsetzePlatzhalter(ByVal oMan As Mandant, _
                                                          ByVal exportDateiname As String, _
                                                          ByVal belId As Int32, _
                                                          ByVal belegErfassungsart As Erfassungsart, _
                                                          ByVal transporteinheit As String) As String

        Try

            ' Platzhalter für die Transporteinheit durch die tatsächliche Nummer austauschen
            exportDateiname = StringHelper.ReplaceString(exportDateiname, transporteinheit, "$&$")

            ' InStr returns a 1-based position, with 0 when the placeholder is absent.
            If InStr(1, exportDateiname, "$BelID$") > 0 Then
                exportDateiname = StringHelper.ReplaceString(exportDateiname, belId.ToString, "$BelID$")
            End If

            Dim builder As Text.StringBuilder
            Dim tmpVal As String

            ' Belegnummer and Belegjahr are looked up in the EK or VK header and formatted the
            ' same way as the number field in the export line.
            If InStr(1, exportDateiname, "$Belegnummer$") > 0 Then
                ' Belegnummer und Belegjahr aus dem Beleg ermitteln
                tmpVal = ""
                Dim tmpYearVal As String = ""

                builder = New Text.StringBuilder
                builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", oMan.Id, belId)

                If belegErfassungsart = Erfassungsart.EK Then
                    tmpVal = ConversionHelper.ToString(oMan.MainDevice.GenericConnection.Lookup.GetInt32("Belegnummer", TBL_EKBEL, builder.ToString, 0))
                    tmpYearVal = ConversionHelper.ToString(oMan.MainDevice.GenericConnection.Lookup.GetInt16("Belegjahr", TBL_EKBEL, builder.ToString, 0S))

                    ' The year and number pass through strings and back to integers before
                    ' formatting; missing headers give 0 for both.
                    tmpVal = oMan.WawiMethods.FormatBelegnummerEK(ConversionHelper.ToInt16(tmpYearVal), ConversionHelper.ToInt32(tmpVal))
                Else
                    tmpVal = ConversionHelper.ToString(oMan.MainDevice.GenericConnection.Lookup.GetInt32("Belegnummer", TBL_VKBEL, builder.ToString, 0))
                    tmpYearVal = ConversionHelper.ToString(oMan.MainDevice.GenericConnection.Lookup.GetInt16("Belegjahr", TBL_VKBEL, builder.ToString, 0S))

                    tmpVal = oMan.WawiMethods.FormatBelegnummer(ConversionHelper.ToInt16(tmpYearVal), ConversionHelper.ToInt32(tmpVal))
                End If

                exportDateiname = StringHelper.ReplaceString(exportDateiname, tmpVal, "$Belegnummer$")

            End If

            If InStr(1, exportDateiname, "$Belegdatum$") > 0 Then
                ' Belegdatum aus dem Beleg ermitteln
                tmpVal = ""

                builder = New Text.StringBuilder
                builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", oMan.Id, belId)

                If belegErfassungsart = Erfassungsart.EK Then
                    ' DateToGerman formats the document date; a missing header passes
                    ' Date.MinValue into it.
                    tmpVal = DateTimeHelper.DateToGerman(ConversionHelper.ToDateTime( _
                         oMan.MainDevice.GenericConnection.Lookup.GetDateTime("Belegdatum", TBL_EKBEL, builder.ToString, Date.MinValue)))
                Else
                    tmpVal = DateTimeHelper.DateToGerman(ConversionHelper.ToDateTime( _
                         oMan.MainDevice.GenericConnection.Lookup.GetDateTime("Belegdatum", TBL_VKBEL, builder.ToString, Date.MinValue)))
                End If

                exportDateiname = StringHelper.ReplaceString(exportDateiname, tmpVal, "$Belegdatum$")

            End If

            ' The recipient account is inserted as stored, and any character it holds that a file
            ' name cannot take makes the later validation fail.
            If InStr(1, exportDateiname, "$A0Empfaenger$") > 0 Then
                ' den Empfänger aus dem Beleg ermitteln
                tmpVal = ""

                builder = New Text.StringBuilder
                builder.AppendFormat("(Mandant = {0}) AND (BelID = {1})", oMan.Id, belId)

                If belegErfassungsart = Erfassungsart.EK Then
                    tmpVal = ConversionHelper.ToString( _
                         oMan.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_EKBEL, builder.ToString, ""))
                Else
                    tmpVal = ConversionHelper.ToString( _
                         oMan.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", TBL_VKBEL, builder.ToString, ""))
                End If

                exportDateiname = StringHelper.ReplaceString(exportDateiname, tmpVal, "$A0Empfaenger$")

            End If

            Return exportDateiname

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns True or throws OfficeLineException 25020. First, the FileInfo constructor rejects
    ''' names it cannot parse. Then the directory part is checked against GetInvalidPathChars and
    ''' the name part against GetInvalidFileNameChars. The offending characters are listed once
    ''' each, comma-separated, in the message.
    ''' </summary>
    Private Shared Function ValidateFilename(ByVal exportDateiname As String) As Boolean

        Try
            Dim directoryInfo As IO.FileInfo = Nothing
            Dim directoryName As String = ""
            Dim fileName As String = ""

            ' Collects each offending character once, even if it appears in both parts or several
            ' times.
            Dim invalidChars As IList(Of Char) = New List(Of Char)
            Dim invalidCharsPath() As Char = IO.Path.GetInvalidPathChars()
            Dim invalidCharsName() As Char = IO.Path.GetInvalidFileNameChars

            Try
                ' Die eigentliche Überprüfung auf Regelkonformität übernimmt das FileInfo Objekt
                ' eine Exception wird bei ungültigen Zeichen generiert und aufgefangen.
                directoryInfo = New IO.FileInfo(exportDateiname)
                directoryName = directoryInfo.DirectoryName
                fileName = directoryInfo.Name
            Catch ex As Exception
                ' Verzeichnisname ungültig
                directoryName = ""
                fileName = ""

                ' Any failure of FileInfo is reported as invalid characters, whatever the actual
                ' cause.
                Throw New OfficeLineException(25020, _
                                              String.Format("Der Dateiname '{0}' enthält unzulässige Zeichen.", _
                                                            exportDateiname))
            End Try

            directoryInfo = Nothing

            ' prüfen ob Directory- oder Filename angegeben ist
            If Len(directoryName) > 0 Or Len(fileName) > 0 Then
                ' prüfen enthaltener Zeichen und akkumulieren der Meldung
                For Each invalidChar As Char In invalidCharsPath
                    ' Only the directory part is tested against the path characters, and the name
                    ' part against the file-name characters below.
                    If directoryName.Contains(CStr(invalidChar)) Then
                        If Not invalidChars.Contains(invalidChar) Then invalidChars.Add(invalidChar)
                    End If
                Next
                ' The file-name set is stricter than the path set; for example, it includes the
                ' directory separators.
                For Each invalidChar As Char In invalidCharsName
                    If fileName.Contains(CStr(invalidChar)) Then
                        If Not invalidChars.Contains(invalidChar) Then invalidChars.Add(invalidChar)
                    End If
                Next
            Else
                ' Dateiname ungültig
                Throw New OfficeLineException(25020, _
                                              String.Format("Der Dateiname '{0}' enthält unzulässige Zeichen.", _
                                                            exportDateiname))
            End If


            ' With no offending characters the method falls through and returns True.
            If invalidChars.Count > 0 Then
                ' unzulässige Zeichen im Dateinamen/Verzeichnispfad entdeckt
                Dim invalidChars_Detail As String = ""

                For Each invalidChar As Char In invalidChars
                    ' Example: '*' and '?' produce the detail "*,?".
                    If invalidChars_Detail.Length > 0 Then invalidChars_Detail &= ","
                    invalidChars_Detail &= CStr(invalidChar)
                Next

                Throw New OfficeLineException(25020, _
                                              String.Format("Der Dateiname '{0}' enthält unzulässige Zeichen. {1}", _
                                                            exportDateiname, invalidChars_Detail))
            End If


            Return True

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function


    ' Text File anlegen
    Private Shared Sub CreateTextFile(ByVal dateiname As String)

        ' Creates any missing directories and then an empty file. Dispose releases the handle at
        ' once, so FileOpen can open the file afterwards. An existing file is left alone.
        Try
            ' prüfen ob die Datei bereits vorhanden ist
            If Not IO.File.Exists(dateiname) Then
                Dim ok As Boolean = True
                Dim directoryInfo As IO.FileInfo = Nothing
                Dim directoryName As String = ""
                Dim fileName As String = ""
                Dim sharedDir As IO.DirectoryInfo = Nothing

                Try
                    directoryInfo = New IO.FileInfo(dateiname)
                    directoryName = directoryInfo.DirectoryName
                    fileName = directoryInfo.Name

                    ' prüfen ob Pfad vorhanden ist und gegebenenfalls anlegen
                    If Not String.IsNullOrEmpty(directoryName) Then
                        If Not IO.Directory.Exists(directoryName) Then
                            ' CreateDirectory creates all missing levels of the path in one call.
                            sharedDir = IO.Directory.CreateDirectory(directoryName)
                            sharedDir = Nothing

                        End If

                    End If
                Catch ex As Exception
                    directoryName = ""
                    fileName = ""

                    Throw
                Finally
                    directoryInfo = Nothing
                End Try
                ' File.Create would truncate an existing file, but the Exists check above means it
                ' only runs for new ones.
                IO.File.Create(dateiname).Dispose()
            End If

        Catch ex As Exception
            Throw
        End Try


    End Sub


    ''' <summary>
    ''' Zurückgeben der 'ZielLagerplatzID' aus der Tabelle 'abaTransporteinheiten'
    ''' der Transporteinheit 'transporteinheit'
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="transporteinheit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function LookupTransporteinheitZielLagerplatzId(ByVal man As Mandant, _
                                                             ByVal transporteinheit As String) As Integer

        ' The lookup's default 0 is returned when the unit has no row or no target place; callers
        ' compare storage codes derived from this id.
        Dim builder As New Text.StringBuilder

        builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                             man.Id, SqlStrings.ToSqlString(transporteinheit))

        Return man.MainDevice.GenericConnection.Lookup.GetInt32("ZielLagerplatzID", TABLE_TRANSPORTEINHEITEN, builder.ToString, 0)

    End Function


    ''' <summary>
    ''' Counts a unit as closed when IsValidDate accepts its GeschlossenDatum. The lookup's default
    ''' Date.MinValue is what IsValidDate sees when no value is found.
    ''' </summary>
    Private Shared Function LookupTransporteinheitGeschlossen(ByVal man As Mandant, _
                                                              ByVal transporteinheit As String) As Boolean

        Dim builder As New Text.StringBuilder

        builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                             man.Id, SqlStrings.ToSqlString(transporteinheit))

        Dim geschlossenDatum As Date = ConversionHelper.ToDateTime(man.MainDevice.GenericConnection.Lookup.GetDateTime("GeschlossenDatum", TABLE_TRANSPORTEINHEITEN, builder.ToString, Date.MinValue))

        If DateTimeHelper.IsValidDate(geschlossenDatum) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks ExportiertDatum the same way; the result only drives a warning and never stops an
    ''' export.
    ''' </summary>
    Private Shared Function LookupTransporteinheitExportiert(ByVal man As Mandant, _
                                                             ByVal transporteinheit As String) As Boolean

        Dim builder As New Text.StringBuilder

        builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                             man.Id, SqlStrings.ToSqlString(transporteinheit))

        Dim exportiertDatum As Date = ConversionHelper.ToDateTime( _
            man.MainDevice.GenericConnection.Lookup.GetDateTime("ExportiertDatum", TABLE_TRANSPORTEINHEITEN, builder.ToString, Date.MinValue))

        If DateTimeHelper.IsValidDate(exportiertDatum) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Called after the file is closed. The update is a separate statement from the protocol
    ''' inserts, so an earlier failure leaves the date unchanged.
    ''' </summary>
    Private Shared Sub TransporteinheitSetExportDatum(ByVal man As Mandant, _
                                                      ByVal transporteinheit As String, _
                                                      ByVal exportDatum As Date)

        Dim builder As New Text.StringBuilder

        builder.AppendFormat("(Mandant = {0}) AND (Transporteinheit = {1})", _
                             man.Id, SqlStrings.ToSqlString(transporteinheit))

        Dim cmd As New Text.StringBuilder

        cmd.AppendFormat("UPDATE {0}  SET ExportiertDatum = {1}", TABLE_TRANSPORTEINHEITEN, DateTimeHelper.DateToAdo(exportDatum, True))
        cmd.AppendFormat(" WHERE {0}", builder.ToString)

        man.MainDevice.GenericConnection.ExecuteNonQuery(cmd.ToString, True)

    End Sub

    ''' <summary>
    ''' Erstellen einer neuen (mit TAN versehenen) Transporteinheit
    ''' mit dem übergebenen Ziellagerplatz
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="zielLagerplatzId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CreateNewTransporteinheit(ByVal man As Mandant, ByVal zielLagerplatzId As Integer) As String

        ' Draws the next number for the transport unit prefix; the number as text becomes the unit
        ' name.
        Dim tan As String = ""
        Dim errors As New ApplicationStateInfo


        ' Erstellung einer neuen Transporteinheitsnummer
        Dim tanNummer As Integer = Global.belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, TAN_PRAEFIX_TRANSPORTEINHEIT, 1)

        ' The unit name is the plain number without padding.
        tan = ConversionHelper.ToString(tanNummer)

        ' Anlegen einer neuen Transporteinheit mit der zugehörigen TAN-Nummer
        If Not BasicFunctions.TransporteinheitErstellen(man, tan, zielLagerplatzId, errors) = True Then
            ' A failed creation throws with the collected error summary, so callers never receive
            ' a name without a unit row.
            Dim errText As String = String.Format("Das Anlegen der Transporteinheit '{0}' ist fehlgeschlagen! {1}", tan, errors.GetDescriptionSummary)
            Throw New OfficeLineException(25020, errText)
        End If

        Return tan

    End Function

    ''' <summary>
    ''' Sends through EmailProvider. The attachment string is split with del, Expression.Count and
    ''' Expression.Parse (1-based index), and empty parts are skipped. AllowEdit True is set before
    ''' Send. The result is True on success. When errors is given, a failure is appended to it;
    ''' otherwise exceptions propagate.
    ''' </summary>
    Public Shared Function SendMapiMail(ByVal sendTo As String, _
                                      ByVal from As String, _
                                      ByVal subject As String, _
                                      ByVal messageText As String, _
                                      ByVal attachments As String, _
                                      Optional ByVal del As String = ",", _
                                      Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean

        ' Mails via MAPI versenden
        Dim email As EmailProvider = Nothing

        Try
            email = New EmailProvider

            email.To = sendTo
            email.Text = messageText
            email.Subject = subject

            If Not Info.IsNullOrEmpty(attachments) Then
                ' The count is converted to Int16, which limits the loop to Int16 counts.
                Dim countAttachments As Int16 = CShort(Expression.Count(attachments, del))

                For i As Int16 = 1 To countAttachments
                    Dim attachName As String = Expression.Parse(attachments, i, del)

                    If Not Info.IsNullOrEmpty(attachName) Then
                        email.Attachments.Add(attachName)
                    End If
                Next
            End If

            ' über die Eigenschaft 'AllowEdit' wird eingestellt ob die Mail vor der 
            ' Versendung überarbeitet werden kann
            email.AllowEdit = True

            ' A failed Send with errors present adds an error and returns False; without errors it
            ' returns False silently.
            If email.Send Then
                Return True
            Else
                If errors IsNot Nothing Then
                    errors.AppendError(25020, "E-mail senden fehlgeschlagen.")
                End If
                Return False
            End If
        Catch ex As Exception
            ' With errors given, the exception is recorded and the function ends without a Return,
            ' giving its default False.
            If errors IsNot Nothing Then
                errors.AppendException(ex)
            Else
                Throw
            End If
        End Try


    End Function

    ''' <summary>
    ''' Sends through SmtpClient after two configuration reads. The general admin mail settings must
    ''' have Versand switched on, and the export's SMTP property must be present; a missing one
    ''' returns False, appending its error only when errors was given. Attachments are split with
    ''' del. Any failure is appended to errors and returns False, or without errors it is thrown as
    ''' OfficeLineException 25020.
    ''' </summary>
    Public Shared Function SendSmtpMail(ByVal man As Mandant, _
                                      ByVal sendTo As String, _
                                      ByVal from As String, _
                                      ByVal subject As String, _
                                      ByVal messageText As String, _
                                      ByVal attachments As String, _
                                      Optional ByVal del As String = ",", _
                                      Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean


        ' Mails via SMTP versenden

        Dim smtp As SmtpClient = Nothing

        Try

            Dim smtpServer As String = ""
            Dim smtpPort As Integer = 0
            Dim useAuthentication As Boolean = False
            Dim skipCertValidation As Boolean = False
            Dim useSSL As Boolean = False

            Dim smtpUser As String = ""
            Dim smtpPassword As String = ""

            ' ev. abweichende Kontoinformation zur Versendung des Exports verwenden
            Dim smtpServerExport As String = ""
            Dim popServerExport As String = ""
            Dim smtpPortExport As Integer = 0
            Dim useAuthenticationExport As Boolean = False
            Dim smtpUserExport As String = ""
            Dim smtpPasswordExport As String = ""

            Dim attachList As List(Of String)

            ' einlesen der Konfigurationsdaten für Emailversand
            Dim emailVersendetWerden As Boolean = True
            ' Each configuration read gets its own info object, whose messages are copied out only
            ' when the caller supplied errors.
            Dim errorsAllgemeineEmailEinstellungen As ApplicationStateInfo = New ApplicationStateInfo

            ' Allgemeine Einstellungen aus der Administration
            If Not ReadEmailSmtpConfig(man, smtpServer, smtpPort, useAuthentication, useSSL, skipCertValidation, errorsAllgemeineEmailEinstellungen) Then
                ' Callers in this class pass errors as Nothing, so a disabled general mail setting
                ' ends the send with False and leaves no message.
                If Not errors Is Nothing Then
                    errorsAllgemeineEmailEinstellungen.CopyTo(errors)
                End If
                Return False
            End If

            Dim emailversendenAusEinstellungenPaletten As Boolean = True
            Dim errorsEmaileinstellungenPaletten As ApplicationStateInfo = New ApplicationStateInfo

            ' Sondereinstellungen für den Palettenexport
            If Not ReadEmailSmtpConfigPalettenExport(man, smtpServerExport, popServerExport, smtpPortExport, useAuthenticationExport, smtpUserExport, smtpPasswordExport, errorsEmaileinstellungenPaletten) Then
                ' Without the export's SMTP property, sending stops here, even when the general
                ' settings are complete.
                If Not errors Is Nothing Then
                    errorsEmaileinstellungenPaletten.CopyTo(errors)
                End If
                Return False
            End If

            ' The general settings never fill in a user, so whenever they require authentication
            ' the export's credentials are taken over. Only user, password and the authentication
            ' flag are taken; server and port stay those of the general settings.
            If Info.IsNullOrEmpty(smtpServer) OrElse Info.IsNullOrEmpty(smtpPort) OrElse (useAuthentication AndAlso Info.IsNullOrEmpty(smtpUser)) Then
                ' Anmeldedaten aus den Einstellungen für den Palettenexport verwenden
                smtpUser = smtpUserExport
                smtpPassword = smtpPasswordExport
                useAuthentication = useAuthenticationExport
            End If


            ' The same test runs again after the takeover; if it still fails, the exception is
            ' caught below and reported like a send failure.
            If Info.IsNullOrEmpty(smtpServer) OrElse Info.IsNullOrEmpty(smtpPort) OrElse (useAuthentication AndAlso Info.IsNullOrEmpty(smtpUser)) Then
                Throw New OfficeLineException(25020, _
                                              String.Format("E-mail-Konfiguration unvollständig. {0}", ""))
            End If

            attachList = New List(Of String)

            ' vorbereiten Anhänge
            If Not Info.IsNullOrEmpty(attachments) Then
                ' The attachment string is split the same way as in SendMapiMail, with empty parts
                ' skipped.
                Dim countAttachments As Int16 = CShort(Expression.Count(attachments, del))

                For i As Int16 = 1 To countAttachments
                    Dim attachName As String = Expression.Parse(attachments, i, del)

                    If Not Info.IsNullOrEmpty(attachName) Then
                        attachList.Add(attachName)
                    End If
                Next
            End If

            Try
                ' The client is built from the general server, port and the Security flag as SSL,
                ' together with the possibly taken-over credentials and the certificate-skip flag.
                smtp = New SmtpClient(smtpServer, smtpPort, useSSL, _
                                      useAuthentication, smtpUser, _
                                      smtpPassword, _
                                      skipCertValidation)


                ' Empty strings are passed for the two arguments after the recipient; the whole
                ' sendTo string, possibly several addresses joined with ",", is handed on
                ' unchanged.
                smtp.Send(from, sendTo, "", "", _
                          subject, messageText, False, attachList)


            Catch ex As Exception
                Throw
            End Try

            Return True

        Catch ex As Exception
            ' The error entry holds the message text, and the exception is appended as well for
            ' its details.
            If Not errors Is Nothing Then
                errors.AppendError(25020, String.Format("E-mail senden fehlgeschlagen. {0}", ex.Message))
                errors.AppendException(ex)
            Else
                Throw New OfficeLineException(25020, _
                                              String.Format("E-mail senden fehlgeschlagen. {0}", ex.Message))
            End If

            Return False

        End Try


    End Function

    ''' <summary>
    ''' Reads the general mail settings from UsysSetup rows with Tree Admin and Token MailSettings.
    ''' It returns False with an error when Versand is not true. Otherwise it fills server, port,
    ''' the authentication flag, the Security flag and the certificate-skip flag, and returns True.
    ''' The flags default to "0" when a row is missing.
    ''' </summary>
    Private Shared Function ReadEmailSmtpConfig(ByVal man As Mandant, _
                                                ByRef server As String, _
                                                ByRef port As Integer, _
                                                ByRef useAuthentication As Boolean, _
                                                ByRef security As Boolean, _
                                                ByRef skipCertValidation As Boolean, _
                                                ByVal errors As ApplicationStateInfo) As Boolean

        ' errors is ByVal, so replacing Nothing here only lets the method append without checks;
        ' the caller does not see this new object.
        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Try


            Dim found As Boolean = True

            Dim prop As String = ""
            Dim propValue As String = ""

            ' versenden von Mails aktiviert ?
            prop = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "Tree = 'Admin' AND Token = 'MailSettings' AND Property = 'Versand'", "0")

            ' Versand defaults to "0" when the row is missing, so mail stays off unless it is
            ' explicitly enabled.
            If Not ConversionHelper.ToBoolean(prop) Then
                If Not errors Is Nothing Then
                    errors.AppendError(25020, "SMTP-Server ist nicht konfiguriert.")
                End If
                Return False
            End If

            found = True


            ' Servername
            propValue = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "(Tree='Admin') AND (Token='MailSettings') AND (Property='Server')", "")
            server = ConversionHelper.ToString(propValue)

            found = True


            ' Server-Port
            propValue = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "(Tree='Admin') AND (Token='MailSettings') AND (Property='Port')", "")
            ' The port is stored as text and converted here; the caller then decides whether the
            ' resulting value counts as set.
            port = ConversionHelper.ToInt32(propValue)

            found = True


            ' muss sich beim Server authentifiziert werden
            propValue = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "(Tree='Admin') AND (Token='MailSettings') AND (Property='Authentifizierung')", "0")
            useAuthentication = ConversionHelper.ToBoolean(propValue)

            found = True


            ' muss die gesicherte Verbindung benutzt werden
            propValue = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "(Tree='Admin') AND (Token='MailSettings') AND (Property='Security')", "0")
            ' The Security setting is what SendSmtpMail passes to SmtpClient as its SSL flag.
            security = ConversionHelper.ToBoolean(propValue)

            found = True


            ' soll die Prüfung des Zertifikats übersprungen werden
            propValue = man.MainDevice.GenericConnection.Lookup.GetString("Value", "UsysSetup", "(Tree='Admin') AND (Token='MailSettings') AND (Property='SkipCertValidation')", "0")
            skipCertValidation = ConversionHelper.ToBoolean(propValue)

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the export's own SMTP settings from the MANPROP_EXPORT_EMAIL_KONFIG parameter string.
    ''' It returns False with an error when the property is empty; otherwise it extracts the values
    ''' with Expression.GetParameter and returns True.
    ''' </summary>
    Private Shared Function ReadEmailSmtpConfigPalettenExport(ByVal man As Mandant, _
                                            ByRef smtpServer As String, _
                                            ByRef popServer As String, _
                                            ByRef port As Integer, _
                                            ByRef useAuthentication As Boolean, _
                                            ByRef smtpUser As String, _
                                            ByRef smtpPassword As String, _
                                            ByVal errors As ApplicationStateInfo) As Boolean

        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        Try

            Dim found As Boolean = True

            Dim prop As String = ""

            ' Einstellung für den Mailversand vorhanden ?
            prop = ConversionHelper.ToString(man.PropertyManager.GetValue(MANPROP_EXPORT_EMAIL_KONFIG))

            ' An empty property is treated as not configured, which makes SendSmtpMail stop before
            ' any send attempt.
            If Info.IsNullOrEmpty(prop) Then
                If Not errors Is Nothing Then
                    errors.AppendError(25020, "SMTP-Server ist nicht konfiguriert.")
                End If
                Return False
            End If

            ' Es werden die einzelnen Parameter aus der Einstellung extrahiert
            smtpServer = Expression.GetParameter(prop, "SMTPServer", "")
            ' A missing ServerPort gives 0, and a missing POP3Authentication gives false;
            ' SendSmtpMail takes over only the authentication flag, user and password from these
            ' values.
            port = ConversionHelper.ToInt32(Expression.GetParameter(prop, "ServerPort", "0"))
            useAuthentication = ConversionHelper.ToBoolean(Expression.GetParameter(prop, "POP3Authentication", "0"))
            popServer = Expression.GetParameter(prop, "POPServer", "")
            smtpUser = Expression.GetParameter(prop, "Username", "")
            smtpPassword = Expression.GetParameter(prop, "Password", "")

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

End Class
