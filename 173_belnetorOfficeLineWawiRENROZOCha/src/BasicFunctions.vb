Imports System.Text
Imports System.Globalization
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports belnetor.RENROZO.Chargen
Imports Renlarex.OfficeLine.Security
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.SqlStrings
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data.Entities


''' <summary>
''' Shared helpers for batches: lookups of release state, expiry date and analysis settings per
''' article and document type, the active batch of a workstation, tracing of linked purchase
''' documents, and flagging or clearing open items by batch release state. All members are Shared
''' and work on the passed Mandant.
''' </summary>
Public Class BasicFunctions
#Region " Declarations "

    Private Const _modulname As String = "BasicFunctions"

#End Region

#Region " Functions "

#Region " Generic Functions "

    ''' <summary>
    ''' Prüft die Suche nach Artikelchargen.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="artikel">Artikelnummer</param>
    ''' <returns>True bzw. False</returns>
    ''' <history>
    ''' 30.07.2012  Neu
    ''' </history>
    Public Shared Function ArtikelOhneMHDBerechnung(ByVal man As Mandant, ByVal artikel As String) As Boolean
        ' An empty article gives False without a database lookup.
        If IsNullOrEmpty(artikel) Then
            Return False
        End If

        Dim clause As String = "(Mandant = " & CStr(man.Id) & ")"
        clause &= " AND (Artikelnummer = " & ToSqlString(artikel) & ")"
        Dim result As Boolean = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("USER_IstChargeOhneMHD", "ELBELORArtikel", clause))

        Return result
    End Function

    ''' <summary>
    ''' Liest den Freigabestatus einer gegebenen Charge aus der Datenbank aus.
    ''' </summary>
    ''' <param name="man">Der Mandant.</param>
    ''' <param name="artikel">Die Artikelnummer der Charge.</param>
    ''' <param name="auspraegungId">Die Auspraegungs ID.</param>
    ''' <param name="charge">Die Chargennummer.</param>
    ''' <returns>Den, in der Datenbank hinterlegten, Freigabestatus.</returns>
    ''' <history>
    ''' 28.01.2009  Created
    ''' </history>
    Public Shared Function GetFreigabeStatusCharge(ByVal man As Mandant, _
                                                   ByVal artikel As String, _
                                                   ByVal auspraegungId As Integer, _
                                                   ByVal charge As String) As abaFREIGABE_STATUS
        Dim clause As New StringBuilder
        ' The key is Mandant, article, AuspraegungID and batch, the same four fields
        ' LookupChargeVerfallsdatum uses on ELBELORChargen.
        clause.AppendFormat("Mandant = {0}", man.Id)
        clause.AppendFormat(" AND Artikel = {0}", ToSqlString(artikel))
        clause.AppendFormat(" AND AuspraegungID = {0}", auspraegungId)
        clause.AppendFormat(" AND Charge = {0}", ToSqlString(charge))

        Return ConversionHelper.ToInt16(man.MainDevice.GenericConnection.Lookup.GetValue("abaFreigabeStatus", _
                                                                        "ELBELORChargen", _
                                                                        clause.ToString))
    End Function

    ''' <summary>
    ''' Test ob an Eingangs- oder Ausgangslieferschein Chargenproben automatisch je Palette erfasst werden müssen.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikel">Artikel.</param>
    ''' <param name="erfassungsart">Art der Erfassung EK/VK.</param>
    ''' <history>
    ''' 29.01.2009  Created
    ''' 12.04.2013  MRF #502358 - Wareneingang - Chargenprobe pro Palette am Eingangslieferschein
    '''             Es wird der Wert ermittelt dass keine, oder EK/VK oder EK oder VK Chargenproben angelget werden.
    ''' </history>
    Public Shared Function ChargenProbenJePalette(ByVal man As Mandant, _
                                                  ByVal artikel As String, _
                                                  ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean
        Dim exprSQL As New System.Text.StringBuilder

        Try
            exprSQL.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _
                            man.Id.ToString, ToSqlString(artikel))
            ' ReadUnCommitted reads the article row without waiting for other sessions, so an
            ' uncommitted change may be seen.
            Dim chargenByPalette As abaEnum.ChargenProbeJePalette = man.MainDevice.GenericConnection.Lookup.GetInt16("USER_ChargenProbeJePalette", "ELBELORArtikel WITH (ReadUnCommitted)", exprSQL.ToString)
            ' The checks run in this order. "Not allowed" gives False and "EK and VK" gives True
            ' for any Erfassungsart. The EK-only and VK-only values count only for the matching
            ' Erfassungsart, and every other combination ends at False.
            If chargenByPalette = abaEnum.ChargenProbeJePalette.ChargenProbeJePaletteNichtZulaessig Then
                Return False
            ElseIf chargenByPalette = abaEnum.ChargenProbeJePalette.ChargenProbeJePaletteEinkaufVerkauf Then
                Return True
            ElseIf erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
                If chargenByPalette = abaEnum.ChargenProbeJePalette.ChargenProbeJePaletteEinkauf Then
                    Return True
                End If
            ElseIf erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
                If chargenByPalette = abaEnum.ChargenProbeJePalette.ChargenProbeJePaletteVerkauf Then
                    Return True
                End If
            End If
        Catch ex As System.Exception
            Throw ex
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Liefert die im GARRITIXProperties der Belegposition abgelegten Analysenmerkmale und legt sie bei Bedarf neu an.
    ''' </summary>
    ''' <param name="belegPosition">Die Beleg-Position.</param>
    ''' <returns>Die Analysenmerkmale der Position.</returns>
    ''' <history>
    ''' 26.08.2011  Neu
    ''' </history>
    Public Shared Function GetAnalysenMerkmaleKonto(ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition) As abaAnalysenMerkmaleKto
        ' Without a position, a new object is returned that is stored nowhere, so changes to it
        ' are lost.
        If belegPosition Is Nothing Then
            Return New abaAnalysenMerkmaleKto
        End If

        If belegPosition.GARRITIXProperties Is Nothing Then
            belegPosition.GARRITIXProperties = New ParameterBag
        End If

        Dim values As abaAnalysenMerkmaleKto
        ' The object stored in GARRITIXProperties is returned itself. The first call creates and stores
        ' it, later calls get the same instance, and changes made by the caller stay on the
        ' position.
        If belegPosition.GARRITIXProperties.ExistParameter("abaAnalysenMerkmaleKto") Then
            values = DirectCast(belegPosition.GARRITIXProperties.ObjectValues.Item("abaAnalysenMerkmaleKto"), abaAnalysenMerkmaleKto)
        Else
            values = New abaAnalysenMerkmaleKto
            belegPosition.GARRITIXProperties.ObjectValues.Item("abaAnalysenMerkmaleKto") = values
        End If

        Return values
    End Function

    ''' <summary>
    ''' Abfrage nach erfaßtem Wareneinsatz zu einer Charge.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikel">Artikelnummer eines Einkaufs bzw.Verkaufsbeleges.</param>
    ''' <param name="charge">Charge.</param>
    ''' <param name="weArtikel">Artikelnummr des Wareneinsatzes.</param>
    ''' <param name="weAuspraegungId">Auspraegungs-ID.</param>
    ''' <param name="weCharge">Charge im Wareneinsatz.</param>
    ''' <history>
    ''' 03.02.2011  Neu
    ''' 01.10.2011  Parameter richtig numeriert
    ''' </history>
    Public Shared Function ChargenWareneinsatzVorhanden(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, _
                                                        ByVal weArtikel As String, ByVal weAuspraegungId As Integer, ByVal weCharge As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Liefert die aktive Charge zu Artikel, Auspraegung, Arbeitsplatz und Zeitpunkt
    ''' </summary>
    ''' <param name="produktionsDatum">Produktionsdatum der Charge(Ergebnisdatum)</param>
    ''' <history>
    ''' 05.03.2009  Created
    ''' 17.10.2011	MRF #446942 - Chargen - Anpassungen an aktiven Chargen
    ''' 22.12.2011	WA-1473 - Produktionsdatum der Charge ist jetzt ein eigener Parameter
    ''' 10.09.2012  MRF #475435 - Arbeitsplatzdatei: Verwendung von Maschinennummer2 anstelle ARBPL
    ''' </history>
    Public Shared Function GetAktiveCharge(ByVal man As Mandant, _
                                           ByVal artikelnummer As String, _
                                           ByVal auspraegungId As Integer, _
                                           ByVal arbeitsplatz As String, _
                                           ByVal beginnDatum As Date, _
                                           ByVal produktionsDatum As Date) As String

        Dim exprSQL As StringBuilder
        Dim whereClause As StringBuilder
        Dim arbeitsPlatzClause As String

        ' Without a workstation nothing is searched. The same empty string is returned when no row
        ' matches.
        If IsNullOrEmpty(arbeitsplatz) Then
            Return String.Empty
        End If

        exprSQL = New StringBuilder
        whereClause = New StringBuilder

        ' TOP (1) with ORDER BY BeginnDatum DESC picks the batch with the latest start that passes
        ' all filters. Example: batches starting on day 1 and day 10, neither ended, production
        ' date day 12: the day-10 batch is returned.
        exprSQL.Append("SELECT TOP (1) Charge FROM abaAktiveChargen WITH(ReadUncommitted)")
        whereClause.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, ToSqlString(artikelnummer))
        whereClause.AppendFormat(" AND AuspraegungID = {0}", auspraegungId)

        '#475435 - Wenn die Maschinennummer2 am Arbeitsplatz vorhanden ist nehmen wir diese sont ARBPL (wie bisher)
        arbeitsPlatzClause = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetClause4Maschinennummer2(arbeitsplatz, "Arbeitsplatz")

        ' If no workstation clause is built, the query is not limited to any workstation.
        If arbeitsPlatzClause.Length > 0 Then
            whereClause.AppendFormat(" AND {0}", arbeitsPlatzClause)
        End If

        ' An invalid date adds no condition. With both dates invalid, the latest-starting batch of
        ' the article at the workstation is returned regardless of its period.
        If IsValidDate(beginnDatum) Then
            whereClause.AppendFormat(" AND (BeginnDatum >= {0})", DateToAdo(beginnDatum, True))
        End If

        ' MRF #413531 - Chargenauswahlliste - Produktionsdatum der Charge rücksichtigen
        ' Wenn ein gültiges Produktionsdatum übergeben wird, dass innerhalb des Zeitraums der gesuchten Charge liegt
        If IsValidDate(produktionsDatum) Then
            ' The production date must lie between BeginnDatum and EndeDatum, both inclusive. A
            ' missing EndeDatum counts as a batch still running.
            whereClause.AppendFormat(" AND (BeginnDatum <= {0})", DateToAdo(produktionsDatum, True))
            whereClause.AppendFormat(" AND ((EndeDatum IS NULL) OR (EndeDatum >= {0}))", DateToAdo(produktionsDatum, True))
        End If

        exprSQL.AppendFormat(" WHERE {0}", whereClause.ToString)
        exprSQL.Append(" ORDER BY BeginnDatum DESC")

        Using data As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(exprSQL.ToString)
            If data.Read Then
                Return data.GetString("Charge")
            End If
        End Using

        Return String.Empty
    End Function

    ''' <summary>
    ''' Retourniert den Arbeitsplatz der Rückmeldung
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="rm">Rückmeldung.</param>
    ''' <history>
    ''' 03.03.2011  Neu
    ''' </history>
    Public Shared Function GetArbeitsplatz4Rueckmeldung(ByVal man As Mandant, _
                                                        ByVal rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String

        Dim arbeitsplatz As String = String.Empty

        If rm Is Nothing Then
            Return String.Empty
        End If

        Try
            ' A workstation number on the Rueckmeldung takes precedence. The document lookup runs
            ' only when it is empty.
            If Not String.IsNullOrEmpty(rm.Arbeitsplatznummer) Then
                Return rm.Arbeitsplatznummer
            End If

            'Wenn die Arbeitsplatznummer einmal schief geht, erst wieder überarbeiten
            If rm.BelegPositionsHandle > 0 Then
                'ArbeitsplatzID / RessourceNummerAg des Arbeitsganges zur MA-Position herausbekommen
                Dim exprSql As New System.Text.StringBuilder
                ' The inner query finds the operation position (BelPosIdAP) linked to the reported
                ' position, and its RessourceNummerAg is used as the workstation.
                exprSql.Append("SELECT tAgPos.RessourceNummerAg")
                exprSql.Append(" FROM ELBELORPpsFaBelegePositionen AS tAgPos WITH(ReadUncommitted)")
                exprSql.Append(" WHERE tAgPos.Mandant = @Mandant")
                exprSql.Append(" AND tAgPos.BelID = @BelID")
                exprSql.Append(" AND tAgPos.BelPosID = ")
                exprSql.Append(" (")
                exprSql.Append(" 	SELECT tMAPos.BelPosIdAP")
                exprSql.Append(" 	FROM ELBELORPpsFaBelegePositionen AS tMAPos WITH(ReadUncommitted)")
                exprSql.Append(" 	WHERE tMAPos.Mandant = @Mandant")
                exprSql.Append(" 	AND tMAPos.BelID = @BelID")
                exprSql.Append(" 	AND tMAPos.BelPosID = @BelPosID")
                exprSql.Append(" )")

                Dim cmdArbeitsplatzRM As Renlarex.OfficeLine.Data.IGenericCommand
                cmdArbeitsplatzRM = man.MainDevice.GenericConnection.CreateSqlStringCommand(exprSql.ToString, True)
                cmdArbeitsplatzRM.AppendInParameter("Mandant", GetType(Int16), man.Id)
                cmdArbeitsplatzRM.AppendInParameter("BelID", GetType(Int32), rm.BelegHandle)
                cmdArbeitsplatzRM.AppendInParameter("BelPosID", GetType(Int32), rm.BelegPositionsHandle)

                Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmdArbeitsplatzRM.ExecuteReader()
                    If reader.Read Then
                        arbeitsplatz = reader.GetString("RessourceNummerAg")
                    End If
                End Using
            End If

            ' Empty when BelegPositionsHandle is 0 or less, or when no operation position is
            ' found.
            Return arbeitsplatz
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prüft BelegartChargenAnalysen.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="kennzeichen">Kennzeichen der Belegart</param>
    ''' <param name="erfassungsart">Erfassungsart</param>
    ''' <history>
    ''' 02.02.2009  Created
    ''' 22.06.2009  haupt- und nebensachwert beachten
    ''' 29.10.2010  UPGIT - Chargenanalysen optional ohne Analysen erfassbar
    ''' 04.11.2008  RENROZO-VK
    ''' </history>
    Public Shared Function BelegartChargenAnalysenAbfrage(ByVal man As Mandant, _
                                                      ByVal kennzeichen As String, _
                                                      ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As abaEnum.ChargeAnalyseAbfrage

        If IsNullOrEmpty(kennzeichen) Then
            Return abaEnum.ChargeAnalyseAbfrage.keineAnzeige
        End If

        Dim tabelle As String

        ' Only EK and VK have a document-type table; any other Erfassungsart gives keineAnzeige.
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            tabelle = "KHKEKBelegarten"
        ElseIf erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
            tabelle = "KHKVKBelegarten"
        Else
            Return abaEnum.ChargeAnalyseAbfrage.keineAnzeige
        End If

        ' Without a document-type row, the default 0 is converted to the enum value.
        Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_ChargenAnalysen", _
                                                      tabelle, _
                                                      GetBelegartClause(kennzeichen).ToString, 0))
    End Function

    ''' <summary>
    ''' Prüft ob für den Artikel Chargenanalysen zu erfassen sind.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="artikelnummer">Artikelnummer</param>
    ''' <param name="erfassungsart">Erfassungsart</param>
    ''' <returns>True bzw. False</returns>
    ''' <history>
    ''' 21.10.2010  UPGIT - Absolute Toleranz
    ''' </history>
    Public Shared Function ArtikelMitChargenAnalysen(ByVal man As Mandant, _
                                                         ByVal artikelnummer As String, _
                                                         ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean
        If IsNullOrEmpty(artikelnummer) Then
            Return False
        End If

        Dim clause As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, ToSqlString(artikelnummer))
        Dim result As Boolean

        Dim tableName As String = "USER_MitChargenAnalysenEK"

        ' Any Erfassungsart other than Verkauf reads the EK column.
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
            tableName = "USER_MitChargenAnalysenVK"
        End If

        result = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue(tableName, _
                                                          "ELBELORArtikel", _
                                                          clause))
        Return result
    End Function


    ''' <summary>
    ''' Prüft Kontierungskennzeichen in Tabelle zu Belegart
    ''' &quot;Wird in jedem Beleg Chargenanalyse 
    ''' (Einkauf=USE_MitChargenAnalysenKto, 
    '''  Verkauf=USE_MitChargenAnalysenKto)
    '''  mit Kontierung der verwendeten Belege gespeichert?''
    ''' </summary>
    ''' <param name="man">Mandanteck.</param>
    ''' <param name="kennzeichen">Belegkennzeichen Einkauf bzw. Verkauf.</param>
    ''' <param name="erfassungsart">Erfassungsart EK/VK.</param>
    ''' <returns>Boolean.</returns>
    ''' <history>
    ''' 18.03.2009  UPGIT-704 - Created
    ''' </history>
    Public Shared Function BelegartMitChargenAnalysenKonto(ByVal man As Mandant, _
                                                      ByVal kennzeichen As String, _
                                                      ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean

        If IsNullOrEmpty(kennzeichen) Then
            Return False
        End If

        Dim tabelle As String

        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            tabelle = "KHKEKBelegarten"
        ElseIf erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
            tabelle = "KHKVKBelegarten"
        Else
            Return False
        End If


        Return ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("USER_MitChargenAnalysenKto", _
                                                        tabelle, _
                                                        GetBelegartClause(kennzeichen).ToString, 0))
    End Function

    ''' <summary>
    ''' Prüft, ob am Wareneingang Protokoll anzulegen ist.
    ''' </summary>
    ''' <param name="man">Mandanteck.</param>
    ''' <param name="kennzeichen">Belegkennzeichen Einkauf bzw. Verkauf.</param>
    ''' <param name="erfassungsart">Erfassungsart EK/VK.</param>
    ''' <returns>Boolean.</returns>
    Public Shared Function BelegartMitQSPruefungProtokoll(ByVal man As Mandant, _
                                          ByVal kennzeichen As String, _
                                          ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean

        If IsNullOrEmpty(kennzeichen) Then
            Return False
        End If

        ' The QS protocol setting is read only from purchase document types, so any other
        ' Erfassungsart gives False.
        If erfassungsart <> Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            Return False
        End If

        Return ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("USER_MitQSPruefProtokoll", _
                                                        "KHKEKBelegarten", _
                                                        GetBelegartClause(kennzeichen).ToString, 0))
    End Function


    ''' <summary>
    ''' Prüft, ob in der Belegposition der Chargendialog aufzurufen ist.
    ''' </summary>
    ''' <param name="man">Mandanteck.</param>
    ''' <param name="kennzeichen">Belegkennzeichen Einkauf bzw. Verkauf.</param>
    ''' <param name="erfassungsart">Erfassungsart EK/VK.</param>
    ''' <returns>Boolean.</returns>
    ''' <history>
    ''' 02.03.2009  Created
    ''' </history>
    Public Shared Function BelegartMitChargenDialog(ByVal man As Mandant, _
                                                    ByVal kennzeichen As String, _
                                                    ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean

        If IsNullOrEmpty(kennzeichen) Then
            Return False
        End If

        Dim modus As String

        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            modus = "KHKEKBelegarten"
        ElseIf erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then
            modus = "KHKVKBelegarten"
        Else
            Return False
        End If

        Return ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("USER_MitChargenDialog", _
                                                   modus, _
                                                   GetBelegartClause(kennzeichen).ToString, 0))
    End Function


    ''' <summary>
    ''' Ermittelt Datentyp für Analysenmerkmal.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="merkmalId">MerkmalId des Medien-Merkmals.</param>
    ''' <returns>Datentyp des Analysenmerkmals.</returns>
    ''' <history>
    ''' 10.04.2006  Created
    ''' </history>
    Public Shared Function AnalysenMerkmalGetType(ByVal man As Mandant, _
                                                  ByVal merkmalId As Integer) As olUserType

        Dim exprSQL As New System.Text.StringBuilder
        exprSQL.AppendFormat("Mandant = {0} AND MerkmalID = {1}", _
                              man.Id, _
                              merkmalId.ToString(CultureInfo.InvariantCulture))

        ' If the attribute is not found, its type defaults to olUserType.String.
        Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("Type", _
                                                      "abaAnalysenMerkmale", _
                                                      exprSQL.ToString, _
                                                      olUserType.String))
    End Function


    ''' <summary>
    ''' Ermittelt Nummernkreis für Analysenmerkmal.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="merkmalId">MerkmalId des Medien-Merkmals.</param>
    ''' <returns>Nummernkreis(Nks)</returns>
    ''' <history>
    ''' 10.04.2006  Created
    ''' 16.04.2009  Returntype von Integer auf Short geändert, wegen Aufruf von Lookup.GetInt16
    ''' </history>
    Public Shared Function AnalysenMerkmalGetNks(ByVal man As Mandant, _
                                                 ByVal merkmalId As Integer) As Short

        Dim exprSQL As New System.Text.StringBuilder
        exprSQL.AppendFormat("Mandant = {0} AND MerkmalID = {1}", _
                              man.Id, _
                              merkmalId.ToString(CultureInfo.InvariantCulture))

        Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("Nks", _
                                                      "abaAnalysenMerkmale", _
                                                      exprSQL.ToString))

    End Function

    '''<summary>
    ''' Ermittelt die Bezeichnung für das Analysenmerkmal.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="merkmalId">ID des AnalysenMerkmals</param>
    ''' <returns>Bezeichnung des AnalysenMerkmals</returns>
    ''' <history>
    ''' 08.10.2009  UPGEOS-1265 - Created
    ''' 07.02.2011	WA-1202: Feldname "MerkmalBezeichnung" in dalnoViaAnalysen hat die Feldlänge 30 statt 50
    ''' </history>
    Public Shared Function AnalysenMerkmalGetBezeichnung(ByVal man As Mandant, _
                                                         ByVal merkmalId As Integer) As String

        Dim exprSQL As New System.Text.StringBuilder
        exprSQL.AppendFormat("Mandant = {0} AND MerkmalID = {1}", _
                              man.Id, _
                              merkmalId.ToString(CultureInfo.InvariantCulture))

        Return ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Bezeichnung", _
                                                       "abaAnalysenMerkmale", _
                                                       exprSQL.ToString))
    End Function

    ''' <summary>
    ''' Ermittelt die minimale Feldlänge der Textfelder für Analysenwerte.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <returns>Feldlänge bzw. 0.</returns>
    ''' <history>
    ''' 01.10.2012  new
    ''' 24.01.2013  Iststoffwindush rausgenommen/ Aufwand zu hoch
    ''' 05.07.2017  UPGEOS-3542
    ''' </history>
    Public Shared Function AnalyseGetMaxFieldSize(ByVal man As Mandant) As Integer

        Try
            Dim clause As StringBuilder = New StringBuilder
            clause.AppendFormat("")
            ' AND binds tighter than OR, so each "table AND column list" pair is its own
            ' alternative. A column name only counts for the table it is listed with.
            clause.AppendFormat("(sysobjects.name = {0}) AND (syscolumns.name In ({1}))", _
                                 "'dalnoViaAnalysen'", _
                                 "'IstwertText', 'SollwertText', 'ToleranzAbsolutMinText', 'ToleranzAbsolutMaxText'")
            clause.AppendFormat(" OR (sysobjects.name = {0}) AND (syscolumns.name IN ({1}))", _
                                        "'abaArtikelAnalysenMerkmale'", _
                                        "'SollwertText', 'ToleranzAbsolutMinText', 'ToleranzAbsolutMaxText'")
            clause.AppendFormat(" OR (sysobjects.name = {0}) AND (syscolumns.name IN ({1}))", _
                                      "'abaArtikelAnalysenMerkmaleKto'", _
                                      "'ToleranzAbsolutMinText', 'ToleranzAbsolutMaxText'")
            clause.AppendFormat(" OR (sysobjects.name = {0}) AND (syscolumns.name IN ({1}))", _
                                      "'abaEkArtAnalysenMerkmaleKto'", _
                                      "'ToleranzAbsolutMinText', 'ToleranzAbsolutMaxText'")
            clause.AppendFormat(" OR (sysobjects.name = {0}) AND (syscolumns.name IN ({1}))", _
                                      "'abaVkArtAnalysenMerkmaleKto'", _
                                      "'ToleranzAbsolutMinText', 'ToleranzAbsolutMaxText'")

            Dim exprSQL As New StringBuilder
            ' Without GROUP BY, the aggregates fold all listed columns into one row.
            ' ColumnLengthMin is the shortest of them, so a text meant for all these fields must
            ' fit this length. syscolumns.length is the storage length in bytes.
            exprSQL.Append("SELECT MIN(sysobjects.name) AS TableName, MIN(syscolumns.name) AS ColumnName")
            exprSQL.Append(", MIN(syscolumns.length) AS ColumnLengthMin")
            exprSQL.Append(", MAX(syscolumns.length) AS ColumnLengthMax")
            exprSQL.Append(" FROM syscolumns INNER JOIN sysobjects")
            exprSQL.Append(" ON syscolumns.id = sysobjects.id")
            exprSQL.AppendFormat(" WHERE {0}", clause.ToString)

            Using data As Renlarex.OfficeLine.Data.IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(exprSQL.ToString)
                If data.Read Then
                    ' The minimum length is returned, as the summary says.
                    Return ConversionHelper.ToInt32(data.GetValue("ColumnLengthMin"))
                Else
                    Return 0
                End If
            End Using

        Catch ex As System.Exception
            ' Any error is reported through Bfct.CatchException and 0 is returned, so callers get
            ' the same value as for "no length found".
            Bfct.CatchException(ex, "", MsgBoxStyle.OkOnly) : Return 0
        End Try

    End Function

    ''' <summary>
    ''' Retourniert die Bezeichnung einer Analysen Merkmal Gruppe.
    ''' </summary>
    ''' <param name="man">Mandantcontext.</param>
    ''' <param name="merkmalGruppe">Analysen Merkmal Gruppe.</param>
    ''' <param name="sprache">Geforderte Sprache der Übersetzung.</param>
    ''' <returns>Bezeichnung der Analysen Merkmal Gruppe.</returns>
    ''' <history>
    ''' 01.07.2009  Created
    ''' </history>
    Public Shared Function AnalysenMerkmalGruppeBezeichnung(ByVal man As Mandant, _
                                                 ByVal merkmalGruppe As Integer, _
                                                 ByVal sprache As String) As String

        Dim bezeichnung As String = AnalysenMerkmalGruppeBezeichnung(man, merkmalGruppe)
        ' If the translation is empty, the stored description of the group is returned.
        Dim uebersetzt As String = man.TranslationService.GetTranslation(sprache, bezeichnung)

        If Not String.IsNullOrEmpty(uebersetzt) Then
            Return uebersetzt
        End If

        Return bezeichnung

    End Function

    ''' <summary>
    ''' Retourniert die Bezeichnung einer Analysen Merkmal Gruppe.
    ''' </summary>
    ''' <param name="man">Mandantcontext.</param>
    ''' <param name="merkmalGruppe">Analysen Merkmal Gruppe.</param>
    ''' <returns>Bezeichnung der Analysen Merkmal Gruppe.</returns>
    ''' <history>
    ''' 11.03.2009  Neu
    ''' </history>
    Public Shared Function AnalysenMerkmalGruppeBezeichnung(ByVal man As Mandant, _
                                                ByVal merkmalGruppe As Integer) As String

        Dim bezeichnung As String = String.Empty

        Dim exprSql As New System.Text.StringBuilder
        exprSql.AppendFormat("(Mandant = {0})", man.Id)
        exprSql.AppendFormat(" AND (Typ = {0})", 1250203801)
        exprSql.AppendFormat(" AND (Gruppe = {0})", ToSqlString(merkmalGruppe))

        bezeichnung = man.MainDevice.Lookup.GetString("Bezeichnung", _
                                                      "ELBELORGruppen", _
                                                      exprSql.ToString, _
                                                      "")

        Return bezeichnung

    End Function

    ''' <summary>
    ''' Liest den Freigabestatus einer gegebenen Charge aus der Datenbank aus.
    ''' </summary>
    ''' <param name="man">Der Mandant.</param>
    ''' <param name="artikelnummer">Die Artikelnummer der Charge.</param>
    ''' <param name="auspraegungId">Die Auspraegungs ID.</param>
    ''' <param name="charge">Die Chargennummer.</param>
    ''' <returns>Den, in der Datenbank hinterlegten, Freigabestatus.</returns>
    ''' <history> 	
    ''' 18.01.2011	MRF #362641 - Chargenfreigabe  - Artikelcharge statt Artikelartikelnummer
    ''' </history>
    Public Shared Function GetChargeFreigabestatus(ByVal man As Mandant, _
                                                   ByVal artikelnummer As String, _
                                                   ByVal auspraegungId As Integer, _
                                                   ByVal charge As String) As abaFREIGABE_STATUS
        Return BasicFunctions.GetFreigabeStatusCharge(man, artikelnummer, auspraegungId, charge)
    End Function


    ''' <summary>
    ''' Ermittelt das Verfallsdatum einer Charge durch Lookup.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikel">Artikelnummer.</param>
    ''' <param name="auspraegungId">Auspraegungs-ID.</param>
    ''' <param name="charge">Chargenbezeichnung.</param>
    ''' <returns>Datum Verfallsdatum.</returns>
    ''' <history>
    ''' 19.11.2010  Create
    ''' </history>
    Public Shared Function LookupChargeVerfallsdatum(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As Date

        Dim exprSQL As String = String.Format("Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND Charge = {3}", _
                                              man.Id, ToSqlString(artikel), auspraegungId, ToSqlString(charge))
        Dim verfall As Date = man.MainDevice.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen", exprSQL)

        Return verfall

    End Function

    ''' <summary>
    ''' Prüft Chargen in der WA-Position beim Speichern des Belegs
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegPosition">Die WA. Pos.</param>
    ''' <history> 	
    ''' 01.10.2010	Created
    ''' 29.06.2012	MRF #416067 / #384147 - Gesperrte Chargen mit QS-Pruefung Sperrgrund 40
    ''' </history>
    Public Shared Sub CheckBelegPositionMitQSPruefung(ByVal man As Mandant, ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)

        ' The position must not be Nothing. Only purchase positions of type Artikel are checked.
        If belegPosition.Erfassungsart <> Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            Exit Sub
        End If

        If belegPosition.Positionstyp <> Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel Then
            Exit Sub
        End If

        ' Pruefen ob QS-Pruefung aktiv
        Dim exprSQL As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", _
                                              man.Id.ToString, ToSqlString(belegPosition.Artikelnummer))
        Dim hasQSPruefung As Boolean = ConversionHelper.ToBoolean(man.MainDevice.GenericConnection.Lookup.GetValue("USER_MitQSPruefung", "ELBELORArtikel WITH (ReadUnCommitted)", exprSQL))

        If Not hasQSPruefung Then
            Exit Sub
        End If

        ' Sperrgrund fuer QS-Pruefung
        Dim sperrgrundQS As String = man.MainDevice.GenericConnection.Lookup.GetString("USER_QSPruefungSperrgrund", "ELBELORArtikel WITH (ReadUnCommitted)", exprSQL)
        ' Without a blocking reason on the article, no batch is blocked even when QS checking is
        ' on.
        If String.IsNullOrEmpty(sperrgrundQS) Then
            Exit Sub
        End If

        Try
            ' Every batch on every storage location of the position gets the article's blocking
            ' reason. Locations without a batch collection are skipped.
            For Each pos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition In belegPosition.Lagerplatz
                If pos.ChargenCollection Is Nothing Then
                    Continue For
                End If

                For Each itemC As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In pos.ChargenCollection

                    ChargenFunctions.ChargeSperrgrundAendern(man, _
                                                             belegPosition.Artikelnummer, _
                                                             belegPosition.AuspraegungsHandle, _
                                                             itemC.Charge, _
                                                             False, _
                                                             ConversionHelper.ToInt32(sperrgrundQS), _
                                                             belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SperrgrundBezeichnung(man, ConversionHelper.ToInt32(sperrgrundQS)), _
                                                             "", _
                                                             "", False, False, False, False, False, _
                                                             0, _
                                                             belegPosition.Parent.Errors)
                Next
            Next

        Catch ex As Exception
            ' The error is written to the document's error list before it is rethrown, so it
            ' appears there and still reaches the caller.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, belegPosition.Parent.Errors)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Bildet die generische SQL-Where-Klausel zu einer Belegart und ihrem Kennzeichen.
    ''' </summary>
    ''' <param name="kennzeichen">Kennzeichen der Belegart.</param>
    ''' <returns>Die Where-SQL-Klausel als StringBuilder.</returns>
    ''' <history> 	
    ''' 02.02.2009	Created
    ''' </history> 
    Private Shared Function GetBelegartClause(ByVal kennzeichen As String) As StringBuilder
        Dim clause As New StringBuilder

        clause.AppendFormat("Kennzeichen = {0}", ToSqlString(kennzeichen))
        Return clause
    End Function

    ''' <summary>
    '''	Die Funktion zerlegt den Lotparameter (Artikel::AuspraegungsID::Charge) in die Teile 
    ''' </summary>
    ''' <param name="ArtCharge">ArtCharge Schlüssel</param>
    ''' <history> 	
    ''' 16.02.2009	Changed nach abaBasic.vb CommonLibRENROZO\Basic\Functions
    ''' 03.06.2010	MRF #355965 - Warum keine Artikelcharge-Suche?
    ''' </history> 
    Public Shared Sub ArtCharge2ArtikelCharge(ByVal ArtCharge As String, _
                                              ByRef artikel As String, _
                                              ByRef auspraegungId As Integer, _
                                              ByRef charge As String)
        Try
            ' On an empty key, the ByRef arguments keep whatever the caller passed in. For any
            ' other input they are cleared first.
            If String.IsNullOrEmpty(ArtCharge) Then
                Exit Sub
            End If

            artikel = ""
            auspraegungId = 0
            charge = ""

            ' A count of 2 fills article and batch and leaves AuspraegungID 0. A count of 3 fills
            ' all three. Any other count leaves all outputs empty or 0.
            Select Case Expression.Count(ArtCharge, "::")
                Case 2
                    artikel = Expression.Parse(ArtCharge, 1, "::")
                    charge = Expression.Parse(ArtCharge, 2, "::")

                Case 3
                    artikel = Expression.Parse(ArtCharge, 1, "::")
                    auspraegungId = ConversionHelper.ToInt32(Expression.Parse(ArtCharge, 2, "::"))
                    charge = Expression.Parse(ArtCharge, 3, "::")

                Case Else
                    Exit Sub
            End Select

        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    '''	Die Funktion setzt den Lotparameter (Artikel::AuspraegungsID::Charge) 
    ''' </summary>
    ''' <history> 	
    ''' 16.02.2009	Changed nach abaBasic.vb CommonLibRENROZO\Basic\Functions
    ''' 03.09.2012	MRF #477753 - Chargensuche mit Anweisung: "AuspraegungsID::Chargennummer" aktivieren
    ''' </history> 
    Public Shared Function ArtikelCharge2ArtCharge(ByVal artikel As String, _
                                                   ByVal auspraegungId As Integer, _
                                                   ByVal charge As String) As String
        Dim output As String = ""

        ' Str puts a leading space before non-negative numbers and Trim removes it. Example:
        ' article "4711", ID 5, batch "L1" give "4711::5::L1"; a negative ID keeps its minus sign.
        output = artikel & "::" & Trim(Str(auspraegungId)) & "::" & charge

        Return output
    End Function

    ''' <summary>
    '''	Die Funktion füllt ggf. Einträge ohne AuspraegungsID auf.
    ''' </summary>
    ''' <history> 	
    ''' 12.07.2012	MRF #320056 - Chargenauswahl didaktisch verbessern
    ''' </history> 
    Public Shared Function ArtChargeFillUpAuspraegungId(ByVal artChargeOld As String, Optional ByVal auspraegungId As Integer = 0) As String
        Dim artikel As String = ""
        Dim auspraegungIdOut As Integer = 0
        Dim charge As String = ""
        Dim output As String = ""

        If String.IsNullOrEmpty(artChargeOld) Then
            Return String.Empty
        ElseIf Expression.Count(artChargeOld, "::") <> 2 Then
            Return artChargeOld
        Else
            ' With no ID given, the parse writes into auspraegungId itself, so the ID read from
            ' the key (0 for this form) is used. With an ID given, the parsed ID goes into
            ' auspraegungIdOut, which is not used, and the given ID is written.
            If auspraegungId = 0 Then
                BasicFunctions.ArtCharge2ArtikelCharge(artChargeOld, artikel, auspraegungId, charge)
            Else
                BasicFunctions.ArtCharge2ArtikelCharge(artChargeOld, artikel, auspraegungIdOut, charge)
            End If

            output = BasicFunctions.ArtikelCharge2ArtCharge(artikel, auspraegungId, charge)
        End If
        Return output
    End Function


    ''' <summary>
    ''' Funktion zum Setzen des Statusfelds Freigabestatus der offenen Posten im PelriRo, falls bestimmter 
    ''' Freigabestatus der Chargen zutrifft, die in der Klärungsspalte der Position dieses OPs sind.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="chargen">Liste der Chargen (artikelnummer::auspraegungId::Charge), für die der Check gemacht wird.</param>
    ''' <param name="fibuTan">Tan des zu behandelnden OPs.</param>
    ''' <history>
    ''' 19.04.2011  MRF#384136: Creation
    ''' 05.07.2017  UPGEOS-3542
    ''' </history>
    Public Shared Sub SetStatusOffenerPosten(man As Mandant, chargen As List(Of String), fibuTan As Integer, kto As String)

        ' Nothing or an empty list ends the sub before any setting or database access.
        If chargen Is Nothing OrElse chargen.Count <= 0 Then
            Exit Sub
        End If

        ' Deaktiviert ends the sub before any account or batch is read.
        Dim active As FreigabeStatusPelriroOpKlaerung = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203896))

        If active = FreigabeStatusPelriroOpKlaerung.Deaktiviert Then
            'Automatismus ist deaktiviert
            Exit Sub
        End If

        ' Items are only flagged for an account whose Kontokorrent record exists and has
        ' USER_CheckFreigabeStatusChFuerStatusOP set. Otherwise the sub ends without reading any
        ' batch.
        Dim kontokorrent As Renlarex.OfficeLine.Data.Entities.Main.KontokorrentItem = man.MainDevice.Entities.Kontokorrent.GetItem(kto, man.Id)

        If kontokorrent Is Nothing Then
            Exit Sub
        End If

        Dim setFreigabeStatus As Boolean = ConversionHelper.ToBoolean(kontokorrent.UserDefinedFields("USER_CheckFreigabeStatusChFuerStatusOP").Value)

        If Not setFreigabeStatus Then
            Exit Sub
        End If

        Dim memo As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203898))

        Dim statusSetzen As Boolean = False
        Dim sep As String() = New String() {"::"}

        For Each itemC As String In chargen
            ' Zerlegen
            Dim parts As String() = itemC.Split(sep, StringSplitOptions.RemoveEmptyEntries)

            Dim currentFreigabeStatus As abaFREIGABE_STATUS = GetFreigabeStatusCharge(man, ConversionHelper.ToString(parts(0)), ConversionHelper.ToInt32(parts(1)), ConversionHelper.ToString(parts(2)))

            Select Case active
                Case FreigabeStatusPelriroOpKlaerung.Freigeschaltet
                    'Freigeschaltet
                    statusSetzen = (currentFreigabeStatus = abaFREIGABE_STATUS.Freigeschaltet)

                Case FreigabeStatusPelriroOpKlaerung.Gesperrt
                    'Gesperrt
                    statusSetzen = currentFreigabeStatus = abaFREIGABE_STATUS.Gesperrt

                Case FreigabeStatusPelriroOpKlaerung.FreigeschaltetOderGesperrt
                    'Freigeschaltet oder Gesperrt
                    statusSetzen = currentFreigabeStatus = abaFREIGABE_STATUS.Freigeschaltet Or currentFreigabeStatus = abaFREIGABE_STATUS.Gesperrt

                Case FreigabeStatusPelriroOpKlaerung.Automatik
                    'Alles außer Automatik
                    statusSetzen = currentFreigabeStatus <> abaFREIGABE_STATUS.Automatik

            End Select

            ' One matching batch is enough to flag the item. A mode not handled in the Select
            ' leaves statusSetzen False for that batch.
            If statusSetzen Then
                ' Beim ersten Treffer der Freigabestatuskonstellation abbrechen
                Exit For
            End If
        Next


        If Not statusSetzen Then
            Exit Sub
        End If

        Dim Sql As New StringBuilder
        ' Each call appends a space plus the memo text again, so flagging the same Tan twice adds
        ' the marker twice. Klaerung -1 is non-zero, which is what GetFibuTanForChargen looks for
        ' when clearing.
        Sql.Append("update ELBELOROpHauptsatz set Klaerung = -1, Memo = CONVERT(varchar(max), ISNULL(Memo, '')) + ' ' + @Memo where Mandant = @Mandant and [Tan] = @FibuTan")
        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(Sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("FibuTan", GetType(Integer), fibuTan)
        cmd.AppendInParameter("Memo", GetType(String), memo)

        ' If the update fails, the exception is passed on to the caller, as in the reverse sub.
        Try
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Funktion zum Entfernen des Kennzeichens des Freigabestatus im Memo des offenen Postens im PelriRo, falls bestimmter
    ''' Zusammenhang mit den Freigabestatus der, in dem Beleg, verwendeten Chargen besteht.
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikelnummer">Artikelnummer.</param>
    ''' <param name="auspraegungId">Auspraegungs-ID.</param>
    ''' <param name="charge">Charge.</param>
    ''' <history>
    ''' 18.06.2012	MRF #442311: Creation
    ''' </history>
    Public Shared Sub SetStatusOffenerPostenReverse(ByVal man As Mandant, _
                                                  ByVal artikelnummer As String, _
                                                  ByVal auspraegungId As Integer, _
                                                  ByVal charge As String)
        ' The reverse mode is a separate setting from the flagging mode. The memo text below is
        ' read from the same setting in both subs, which the REPLACE relies on.
        Dim active As FreigabeStatusPelriroOpKlaerungReverse = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203897))
        If active = FreigabeStatusPelriroOpKlaerungReverse.Deaktiviert Then
            'Automatismus ist deaktiviert
            Exit Sub
        End If

        ' Starts as True. With an empty batch list, or a mode not handled in the Select below, it
        ' stays True and the flag is cleared on all items found.
        Dim statusLoeschen As Boolean = True
        Dim memo As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203898))

        'Hole Chargen des Belegs
        Dim gefundeneChargen As List(Of String) = GetBelegChargen(man, artikelnummer, auspraegungId, charge)
        Dim sep As String() = New String() {"::"}

        For Each itemC As String In gefundeneChargen
            Dim parts As String() = itemC.Split(sep, StringSplitOptions.RemoveEmptyEntries)
            Dim currentFreigabeStatus As abaFREIGABE_STATUS = GetFreigabeStatusCharge(man, ConversionHelper.ToString(parts(0)), ConversionHelper.ToInt32(parts(1)), ConversionHelper.ToString(parts(2)))

            'prüfe Freigabestatus der Chargen --> wenn alle Chargen Status aufweisen, der Konstallation entspricht --> lösche Kennzeichen für Status im Memo des OPs, der aktuelle Charge betrifft
            Select Case active
                ' Freigeschaltenauslagern needs every batch in Automatik, and Gesperrtauslagern
                ' needs every batch in AutomatikGesperrt. The combined mode accepts either value
                ' per batch.
                Case FreigabeStatusPelriroOpKlaerungReverse.Freigeschaltenauslagern
                    statusLoeschen = statusLoeschen And currentFreigabeStatus = abaFREIGABE_STATUS.Automatik

                Case FreigabeStatusPelriroOpKlaerungReverse.Gesperrtauslagern
                    statusLoeschen = statusLoeschen And currentFreigabeStatus = abaFREIGABE_STATUS.AutomatikGesperrt

                Case FreigabeStatusPelriroOpKlaerungReverse.EntweederGesperrtOderFreigeschaltenauslagern
                    statusLoeschen = statusLoeschen And (currentFreigabeStatus = abaFREIGABE_STATUS.Automatik Or currentFreigabeStatus = abaFREIGABE_STATUS.AutomatikGesperrt)

            End Select

            ' The first batch that does not match the mode ends the check, so the flag is only
            ' cleared when every batch of the documents matches.
            If Not statusLoeschen Then
                Exit For
            End If
        Next

        If Not statusLoeschen Then Exit Sub

        'hole FibuTan, der Chargen
        Dim fibuTans As List(Of Integer) = GetFibuTanForChargen(man, artikelnummer, auspraegungId, charge)

        ' The flag is cleared on every open flagged item found for the batch's documents, not on
        ' one Tan only.
        For Each itemT As Integer In fibuTans
            Dim Sql As New StringBuilder
            ' REPLACE removes every occurrence of a space followed by the memo text. Example: Memo
            ' "Check MARK MARK" with memo "MARK" becomes "Check". If the memo setting changed
            ' since flagging, no text is removed, but Klaerung is still set to 0.
            Sql.Append("update ELBELOROpHauptsatz set Klaerung = 0, Memo = REPLACE(CONVERT(varchar(max), ISNULL(Memo, '')), ' ' + @Memo, '') where Mandant = @Mandant and [Tan] = @FibuTan")
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(Sql.ToString, True)
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
            cmd.AppendInParameter("FibuTan", GetType(Integer), itemT)
            cmd.AppendInParameter("Memo", GetType(String), memo)

            Try
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                Throw
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Hole Liste von Chargen eines Beleges
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikelnummer">Artikelnummer.</param>
    ''' <param name="auspraegungId">Auspraegungs-ID.</param>
    ''' <param name="charge">Charge.</param>
    ''' <history>
    ''' 18.06.2012	MRF #442311: Creation
    ''' </history>
    Private Shared Function GetBelegChargen(ByVal man As Mandant, _
                                                  ByVal artikelnummer As String, _
                                                  ByVal auspraegungId As Integer, _
                                                  ByVal charge As String) As List(Of String)

        Dim result As New List(Of String)
        Dim sql As New StringBuilder

        ' The recursion follows ReferenzBelID upward. Each round adds the document that an already
        ' found document references, so the set grows from the purchase documents holding this
        ' batch to their source documents. Level 0 matches the batch by article, AuspraegungID and
        ' batch number.
        sql.Append(" With Belege(Belegkennzeichen, BelegArt, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, MitNachweisPflicht, NestedLevel)")
        sql.Append(" As (")
        sql.Append("      Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, 0 As NestedLevel")
        sql.Append("      From KHKEKBelege As b with (readuncommitted)")
        sql.Append("       INNER Join KHKEKBelegarten As ba with (readuncommitted)")
        sql.Append("        On ba.Kennzeichen = b.Belegkennzeichen")
        sql.Append(" 	  inner Join KHKEKBelegePositionen bp with (readuncommitted)")
        sql.Append("        On bp.Mandant = b.Mandant")
        sql.Append(" 	   And bp.BelID = b.BelID")
        sql.Append(" 	  inner Join KHKEKBelegePositionenChargen bpc with (readuncommitted)")
        sql.Append("        On bpc.Mandant = bp.Mandant")
        sql.Append(" 	   And bpc.BelPosId = bp.BelPosID")
        sql.Append(" 	  WHERE b.Mandant = @Mandant")
        sql.Append(" 	   And bpc.Charge = @Charge")
        sql.Append(" 	   And bp.Artikelnummer = @Artikelnummer")
        sql.Append(" 	   And bp.AuspraegungID = @AuspraegungID")
        sql.Append(" 	  UNION ALL")
        sql.Append("       Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, NestedLevel + 1")
        sql.Append("       From KHKEKBelege As b with (readuncommitted)")
        sql.Append("        INNER Join KHKEKBelegarten As ba with (readuncommitted)")
        sql.Append("         On ba.Kennzeichen = b.Belegkennzeichen   ")
        sql.Append(" 	   INNER Join Belege")
        sql.Append("         On Belege.Mandant = b.Mandant")
        sql.Append(" 		And Belege.ReferenzBelID = b.BelID")
        sql.Append(" 	)")
        sql.Append("  Select distinct")
        sql.Append("  bp.Artikelnummer")
        sql.Append("  , bp.AuspraegungID")
        sql.Append("  , bpc.Charge")
        sql.Append("  , c.abaFreigabeStatus")
        sql.Append("  From Belege b with (readuncommitted)")
        sql.Append("   inner Join KHKEKBelegePositionen bp with (readuncommitted)")
        sql.Append("    On bp.Mandant = b.Mandant")
        sql.Append("    And bp.BelID = b.BelID")
        sql.Append("   inner Join KHKEKBelegePositionenChargen bpc with (readuncommitted)")
        sql.Append("    On bpc.Mandant = bp.Mandant")
        sql.Append("    And bpc.BelPosId = bp.BelPosID")
        sql.Append("   inner Join ELBELORChargen c with (readuncommitted)")
        sql.Append("    On bpc.Mandant = c.Mandant")
        sql.Append("    And bpc.Charge = c.Charge")
        sql.Append("    And bp.Artikelnummer = c.Artikel")
        sql.Append("    And bp.AuspraegungID = c.AuspraegungID")
        ' Only batches from documents whose type has MitNachweisPflicht = -1 are listed. The inner
        ' join to ELBELORChargen drops batch entries without a ELBELORChargen row.
        sql.Append("  where b.MitNachweisPflicht = -1")

        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)

        Try
            Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmd.ExecuteReader()
                While reader.Read
                    ' Same "artikel::auspraegungId::charge" form that SetStatusOffenerPosten and
                    ' SetStatusOffenerPostenReverse split again.
                    Dim item As String = String.Format("{0}::{1}::{2}", reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"), reader.GetString("Charge"))
                    If Not result.Contains(item) Then
                        result.Add(item)
                    End If
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Hole Liste der FibuTans zu denen die die chargen gehören
    ''' </summary>
    ''' <param name="man">Mandant.</param>
    ''' <param name="artikelnummer">Artikelnummer.</param>
    ''' <param name="auspraegungId">Auspraegungs-ID.</param>
    ''' <param name="charge">Charge.</param>
    ''' <history>
    ''' 18.06.2012	MRF #442311: Creation
    ''' </history>
    Private Shared Function GetFibuTanForChargen(ByVal man As Mandant, _
                                                  ByVal artikelnummer As String, _
                                                  ByVal auspraegungId As Integer, _
                                                  ByVal charge As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim sql As New StringBuilder

        ' Unlike GetBelegChargen, this recursion runs the other way. Each round adds documents
        ' whose ReferenzBelID points at an already found document, so follow-up documents of those
        ' holding the batch are included, each with its own FibuTAN.
        sql.Append(" With Belege (Belegkennzeichen, BelegArt, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant, MitNachweisPflicht, FibuTAN, NestedLevel)")
        sql.Append("  As (")
        sql.Append("       Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, b.FibuTAN, 0 As NestedLevel")
        sql.Append(" 	  FROM KHKEKBelege As b")
        sql.Append(" 	   INNER JOIN KHKEKBelegarten As ba")
        sql.Append(" 	    On ba.Kennzeichen = b.Belegkennzeichen")
        sql.Append(" 	  inner join KHKEKBelegePositionen bp")
        sql.Append(" 	   on bp.Mandant = b.Mandant")
        sql.Append(" 	   and bp.BelID = b.BelID")
        sql.Append(" 	  inner join KHKEKBelegePositionenChargen bpc")
        sql.Append(" 	   on bpc.Mandant = bp.Mandant")
        sql.Append(" 	   and bpc.BelPosId = bp.BelPosID")
        sql.Append(" 	  WHERE b.Mandant = @Mandant")
        sql.Append(" 	   And bpc.Charge = @Charge")
        sql.Append(" 	   And bp.Artikelnummer = @Artikelnummer")
        sql.Append(" 	   And bp.AuspraegungID = @AuspraegungID")
        sql.Append(" 	  UNION ALL")
        sql.Append(" 	  Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID, b.Mandant, ba.MitNachweisPflicht, b.FibuTAN, NestedLevel + 1")
        sql.Append(" 	  FROM KHKEKBelege As b")
        sql.Append(" 	   INNER JOIN KHKEKBelegarten As ba")
        sql.Append(" 	    On ba.Kennzeichen = b.Belegkennzeichen")
        sql.Append(" 	   INNER JOIN Belege")
        sql.Append(" 	    On Belege.Mandant = b.Mandant")
        sql.Append(" 		And Belege.BelID = b.ReferenzBelID")
        sql.Append(" 	)")
        sql.Append("  Select FibuTAN")
        sql.Append("  from Belege b")
        sql.Append("   inner join ELBELOROpHauptsatz o")
        sql.Append("    on o.Mandant = b.Mandant")
        sql.Append("    and o.[Tan] = b.FibuTAN")
        ' Only open items (IstAusgebucht 0) that are currently flagged for clarification (Klaerung
        ' not 0) are returned. Items SetStatusOffenerPosten never flagged are not touched by the
        ' reverse step.
        sql.Append("  where ISNULL(o.IstAusgebucht, 0) = 0 and isnull(o.Klaerung, 0) <> 0")

        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)

        Try
            Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmd.ExecuteReader()
                While reader.Read
                    ' The same Tan can be reached from several documents or levels; it is added
                    ' only once.
                    If Not result.Contains(reader.GetInt32("FibuTan")) Then
                        result.Add(reader.GetInt32("FibuTan"))
                    End If
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Ermittlung des Quellbeleges mit den Nachweispflicht
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegMain">Übergebener Beleg</param>
    ''' <returns>Beleg-Objekt</returns>
    ''' <history>
    ''' 12.10.2014  MRF #781540 - Erweiterung für MHD-Überwachung und Chargenanalysen
    ''' 21.10.2016  UPGEOS-2796 - MHD-Überwachung
    ''' </history>
    Public Shared Function GetChargenBeleg(ByVal man As Mandant, ByVal belegMain As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg

        ' alle Ebenen des Beleges werden verfolgt bis zum nächsten Beleg, dessen Belegart eine Nachweispflicht hat.
        Dim clause As New StringBuilder
        clause.Append(" With Belege (Belegkennzeichen, BelegArt, Belegjahr, Belegnummer, BelID, ReferenzBelID")
        clause.Append(", Mandant, MitNachweisPflicht, NestedLevel)")
        clause.Append(" As")
        clause.Append(" (")
        clause.Append("     Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID")
        clause.Append("     , b.Mandant, ba.MitNachweisPflicht, 0 As NestedLevel")
        clause.Append("     FROM KHKEKBelege As b with (readuncommitted)")
        clause.Append("      INNER JOIN KHKEKBelegarten As ba with (readuncommitted)")
        clause.Append("       On ba.Kennzeichen = b.Belegkennzeichen")
        clause.Append("     WHERE b.BelID = @BelID")
        clause.Append("      And b.Mandant = @Mandant")
        clause.Append("     UNION ALL")
        clause.Append("     Select b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.BelID, b.ReferenzBelID")
        clause.Append("     , b.Mandant, ba.MitNachweisPflicht, NestedLevel + 1")
        clause.Append("     FROM KHKEKBelege As b with (readuncommitted)")
        clause.Append("      INNER JOIN KHKEKBelegarten As ba with (readuncommitted)")
        clause.Append("       On ba.Kennzeichen = b.Belegkennzeichen")
        clause.Append("     INNER JOIN Belege")
        clause.Append("         On Belege.Mandant = b.Mandant")
        clause.Append("         And Belege.ReferenzBelID = b.BelID")
        clause.Append(" )")
        ' TOP 1 with ORDER BY NestedLevel gives the nearest document in the reference chain whose
        ' document type requires proof. Level 0 is the passed document itself.
        clause.Append(" Select Top 1 Belegkennzeichen, Belegart, Belegjahr, Belegnummer, BelID, ReferenzBelID, Mandant")
        clause.Append(", MitNachweisPflicht, NestedLevel")
        clause.Append(" FROM Belege")
        clause.Append(" WHERE ISNULL(MitNachweisPflicht, 0) != 0")
        clause.Append(" ORDER BY NestedLevel")


        Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(clause.ToString, True)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        ' belegMain must not be Nothing; its Handle is the starting BelID of the chain.
        cmd.AppendInParameter("BelID", GetType(Integer), belegMain.Handle)

        Try
            Dim belID As Integer = 0

            Using reader As Renlarex.OfficeLine.Data.IGenericReader = cmd.ExecuteReader()
                ' TOP 1 yields at most one row, so belID is either that row's BelID or stays 0.
                While reader.Read
                    belID = reader.GetInt32("BelID")
                End While
            End Using

            ' With no match, the passed document is returned; the same happens when loading the
            ' found document fails.
            If belID > 0 Then

                If belID = belegMain.Handle Then
                    'Beleg ist schon der führende
                    Return belegMain
                End If

                ' The found document is loaded into a new Beleg with the passed document's
                ' Erfassungsart. The caller then gets a separate object, not belegMain.
                Dim belegDependant As New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, belegMain.Erfassungsart)

                If belegDependant.Load(belID) Then
                    Return belegDependant
                End If
            End If

            Return belegMain

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#End Region
End Class
