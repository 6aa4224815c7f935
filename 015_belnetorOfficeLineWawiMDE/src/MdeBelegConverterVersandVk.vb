Imports belnetor.Mde
Imports belnetor.Mde.Grundlagen
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE.BusinessLogic
Imports belnetor.Shared.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Text
''' <summary>
''' Versandkonverter für Verkaufsbelege mit Paletten
''' </summary>
Public Class MdeBelegConverterVersandVk
    Inherits MdeBelegConverterBaseAbf

#Region "Events"
    '------------------------------------------------------------------------------------------------------------------------------------------------
    ' Events
    '------------------------------------------------------------------------------------------------------------------------------------------------

    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region

#Region "Members"
    '------------------------------------------------------------------------------------------------------------------------------------------------
    ' Properties/Members
    '------------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Manager, der für die jeweilige Auftragsart zuständig ist
    ''' </summary>
    Private _palettenManager As IPalettenManager

    ''' <summary>
    ''' Manager, stellt Paletten zur Verfügung
    ''' </summary>
    Private _palettenDataProvider As IPalettenDataProvider

    ''' <summary>
    ''' Palettenintegration aktiv?
    ''' </summary>
    Private _mitPaletten As Boolean

#End Region

#Region "Konstruktoren"
    '-----------------------------------------------------------------------------------------------------------------------------------------------
    ' Konstruktoren
    '-----------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' defaultkonstruktor
    ''' </summary>
    Public Sub New()
        ' Only the data provider is created here. The pallet manager follows per source document
        ' in LoadQuellBeleg.
        InitializeObjects()
    End Sub
#End Region

#Region "Mde Beleg- und Auftragserzeugung"
    '------------------------------------------------------------------------------------------------------------------------------------------------
    ' Mde Beleg- und Auftragserzeugung
    '------------------------------------------------------------------------------------------------------------------------------------------------

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBelegart As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, modeAutoFreigabe As MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES, ByVal suppressMessages As Boolean, ByVal message As Renlarex.OfficeLine.Wawi.Basic.Message, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Try
            If MyBase.Initialize(man, belegjahr, mdeBelegart, erfassungsart, modeAutoFreigabe, suppressMessages, message, errors) Then
                SetAbfFreigabeMode(AbfFreigabeModes.AbfFreigabeModeVersandVk)

                '-----------------------------------------
                'Palettenintegration initialisieren
                _mitPaletten = MdeBasicFunctions.HatRVB()
                ' Pallet integration needs both HatRVB and the pallet licence. Without either one,
                ' this converter refuses to initialise.
                If _mitPaletten Then _mitPaletten = MdeBasicFunctions.HatPalettenLizenz(man, True)
                If Not _mitPaletten Then Throw New OfficeLineException(5405, "Palettenverwaltung erforderlich")

                '-------------------------------------------
                'Prüfen, ob der Standardartikel festgelegt ist
                If String.IsNullOrEmpty(ConversionHelper.ToString(man.PropertyManager.GetValue(250200478))) Then
                    ' The default article is the fallback for pallets without a load carrier
                    ' article, so it must be set before any release.
                    Throw New OfficeLineException(5405, My.Resources.errStandardartikelFuerVersandbelegeNichtFestgelegt)
                End If

                Return True
            End If
            Return False
        Catch ex As Exception
            ' Without an Errors collection the exception propagates. Otherwise it is logged, and
            ' the function returns False, the default of a Boolean function that ends without
            ' Return.
            If Me.Errors Is Nothing Then Throw
            LogError(ex, Me.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Manuierung von Belegen, abhängig vom MDE-Belegtyp
    ''' </summary>
    ''' <param name="belIdList">Liste der BelegHandles, die freigegeben werden sollen</param>
    ''' <param name="posMode">Positionsmodus, zu Belegfreigabe (freigegebene, nicht freigegebene oder alle Positionen freigeben)</param>
    ''' <param name="allBelege">Legt fest, ob alle Belege des Konverters freigegeben werden sollen (s.u. MdeKonverter)</param>
    Public Overrides Function BelegFreigabeAbf(ByVal belIdList As String, ByVal posMode As MdeEnum.MDE_BELEGFREIGABE_POS_MODES, ByVal posIdList As String, ByVal allBelege As Boolean, ByVal mdeUser4Beleg As String) As Boolean

        Dim bReturn As Boolean = True
        Dim sCurrentVersandarten As String = String.Empty
        Dim sCurrentArbelPosIDList As String = String.Empty
        Dim hasError As Boolean = False
        Dim errText As String = String.Empty
        Dim currBelID As Integer = 0
        Dim Anzahl As Integer = 0


        'Wenn mehrere Belege anstehen, stellt sich zunächst die Frage, ob die zu freigebenden Belege in ein oder mehrere AuftragsMDEBelege freigegeben werden.

        Try

            '------------------------------------------------------------------------
            'Prüfen auf unterschiedliche Versandarten und Belegsplitting
            '------------------------------------------------------------------------
            Anzahl = 0
            If Len(belIdList) > 0 Then
                'Dazu die anzahl der Belege im Kommaseparierten Belegstring belIdList ermitteln.(Alle Belegnummern sind kommasepariert)
                Anzahl = Expression.Count(belIdList, ",")
            End If

            If Anzahl = 1 Then
                'Wenn anzahl = 1, dann darf der Beleg nicht eine 0 sein.
                currBelID = Renlarex.Core.Tools.ConversionHelper.ToInt32(Expression.Parse(belIdList, 1, ","))
            End If

            'Wenn die Anzahl der Belege im Kommaseparierten Belegstring belIdList = 0 ist, hat die Abfrage kein Treffer ergeben und deshalb nichts zum Freigeben.
            If Anzahl = 0 OrElse (Anzahl = 1 AndAlso currBelID = 0) Then

                'Fehlermeldung anzeigen und Error setzen. (kein Freigebendener Beleg gefunden)
                hasError = True
                ' Reached for an empty list, or for a single entry that does not parse to a
                ' non-zero ID. The exception is logged into Errors below and rethrown.
                Throw New OfficeLineException(My.Resources.errNoBelegForFreigabe)

            End If

            '------------------------------------------------------------------------
            'Split noch nicht entschieden
            '------------------------------------------------------------------------
            Dim recCountVersand As Integer = 0

            'Die übergebene Liste der Belege, wird nach Versandart gruppiert.
            Dim whereClausel As String = String.Format("(Mandant = {0}) AND (BelID IN ( {1} ))", Man.Id, ToSqlIdList(belIdList))

            'Tabelle und Datenselektion aus Zugriffsvariablen bereitstellen
            Dim sql As String = "SELECT DISTINCT Versand FROM {0} WITH(ReadUncommitted) WHERE {1}"

            'Prüfen, ob es sich um einen Kunden- oder Lieferantenbeleg handelt.
            If Erfassungsart = Erfassungsart.Beschaffung Then
                ' Purchase documents are read from KHKEKBelege and all others from KHKVKBelege.
                ' The same choice is made at each query below.
                sql = String.Format(sql, "KHKEKBelege", whereClausel)
            Else
                sql = String.Format(sql, "KHKVKBelege", whereClausel)
            End If

            'Ermitteln,ob die Belegliste nur eine Versandart enthält, oder ob es mehrere sind
            'recordset holen
            Using rec2 As IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql)
                'Record Positionieren
                While rec2.Read()
                    ' Each row is one distinct Versand value, so this counts the shipping methods
                    ' in the list.
                    recCountVersand += 1
                End While
            End Using


            ' Only more than one distinct shipping method forces a split. One method, or none
            ' found, falls through to a single release of the whole list.
            If recCountVersand > 1 Then  '- mehr als eine Versandart vorhanden, => in separate Belege splitten

                '-------------------------------------------------------------------------------
                'Datenstring für die freizugebenden Belege erstellen
                '-------------------------------------------------------------------------------

                'Belege nach Versandart gruppeniert holen (Key = Versandart, Value = BelIDs)
                Dim BelIdsVersandartListe As New Dictionary(Of String, String)

                ' ToSqlIdList keeps only integer entries, so nothing else reaches the IN clause.
                whereClausel = String.Format("(Mandant = {0}) AND (BelID IN ( {1} ))", Man.Id, ToSqlIdList(belIdList))

                'Tabelle und Datenselektion aus Zugriffsvariablen bereitstellen
                sql = "SELECT BelID, Versand FROM {0} WITH(ReadUncommitted) WHERE {1} ORDER BY Versand"

                'Prüfen, ob es sich um einen Kunden- oder Lieferantenbeleg handelt.
                If Erfassungsart = Erfassungsart.Beschaffung Then
                    sql = String.Format(sql, "KHKEKBelege", whereClausel)
                Else
                    sql = String.Format(sql, "KHKVKBelege", whereClausel)
                End If

                Using rec3 As IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql)

                    Dim Versand As String = String.Empty
                    Dim Belegeliste As String = String.Empty


                    ' Builds one comma-separated BelID list per shipping method. For example, rows
                    ' (5,'A'), (9,'B') and (12,'A') give 'A' -> "5,12" and 'B' -> "9".
                    While rec3.Read

                        'Versandart auslesen
                        Versand = rec3.GetString("Versand")

                        'Wenn die Versandart noch nicht in der Dictionary
                        If BelIdsVersandartListe.ContainsKey(Versand) = False Then

                            'Versandart mit BelID hinzufügen
                            BelIdsVersandartListe.Add(Versand, rec3.GetInt32("BelID").ToString)

                        Else

                            'Wenn Es schon ein Beleg Gibt mit gleicher Versandart, wird dieser mit ,(Komma) angehängt.

                            'Wert der Versandart in der Dictionary aktualisieren
                            Belegeliste = BelIdsVersandartListe(Versand)

                            'Wenn die Belegliste unter der Versand schon ein Beleg enthält muss vor dem anhängen ein Delimiter dazwischen gesetzt werden. Wird sonst übersprungen.
                            If Len(Belegeliste) > 0 Then
                                Belegeliste += ","
                            End If

                            'Die BelID anhängen
                            Belegeliste += rec3.GetInt32("BelID").ToString

                            'Belegliste aktualiserien
                            BelIdsVersandartListe(Versand) = Belegeliste

                        End If

                    End While

                End Using

                '-----------------------------------------
                'Jeden zu freigebenden Beleg bearbeiten
                For Each versandart In BelIdsVersandartListe.Keys

                    Dim BelIDs As String = BelIdsVersandartListe(versandart)

                    'Listen pro Versandart zurücksetzen
                    sCurrentVersandarten = String.Empty
                    sCurrentArbelPosIDList = String.Empty

                    'Vorherigen Mde-Beleg verwerfen
                    If Not MdeBeleg Is Nothing Then MdeBeleg = Nothing

                    'Prüfen, wie viele BelIDs in der Liste enthalten sind
                    Dim anz As Integer = Expression.Count(BelIDs, ",")
                    ' Expression.Parse is indexed from 1 here, matching the loop start.
                    For p = 1 To anz

                        Dim currentArbeleId As String = String.Empty

                        'Falls vorher schon ein Problem bei der Initialisierung aufgetreten ist, keine weiteren Abarbeiten.
                        If hasError = True Then Exit For

                        'Id
                        currBelID = ConversionHelper.ToInt32(Expression.Parse(BelIDs, CShort(p), ","))

                        'Positions-IDs des Belegs aus der Positionsliste filtern
                        currentArbeleId = FilterBelPosIdList(posIdList, currBelID, ",")

                        'Alle gewaehlten BelId's, getrennt durch ","
                        If Len(sCurrentVersandarten) > 0 Then
                            sCurrentVersandarten = String.Format("{0}, ", sCurrentVersandarten)
                        End If

                        sCurrentVersandarten = String.Format("{0}{1}", sCurrentVersandarten, currBelID.ToString)

                        'Alle gewaehlten PosId's ("OP1234,OP3456,AP23212"), getrennt durch ","
                        If Len(sCurrentArbelPosIDList) > 0 Then
                            sCurrentArbelPosIDList = String.Format("{0}, ", sCurrentArbelPosIDList)
                        End If

                        sCurrentArbelPosIDList = String.Format("{0}{1}", sCurrentArbelPosIDList, currentArbeleId)

                        ' Reset so that a later exception is not reported against a document that
                        ' was already handled.
                        currBelID = 0

                    Next p

                    ' MdeBeleg was cleared at the start of this group, so the previous group's
                    ' document is not reused.
                    bReturn = BelegFreigabe(sCurrentVersandarten, sCurrentArbelPosIDList, posMode, allBelege, mdeUser4Beleg) AndAlso bReturn

                Next 'Liste mit BelIDs für eine versandart

                Return bReturn

            End If

            '------------------------------------------------------------
            'Nur eine Versandart: Alle Belege in einem Beleg freigeben
            '------------------------------------------------------------

            'Korrekter Beleg gefunden => Freigeben
            Return BelegFreigabe(belIdList, posIdList, posMode, allBelege, mdeUser4Beleg)

        Catch ex As Exception

            ' currBelID is only non-zero while a single document is being handled, so the message
            ' names that document. Otherwise the failure is reported for the whole release.
            If (currBelID > 0) Then
                Errors.AppendError(5405, String.Format(My.Resources.errFreigabeForBelegX0FailedX1, currBelID, ex.Message))
            Else
                Errors.AppendError(5405, String.Format(My.Resources.errBelegFreigabeFailedX0, ex.Message))
            End If

            ' The whole original list is logged as failed before the exception is passed on.
            AddMdeProtokollItem(belIdList, True)

            Throw

        Finally

            'Noch nicht gespeicherte Protokolleinträge speichern
            If MdeProtokoll.Any(Function(p As MdeProtokollItem) p.ID = 0) Then
                ' Protocol entries with ID 0 are not stored yet. They are saved on success and on
                ' failure alike.
                MdeProtokoll.Where(Function(p As MdeProtokollItem) p.ID = 0).ToList.ForEach(Sub(x) x.Save())
            End If

        End Try

    End Function

    ''' <summary>
    ''' Quellbeleg laden und Palettenmanager initialisieren
    ''' </summary>
    Public Overrides Function LoadQuellBeleg(key As String) As Object
        Dim abfBeleg As Beleg = Nothing

        Try
            ' The pallet manager depends on the loaded source document and is used to look up
            ' pallet master data during position conversion. The source document must therefore be
            ' loaded before its positions are converted.
            abfBeleg = DirectCast(MyBase.LoadQuellBeleg(key), Beleg)

            '------------------------------------------------------------------------------
            'Palettenmanager initialisieren; Quellbelegart des Belegkonverters ergibt sich aus dem jeweiligen Pos- oder Stücklistentyp
            _palettenManager = PalettenIntegrationFactory.GetPalettenManager(Man, abfBeleg)

            Return abfBeleg

        Catch ex As Exception

            Throw New OfficeLineException(5405, String.Format("Quellbeleg initialisieren fehlgeschlagen. {0}", ex.Message))

        End Try

    End Function

    ''' <summary>
    ''' Freigabe vorbereiten:
    ''' (priv.) Eigenschaft IstSammelempfaenger ermitteln
    ''' </summary>
    Public Overrides Sub PrepareFreigabe()

        ' Collective recipient is switched off first so that each recipient keeps its own position
        ' filtering. Below, it is switched back on only for a collective release that spans more
        ' than one shipping method.
        MyBase.PrepareFreigabe()

        '-----------------------------------------------
        'Sammelempfänger deaktivieren (in dieser Datenkonstellation nicht so sinnvoll), da ansonsten keine Positionsfilterung für jeden einzelnen Empfänger möglich ist
        If IstSammelempfaenger Then IstSammelempfaenger = False

        '------------------------------------------------------------------------
        'Split noch nicht entschieden
        '------------------------------------------------------------------------
        If IstSammelbelegFreigabe Then
            Dim recCountVersand As Integer = 0

            '------------------------------------------------------------------------
            'Prüfen auf unterschiedliche Versandarten
            '------------------------------------------------------------------------
            Dim whereClausel As String = String.Format("(Mandant = {0}) AND (BelID IN ( {1} ))", Man.Id, ToSqlIdList(ParamBelIdList))

            'Tabelle und Datenselektion aus Zugriffsvariablen bereitstellen
            Dim sql As String = "SELECT DISTINCT Versand FROM {0} WITH(ReadUncommitted) WHERE {1}"

            'Prüfen, ob es sich um einen Kunden- oder Lieferantenbeleg handelt.
            If Erfassungsart = Erfassungsart.Beschaffung Then
                sql = String.Format(sql, "KHKEKBelege", whereClausel)
            Else
                sql = String.Format(sql, "KHKVKBelege", whereClausel)
            End If

            'Ermitteln,ob die Belegliste nur eine Versandart enthält, oder ob es mehrere sind
            'recordset holen
            Using rec2 As IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql)
                'Record Positionieren
                While rec2.Read()
                    recCountVersand += 1
                End While
            End Using

            ' With several shipping methods no single carrier can be the recipient, so
            ' GetBelegEmpfaenger falls back to the default customer or supplier.
            If recCountVersand > 1 Then  '- mehr als eine Versandart vorhanden, => in separate Belege splitten
                IstSammelempfaenger = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Abf-Beleg auf MDE-Beleg kopieren, Kopftexte wurden bereits in der Basisklasse eingetragen
    ''' </summary>
    ''' <param name="quellBeleg"></param>
    Public Overrides Sub ConvertBelegkopf(ByVal quellBeleg As Object)
        Dim quellBelegO = DirectCast(quellBeleg, Beleg)

        Try
            ' After the base conversion, VorgangID is set to 0 so that order creation does not
            ' write back into the source, which guards against a second release.
            MyBase.ConvertBelegkopf(quellBelegO)

            '----------------------------------
            'beim Empfang durch die Auftragserzeugung Mde-Beleg gegen Doppelfreigabe absichern -> nicht in die Quelle eintragen
            If MdeBeleg.VorgangID > 0 Then MdeBeleg.VorgangID = 0

            ' The prefix is added only once and the result is then cut to 50 characters. With
            ' shipping method 'S1', the prefix "Versandart: 'S1' " takes 17 of them, leaving 33
            ' for the previous matchcode.
            If Not InStr(MdeBeleg.Matchcode, "Versandart") > 0 Then
                MdeBeleg.Matchcode = String.Format("Versandart: '{0}' {1}", quellBelegO.Versand, MdeBeleg.Matchcode)

                If Len(MdeBeleg.Matchcode) > 50 Then MdeBeleg.Matchcode = Left(MdeBeleg.Matchcode, 50)

            End If

        Catch ex As Exception

            Throw

        End Try


    End Sub

    ''' <summary>
    ''' Kreditor oder Kunde in Auftrag in Abhängigkeit von der Versandart auf Standardartikel in Auftrag setzen
    ''' </summary>
    ''' <param name="quellBeleg"></param>
    Public Overrides Function GetBelegEmpfaenger(ByVal quellBeleg As Object) As String
        Dim AdresseNummer As String = String.Empty
        Dim quellBelegO = DirectCast(quellBeleg, Beleg)

        Try

            '--------------------------------------------
            'Prüfen, ob Sammelempfänger
            If IstSammelempfaenger Then

                ' IstSammelempfaenger is only true here when PrepareFreigabe found several
                ' shipping methods in one collective release.
                If Erfassungsart = Erfassungsart.Beschaffung Then

                    'Standardlieferant holen
                    AdresseNummer = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200445, String.Empty))
                    If Info.IsNullOrEmpty(AdresseNummer) Then Throw New OfficeLineException(My.Resources.errMdeSammellieferantNotdefined)

                Else
                    'Standardkunde holen
                    AdresseNummer = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200446, String.Empty))
                    If Info.IsNullOrEmpty(AdresseNummer) Then Throw New OfficeLineException(My.Resources.errMdeSammelkundeNotdefined)

                End If

            Else

                '--------------------------------------------
                ' einzelnen Kreditor oder Debitor anhand der Versandart holen
                AdresseNummer = GetVersandartenKreditor(Man, quellBelegO.Versand)
                ' In the normal case, the Versender stored for the document's shipping method
                ' becomes the recipient. An empty entry aborts the release of this document.
                If Info.IsNullOrEmpty(AdresseNummer) Then Throw New OfficeLineException(String.Format(My.Resources.errMdeLieferantFuerVersandartX0Notdefined, quellBelegO.Versand))
            End If

            Return AdresseNummer

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Hinzufügen einer Position in den Mde-Beleg
    ''' </summary>
    ''' <param name="pos">Beleg-Position</param>
    ''' <param name="stueck">Beleg-Komponente</param>
    ''' <param name="ebene">[Belegsystem] Stückliste-Ebene unterhalb des Beleg-Kopfes (pos = nothing, stueck = (ebene=)0-te Ebene ab Beleg-Sachkopf)</param>
    ''' <param name="mitSollChargen">Belegsystem: keine SollChargen auf Beleg-Stücklisten bzw. auf Beleg-Fertigungs-Stücklisten erzeugen</param>
    ''' <param name="mdePosParent">Übergeordnete MDE-Beleg-Position zu stueck bzw. zu "Beleg-Pos-Artikel mit Stückliste"</param>
    ''' <returns>MDEBelegposition</returns>
    Public Overrides Function ConvertAbfBelegPos2MdeBelegPos(pos As BelegPosition, stueck As BelegStueckliste, ebene As Integer,
                                                             mitSollChargen As Boolean, mdePosParent As MdeBelegPosition, ByRef mdePosResult As MdeBelegPosition) As Boolean

        Dim intStandort As Integer = 0
        Dim errMsg As String = String.Empty

        Dim paletten As PalettenCollectionBase = Nothing

        'Belegcheck
        If MdeBeleg Is Nothing Then Return False 'Exit Function

        ' Only article positions are converted, and all others count as done. These early returns
        ' lie outside the Try, so no timestamps are written for them.
        If (pos.Positionstyp <> Positionstyp.Artikel) Then Return True 'Exit Function

        Try

            '---------------------------------------------------------------------------------------------------------------------------------------------
            ' Checks durchlaufen
            '---------------------------------------------------------------------------------------------------------------------------------------------
            mdePosResult = Nothing

            If (stueck Is Nothing) Then
                SetTimestamp(pos, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)
            Else
                SetTimestamp(stueck, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_START)
            End If

            '--------------------------------------------------------------------------------------------------------------------------------
            ' Palettenkollektionen vorhanden

            If (Not _palettenDataProvider Is Nothing) Then

                'Palettensystem vorhanden; handelt es sich um Scanobjekt
                paletten = _palettenDataProvider.GetPaletten(Man, pos)

                ' A position without scanned pallets produces no capture line, and that is not an
                ' error.
                If ((paletten.Count = 0)) Then

                    '------------------------------------------------------------------------------
                    'kein Palettensystem mit erstmaligen Scan vorhanden
                    Return True

                End If

            End If

            '------------------------------------------------------------------------------
            'Einzelartikel: 
            '   allgemeine Check, ob Artikel überhaupt mde-relevant ist
            If (stueck Is Nothing) Then

                ' The MDE release check applies only to document positions. BOM components are
                ' left to the pallet manager.
                If (Not MdeBasicFunctions.ArtikelMitMdeFreigabe(Man, pos.Artikelnummer, pos.AuspraegungsHandle, MdeBeleg.MdeBelegKennzeichen)) Then

                    Return True

                End If

            Else
                ' Stuecklistenkomponenten werden durch den Palettenmanager bestimmt 
            End If

            '------------------------------------------------------------------------------
            'Paletten in Beleg freigeben oder Füllmengen eines Ladungsträgers in Abhängigkeit davon, ob sich die Stuecklistenposition oder die Position selber freigebenwird
            For Each pal As IPalette In paletten

                'äquivalente Palettendaten holen
                Dim palStamm As IPalette = _palettenManager.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr)


                'SucheFlag
                Dim found = True
                ' A pallet is identified by Versandeinheit plus Belegjahr. If any reference of any
                ' position in this MDE document already carries the pallet, it is skipped. A
                ' pallet that appears on several source positions therefore yields only one
                ' capture line.
                Dim palettenRefFound As Boolean = False

                'Sofern die gessuchten Parameter bereits vorhanden sind, die Palette überspringen
                For Each p As MdeBelegPosition In MdeBeleg.MdePositionenAll
                    For Each r As MdePositionReferenz In p.MdePosReferenzen
                        For Each m As MdePositionRefPal In r.MdePosRefPaletten
                            If m.Versandeinheit = pal.Versandeinheit AndAlso m.Belegjahr = pal.Belegjahr Then
                                palettenRefFound = True
                                Exit For
                            End If
                        Next m
                        ' Exit For only leaves the innermost loop, so these checks carry the hit
                        ' out of the reference and position loops.
                        If palettenRefFound Then Exit For
                    Next r
                    If palettenRefFound Then Exit For
                Next p

                ' Each new pallet counts as one base unit, with no batch and no parent position.
                ' The caller receives the result of the last pallet handled in mdePosResult. A
                ' False result stops the remaining pallets of this position.
                If palettenRefFound Then
                    ' Alle Positionen mit dieser Ve sind schon verbucht. Keine weitere Freigabe
                    Debug.Print("Palette '{0}'bereits vorhanden", palStamm.ToString)
                Else
                    'standort ermitteln
                    intStandort = pal.LagerplatzID
                    ' Positions- und ggfls. Stücklistenposition aufteilen
                    If (Not ConvertAbfBelegPos2MdeBelegPosPalette(pos, stueck, ebene, 1D, intStandort, "", pal, Nothing, mdePosResult)) Then
                        ' Fehler in der Kette -> Schluss mit Freigabe

                        Return False
                    End If
                End If


            Next

            '---------------------------------------------------------------------------------------------------------------------------------------------
            ' Alle Paletten verarbeitet
            '---------------------------------------------------------------------------------------------------------------------------------------------
            Return True


        Catch ex As Exception

            errMsg = String.Format("{0} ({1})", My.Resources.errBelegpositionFreigebenFailed, ex.Message)
            errMsg = String.Format(My.Resources.strPosMeldung, pos.Positionsnummer, errMsg)

            Throw New OfficeLineException(5405, errMsg)

        Finally
            ' Runs on every path inside the Try, including the early returns and exceptions, so a
            ' start timestamp always gets its end timestamp.
            If (stueck Is Nothing) Then
                SetTimestamp(pos, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)
            Else
                SetTimestamp(stueck, MdeEnum.MDE_TIMESTAMP.MDE_TIMESTAMP_END)
            End If

        End Try

    End Function

    Public Overrides Function GetExistingMdePosition(ByVal posElement As AbfBelegPositionsBaseElement, ByVal platzId As Integer, ByVal mdePosParent As MdeBelegPosition, ByVal istFertigungsartikel As Boolean) As MdeBelegPosition
        Return GetExistingMdePosition(posElement, platzId, mdePosParent, istFertigungsartikel, Nothing)
    End Function

    Public Overloads Function GetExistingMdePosition(ByVal posElement As AbfBelegPositionsBaseElement, ByVal platzId As Integer, ByVal mdePosParent As MdeBelegPosition, ByVal istFertigungsartikel As Boolean, ByVal pal As IPalette) As MdeBelegPosition
        Dim idx As Integer
        Dim artikelNummer As String

        Try

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' ACHTUNG Erweiterungen: wir benötigen in der Erweiterung
            ' Overload für Artikelnummer  und den Parameter für Auftragsbezug
            ' quell bzw. Arbeitsbeleg notwendig
            '---------------------------------------------------------------------------------------------------------------------------------------------------------------


            Dim mdeBelegposList As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)

            ' With a parent, only its BOM components are searched. The pallet path passes no
            ' parent, so top-level positions are searched.
            If Not mdePosParent Is Nothing Then
                '-------------------------------------------------
                'Suche in Stücklisten-Komponenten
                mdeBelegposList.AddRange(mdePosParent.Stueckliste)
            Else
                '-------------------------------------------------
                'Suche in Mde-Beleg-Positionen
                Dim mdePosAll As MdePositionen = Me.MdeBeleg.MdePositionen
                mdeBelegposList.AddRange(mdePosAll)
            End If

            'Positionszusammenfassung ist aus
            Dim matchmode As Boolean = False

            'ist FreigabeEinstellungenPosition initialisiert?
            Dim freigabeEinstellungenPosition As MdeBelegartenFreigabeEinstellungenPositionenItem = Me.FreigabeEinstellungenPosition
            ' Without position release settings nothing is merged, and the caller adds a new
            ' position.
            If freigabeEinstellungenPosition Is Nothing Then Return Nothing

            For idx = 0 To mdeBelegposList.Count - 1

                'ist FreigabeEinstellungenPosition initialisiert?
                If freigabeEinstellungenPosition Is Nothing Then Exit For

                'get current mdebelegpos
                Dim mdebelegpos As MdeBelegPosition = mdeBelegposList(idx)

                ' The article must be chosen exactly as in AddMdeArtikelPosition: the load
                ' carrier's article, or the default article when the pallet has no load carrier or
                ' it has no article number. New lines are always created with characteristic 0 and
                ' MengeArt 0, which the checks below require. If these rules drift apart, existing
                ' lines are never found and every pallet gets its own line.
                If pal.Ladungstraeger Is Nothing OrElse String.IsNullOrEmpty(pal.Ladungstraeger.Artikelnummer) Then
                    artikelNummer = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200478))
                Else
                    artikelNummer = pal.Ladungstraeger.Artikelnummer
                End If

                'H30061001 + KGG121657
                'pruefen ob Artikelnummern übereinstimmen
                If Not Object.Equals(artikelNummer, mdebelegpos.Artikelnummer) Then Continue For

                'pruefen ob AuspraegungsHandle übereinstimmen
                If Not Object.Equals(0, mdebelegpos.AuspraegungID) Then Continue For

                'pruefen ob Mengenarten (Liste) übereinstimmen
                If Not Object.Equals(0S, mdebelegpos.MengeArt) Then Continue For

                'Pruefung auf Liefertermin
                '-----------------------------------------------------------------------------------------------------------
                'Achtung die Zusammenfassung soll NUR über die Daten des Belegkopfes laufen, nicht Positions- die
                '       Sub-Zusammenfassung ist auschließlich für Fertigungsstücklisten
                If freigabeEinstellungenPosition.Liefertermin Then

                    ' The delivery date is only compared for document positions, never for BOM
                    ' components.
                    If posElement.istBelegPosition Then
                        '-----------------------------------------------------------------------------------------------------------
                        'Suche nach Referenzposition, deklarierter Liefertermin != Liefertermin der Position,
                        '       referenziert auf die Original-Abf-Position
                        If mdebelegpos.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.Liefertermin <> posElement.BelegPosition.Liefertermin) Then
                            Continue For 'aktuelle Position verlassen, weil sie den Liefertermin nicht hat; 
                        End If
                    End If
                End If

                '-----------------------------------------------------------------------------------------------------------
                'Pruefung auf Stuecklisten-Einstellung 
                If freigabeEinstellungenPosition.Stueckliste Then

                End If

                'H30061001 + KGG121657
                If Not ((Not freigabeEinstellungenPosition.Standort) AndAlso (Not freigabeEinstellungenPosition.Lager)) OrElse (freigabeEinstellungenPosition.LagerplatzId) Then

                    ' This block is entered when storage location, warehouse or site must match.
                    If (freigabeEinstellungenPosition.LagerplatzId) Then
                        If Not Object.Equals(platzId, mdebelegpos.LagerplatzID) Then
                            Continue For
                        End If
                    End If

                    If (freigabeEinstellungenPosition.Standort) OrElse (freigabeEinstellungenPosition.Lager) Then
                        Dim currentLagerplatzItem As LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(Man, platzId, LagerplatzCache)
                        Dim mdebelPosLagerplatzItem As LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(Man, mdebelegpos.LagerplatzID, LagerplatzCache)

                        ' If either storage location is missing from the cache, warehouse and site
                        ' are not compared and the position still matches.
                        If Not currentLagerplatzItem Is Nothing AndAlso Not mdebelPosLagerplatzItem Is Nothing Then
                            'gleiche Lager?
                            If (freigabeEinstellungenPosition.Lager) AndAlso Not Object.Equals(currentLagerplatzItem.Lagerkennung, mdebelPosLagerplatzItem.Lagerkennung) Then Continue For
                            'gleicher Standort?
                            If (freigabeEinstellungenPosition.Standort) AndAlso Not Object.Equals(currentLagerplatzItem.Standort, mdebelPosLagerplatzItem.Standort) Then Continue For
                        End If
                    End If

                End If

                'Farben berücksichtigen für Gruppengeschirr
                If (freigabeEinstellungenPosition.Farbe) Then
                    ' Colour only narrows the match when the current position has a colour.
                    If (PositionMitFarbe = True) Then
                        If (Not Object.Equals(PosFarbeId, mdebelegpos.FarbeID)) Then Continue For
                        If (Not Object.Equals(PosFarbeIdHex, mdebelegpos.FarbeIDHex)) Then Continue For
                    End If
                End If

                '------------------------------------------------------------------------------------------------------------------------------
                'Achtung Erweiterung

                'Alle Kriterien passen, raus aus der Methode
                Return mdebelegpos

            Next

            ' No match was found, so the caller creates a new position.
            Return Nothing

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function GetExistingMdePositionReferenz(ByVal posElement As AbfBelegPositionsBaseElement, ByVal mdePosParent As MdeBelegPosition) As MdePositionReferenz

        Dim idx As Integer

        'Feldeinstellungen der Mde-Beleg-Art holen
        Dim freigabeEinstellungenPosition As MdeBelegartenFreigabeEinstellungenPositionenItem = Me.FreigabeEinstellungenPosition
        Dim belegPos As BelegPosition

        '---------------------------------------------------------------------------------------------------------------------------------
        ' Vorgang und VorgPosition bestimmen
        If (posElement.istBelegPosition) Then
            belegPos = posElement.BelegPosition
        Else
            ' A BOM component is matched through its parent document position.
            belegPos = posElement.BelegStueckliste.Parent
        End If

        'Referenzen von übergeordneter Position durchsuchen
        For idx = 0 To mdePosParent.MdePosReferenzen.Count - 1

            Dim mdePosRef As MdePositionReferenz = mdePosParent.MdePosReferenzen(idx)

            With mdePosRef
                If (belegPos.Erfassungsart = Erfassungsart.Beschaffung) Then
                    'für Beschaffungsbelege
                    If Not Object.Equals(.ReferenzTyp, "EK") Then Continue For
                Else
                    'für Verkaufsbelege
                    If Not Object.Equals(.ReferenzTyp, "VK") Then Continue For
                End If

                If Not Object.Equals(.ReferenzBelId, belegPos.BelegHandle) Then Continue For
                If Not Object.Equals(.ReferenzBelPosId, belegPos.Handle) Then Continue For
                If (posElement.istBelegPosition) Then
                    'Ref auf Arbeitsbuch
                    If Not Object.Equals(.ReferenzBelPosStId, 0) Then Continue For
                Else
                    If Not Object.Equals(.ReferenzBelPosStId, posElement.Handle) Then Continue For
                End If

                'H30061001 + IL101202
                If Not Object.Equals(.VorPosId, belegPos.VorgangspositionsHandle) Then Continue For

                'Quell-Liefertermin = KHKEKBelege::EBTermin_Bestaetigt oder KHKEKBelege::TERMIN oder ELBELOR::VK::TERMIN
                Dim oldLiefertermin As Date = belegPos.Liefertermin
                ' For purchasing, a valid confirmed date replaces the delivery date as the source
                ' date.
                If belegPos.Parent.Erfassungsart = Erfassungsart.Beschaffung AndAlso DateTimeHelper.IsValidDate(belegPos.EKBestaetigterTermin) Then
                    'Quell-Liefertermin = KHKEKBelege::EBTermin_Bestaetigt
                    oldLiefertermin = belegPos.EKBestaetigterTermin
                End If

                ' Without release settings the date must always match. With settings it must match
                ' only when the Liefertermin option is on.
                If (freigabeEinstellungenPosition Is Nothing) Then

                    If Not Object.Equals(.Liefertermin, oldLiefertermin) Then Continue For

                Else

                    If (freigabeEinstellungenPosition.Liefertermin) Then
                        '-----------------------------------------------------------------------------------------------------------
                        'Vergleich gegen Liefertermin nur für Rückmeldeartikel
                        '  für Lademittel ist Datum grundsätzlich nicht zusammenfassen
                        'H30061001 + IL101202
                        If Not Object.Equals(.Liefertermin, oldLiefertermin) Then Continue For
                    End If

                End If

                Return mdePosRef

            End With

        Next 'check all vorhandenen References in Mde-Beleg-Positionen

        Return Nothing

    End Function

    Public Overridable Function ConvertAbfBelegPos2MdeBelegPosPalette(ByVal pos As BelegPosition, ByVal stueck As BelegStueckliste, ByVal ebene As Integer, ByVal mengeBasis As Decimal,
                                                                      ByVal platzId As Integer, ByVal charge As String,
                                                                      ByVal pal As IPalette, ByVal mdePosParent As MdeBelegPosition, ByRef mdePosResult As MdeBelegPosition) As Boolean

        Dim mdebelegpos As MdeBelegPosition = Nothing
        Dim mdeBelPosIdx As Integer = -1
        Dim mdePosRef As MdePositionReferenz = Nothing
        Dim mdePalRef As MdePositionRefPal = Nothing

        Try

            Dim isMDEFreigabe As Boolean = False
            Dim mdeFreigabeStuecklisten As Integer
            mdeFreigabeStuecklisten = ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200460))

            Dim posElement As AbfBelegPositionsBaseElement

            If stueck Is Nothing Then
                posElement = New AbfBelegPositionsBaseElement(pos)
            Else
                posElement = New AbfBelegPositionsBaseElement(stueck)
            End If

            Dim istFertigungsartikel As Boolean = MdeBasicFunctions.IstFertigungsartikel(Man, posElement.Artikelnummer)


            ' In the mode that resolves BOMs at release, a manufacturing BOM position creates
            ' nothing here and counts as success.
            If posElement.Stuecklistentyp = StuecklistentypEnum.Fertigungsstuecklist Then
                '----------------------------------------
                'Check, ob Fertigungsstücklisten bei Freigabe berücksichtigt werden
                If mdeFreigabeStuecklisten = MdeEnum.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES.MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE Then
                    Return True
                End If
            End If

            '----------------------------------------
            ' Shared Filter prüfen
            If Me.MdeBelegart.IstSollPositionenZusammenfassen Then

                ' Positions are only merged when the document type asks for it. Otherwise every
                ' call adds a new position.
                mdebelegpos = GetExistingMdePosition(posElement, platzId, mdePosParent, istFertigungsartikel, pal)

            End If


            '---------------------------------------------------------------
            'in MDE-Beleg einsetzen
            Dim mdePos As MdeBelegPosition = Nothing
            If mdebelegpos IsNot Nothing Then
                'zusammenfassen
                mdePos = mdebelegpos
                mdePosResult = mdePos
            Else
                mdePos = Me.AddMdeArtikelPosition(posElement, mdePosParent, platzId, istFertigungsartikel, pal)
                mdePosResult = mdePos
            End If

            'Pruefen: Hauptposition zusammenfassen
            mdePos.MengeBasis += mengeBasis
            ' Quantities accumulate in base units and Menge is recomputed from them. For example,
            ' three pallets with the same load carrier article give one position with MengeBasis
            ' 3.
            mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)

            mdePosRef = GetExistingMdePositionReferenz(posElement, mdePos)

            ' There is one reference per source position, so further pallets of the same position
            ' raise its quantity instead of adding a reference.
            If mdePosRef IsNot Nothing Then
                'pro ref. Beleg nur eine Position mit verschiedenen Raten 
                mdePosRef.MengeBasis += mengeBasis
                mdePosRef.Menge = mdePosRef.Parent.ConvertBasisMenge(mdePosRef.MengeBasis, mdePosRef.Parent.MengeArt)
            Else
                mdePosRef = AddMdePosReferenz(mdePos, mengeBasis, posElement, Nothing, Nothing)
            End If

            '--------------------------------------------------
            '   Ladungsträger und den dazugehörigen Artikel in der Menge korrigieren
            '--------------------------------------------------

            'nur einen LT sollte es in der palette geben

            Dim palPos As IPalettePosition = Nothing
            Dim matchmode As Boolean
            ' Only the first non-empty pallet position is recorded as a pallet reference, and Exit
            ' For stops after it.
            For idx = 0 To pal.Positionen.Count - 1
                palPos = pal.Positionen(idx)

                If palPos IsNot Nothing Then

                    'MdePositionRefPal anlegen
                    mdePalRef = mdePosRef.AddMdePositionPalette(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID, palPos.ReferenzStID)

                    matchmode = True

                    ' The parent pallet is recorded only when it has an ID and a year above 0.
                    If Not String.IsNullOrWhiteSpace(pal.VaterVersandeinheit) AndAlso pal.VaterBelegjahr > 0 Then
                        mdePalRef.GescanntMitVersandeinheit = pal.VaterVersandeinheit
                        mdePalRef.GescanntMitBelegJahr = pal.VaterBelegjahr
                    End If

                    Exit For

                End If

            Next

            ' The pallet reference receives the same base quantity as the position and its source
            ' reference.
            mdePalRef.MengeBasis += mengeBasis
            Return True


        Catch ex As Exception

            Throw

        End Try

    End Function

    Public Overrides Sub Dispose()

        ' References are dropped before the base class disposes.
        If Not _palettenManager Is Nothing Then _palettenManager = Nothing
        If Not _palettenDataProvider Is Nothing Then _palettenDataProvider = Nothing

        MyBase.Dispose()
    End Sub
#End Region

#Region "Tools"
    '------------------------------------------------------------------------------------------------------------------------------------------------
    ' Tools
    '------------------------------------------------------------------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------
    'ab HV101007 + IL100930
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Instanz initialisiert
    ''' </summary>
    Private Sub InitializeObjects()

        _palettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()

    End Sub

    Private Shared Function GetVersandartenKreditor(ByVal man As Mandant, ByVal versandart As String) As String
        Dim sql As New StringBuilder
        Dim qpl As New QueryParameterList

        qpl.AddClauseParameter("Mandant", man.Id, ClauseParameterComparisonType.Equal)
        qpl.AddClauseParameter("Versandart", versandart, ClauseParameterComparisonType.Equal)

        ' The shipping method goes through SqlStrings.ToSqlString before it is placed in the
        ' filter.
        sql.AppendFormat("Mandant={0} AND Versandart={1}", man.Id, SqlStrings.ToSqlString(versandart))

        ' Returns the Versender column of abaVersandarten for this company and shipping method.
        Return man.MainDevice.GenericConnection.Lookup.GetString("Versender", "abaVersandarten", sql.ToString)
    End Function

    ''' <summary>
    ''' Liefert die kommaseparierte BelID-Liste nur mit ganzzahligen Werten
    ''' </summary>
    Private Shared Function ToSqlIdList(ByVal idList As String) As String
        ' Null or empty input is returned unchanged. For example, "12, 7,x,30" becomes "12,7,30".
        If String.IsNullOrEmpty(idList) Then Return idList
        Dim ids As New List(Of String)
        For Each part As String In idList.Split(","c)
            Dim belId As Integer
            If Integer.TryParse(part.Trim(), belId) Then ids.Add(belId.ToString())
        Next
        Return String.Join(",", ids)
    End Function

#End Region

#Region "private Funktionen und Methoden"
    Private Function AddMdeArtikelPosition(ByVal posElement As AbfBelegPositionsBaseElement, ByVal mdePosParent As MdeBelegPosition,
                                           ByVal platzId As Integer, ByVal istFertigungsartikel As Boolean,
                                           ByVal pal As IPalette) As MdeBelegPosition

        Dim errText As String

        Dim mdebelpos As MdeBelegPosition = Me.MdeBeleg.addPosition

        Try

            'übergebene Palette gefüllt? -> Lastenträger auslesen
            Dim lt As ILadungstraeger = pal.Ladungstraeger

            Dim artikelNummer As String
            ' Same article choice as in GetExistingMdePosition. Both must stay in line for merging
            ' to work.
            If lt Is Nothing OrElse String.IsNullOrEmpty(lt.Artikelnummer) Then
                artikelNummer = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200478))
            Else
                artikelNummer = lt.Artikelnummer
            End If

            Dim artHelper As New ArtikelHelperOL(Man, artikelNummer, 0, Nothing)
            If Not artHelper.Init() Then Throw New OfficeLineException(5405, artHelper.Errors.GetDescriptionSummary)

            '---------------------------------------------------------------------------
            'initialisieren MdeBelegPosition und Beleg
            If Not mdebelpos.InitArtikel(artHelper.Artikelnummer, 0, True) Then
                errText = String.Format(My.Resources.errX0InitFailed, String.Format("Artikel '{0}", artHelper.Artikelnummer))
                Throw New OfficeLineException(5405, errText)
            End If

            With mdebelpos

                '-----------------------------------------------------------------------
                'Standort eintragen
                .LagerplatzID = platzId

                'Flag, ob Element eine Beleg-Position oder eine Beleg-Stücklisten-Position ist
                Dim istBelegPosition As Boolean = True

                ' Runs before the mode check below, so in AUS_BELEG mode its descriptions are
                ' replaced by the article's.
                SetArtikelBezeichnung(Man, mdebelpos, artHelper, posElement)

                '-----------------------------------------------------------------------
                'Bezeichnung kopieren
                Dim modeArtikelBezeichnung As MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES
                modeArtikelBezeichnung = ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200490))

                If (modeArtikelBezeichnung = MdeEnum.MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES.AUS_BELEG) Then
                    .Bezeichnung1 = artHelper.Bezeichnung1
                    .Bezeichnung2 = artHelper.Bezeichnung2
                End If

                '-----------------------------------------------------------------------
                'Menge und Mengeneinheit besetzen
                .MengeArt = 0
                ' The line uses the base unit with factor 1. GetExistingMdePosition only reuses
                ' positions with MengeArt 0.
                .Mengeneinheit = artHelper.Basismengeneinheit

                'Dezimalstellen
                'H30061011 + KGG122120 + KGG2111010
                .Umrechnungsfaktor = 1 'Basismengeneinheit
                .Dezimalstellen = artHelper.DezimalstellenBasis

                'Preis und Währung
                .Einzelpreis = 0D
                ' Capture lines for pallets carry no price, so the total stays 0.
                .Gesamtpreis = .Menge * .Einzelpreis


                'Farben berücksichtigen für Gruppengeschirr
                If .FarbeID <= 0 Then .FarbeID = PosFarbeId 'von Ebene Pos auf Artikel übernehmen
                ' Colour ID and hex are taken from the current position only when the new line has
                ' none yet.
                If String.IsNullOrWhiteSpace(.FarbeIDHex) Then .FarbeIDHex = PosFarbeIdHex
            End With

            Return mdebelpos

        Catch ex As Exception

            Throw

        End Try

    End Function
#End Region

End Class
