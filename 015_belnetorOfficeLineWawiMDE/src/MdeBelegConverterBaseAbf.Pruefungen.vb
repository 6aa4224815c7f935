' Supplies the checks and lookups used when an MDE document is turned into an Office Line
' document. It resolves the target document code and type names, finds a storage place from a
' bill-of-materials breakdown, and checks delivery dates against configured limits. It also
' evaluates the configured position filters, strips references out of a Soll document, and
' verifies that storage-place quantities add up to the position's base quantity. The checks share
' the settings in BehaviourConfiguration and the Filter collection, and the helpers read the
' current mandant (Man) and MdeBeleg. Two of the helpers call themselves to walk nested
' bill-of-materials levels.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports System.Globalization
Imports belnetor.Mde.Belegfreigabe
Imports FilterTypeEnum = belnetor.OfficeLine.Shared.Filter.FilterTypeEnum

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Übergibt das Feld "BelegartMdeZiel" aus Tabelle "abaMdeMappingBelegartZiel" an die Property "Belegkennzeichen" des belnetor OL Beleges
    ''' </summary>
    ''' <remarks>Diese Methode wird aufgerufen, um einem Mobilitäts-Beleg in einen belnetor-OL Beleg zu konvertieren</remarks>
    Friend Sub SetBelegkennzeichenZielInMdeBeleg(aktMandant As Mandant, ByVal aktMdeBeleg As MdeBeleg, ByVal beleg As Beleg)
        ' Only MDE document codes classified as EK or VK go on; any other code leaves the MDE
        ' document and its names unchanged. The `And` operator here does not short-circuit, so
        ' both classification lookups always run.
        If Not MdeBelegarten.MdeBelegartIstEK(aktMandant, aktMdeBeleg.MdeBelegKennzeichen) And Not MdeBelegarten.MdeBelegartIstVK(aktMandant, aktMdeBeleg.MdeBelegKennzeichen) Then
            Exit Sub
        End If

        Dim beleginfo As String

        ' Each row can overwrite the values set by the row before it, so when several rows come
        ' back, the last non-empty value wins.
        Using reader As IGenericReader = MdeBelegConverterDataProvider.ReadBelegkennzeichenZielInMdeBeleg(aktMandant, aktMdeBeleg, beleg)
            While reader.Read
                'Hier adaptierter SQL-Code
                '(Dies alles, um den belnetor-OL-Belegnamen zu ermitteln zu erfahren)
                If Not String.IsNullOrWhiteSpace(reader.GetString("BelegartMdeZiel")) Then
                    ' If the code may not be changed, the existing MDE code is kept. MdeBelegArt
                    ' and Belegkennzeichen are still looked up in abaMdebelegarten using that
                    ' unchanged code.
                    If MdeBelegkennzeichenChangeAllowed Then
                        aktMdeBeleg.MdeBelegKennzeichen = reader.GetString("BelegartMdeZiel")
                    End If
                    beleginfo = String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(aktMdeBeleg.MdeBelegKennzeichen))
                    aktMdeBeleg.MdeBelegArt = CType(aktMandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Bezeichnung", "abaMdebelegarten", beleginfo)
                    aktMdeBeleg.Belegkennzeichen = CType(aktMandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("StandardBelegartKennzeichen", "abaMdebelegarten", beleginfo)
                End If
                ' A non-empty BelegartOLZiel takes precedence over the standard type code just
                ' read from abaMdebelegarten.
                If Not String.IsNullOrWhiteSpace(reader.GetString("BelegartOLZiel")) Then
                    aktMdeBeleg.Belegkennzeichen = reader.GetString("BelegartOLZiel")
                End If
            End While
        End Using

        ' Uses whatever Belegkennzeichen stands after the loop. If no rows were read, this is the
        ' value the document had on entry.
        beleginfo = String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(aktMdeBeleg.Belegkennzeichen))
        ' An Erfassungsart of 4100 reads the name from the EK type table; every other value reads
        ' it from the VK type table.
        If beleg.Erfassungsart = 4100 Then
            aktMdeBeleg.Belegart = CType(aktMandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Bezeichnung", "KHKEKBelegarten", beleginfo)
        Else
            aktMdeBeleg.Belegart = CType(aktMandant.MainDevice, GenericDevice).GenericConnection.Lookup.GetString("Bezeichnung", "KHKVKBelegarten", beleginfo)
        End If
    End Sub

    ''' <summary>
    ''' Ermittelt den Lagerplatz einer ersten leeren Lagerposition aus einer evtl. vorhandenen Strucklistenauflösung
    ''' </summary>
    ''' <remarks>Wird von einer auteilungsfähige Position aufgerufen!</remarks>
    Friend Function GetLagerplatzFromStueckliste(ByVal stuecklisten As BelegStuecklisteCollection, mitPickplatz As Boolean) As Integer

        Dim posstk As BelegStueckliste
        Dim lstkpos As LagerPosition
        Dim retid As Integer = 0

        ' A missing collection means no place can be found, and 0 signals that to the caller.
        If stuecklisten Is Nothing Then
            Return 0
        End If

        ' Gibt es einen Pickplatz?
        If mitPickplatz = True Then
            ' Any exception here is swallowed, including the one raised when the collection is
            ' empty, because stuecklisten(0) is indexed. In that case retid stays 0 and the search
            ' falls through to the positions below.
            Try
                retid = MdeBasicFunctions.GetArtikelPickPlatzID(Man, stuecklisten(0).Parent.Artikelnummer)
            Catch ex As Exception
            End Try

            If retid > 0 Then
                Return retid
            End If
        End If

        ' Wenn della Lagerposition vorhanden...
        For Each posstk In stuecklisten

            If posstk.HatLagerfuehrung Then
                ' Lagerposition immer in erste Lagerposition einbuchen

                If posstk.Lagerplatz Is Nothing Then Continue For

                ' Takes the first storage position with a positive PlatzHandle. The Exit For
                ' leaves only this inner loop; the outer loop stops at the retid check below.
                For Each lstkpos In posstk.Lagerplatz
                    If lstkpos.PlatzHandle <= 0 Then Continue For
                    retid = lstkpos.PlatzHandle
                    Exit For
                Next lstkpos

            ElseIf posstk.Stuecklistentyp <> Stuecklistentyp.Keine Then
                ' Searches the nested level recursively with the pick place disabled, so the
                ' article pick place is consulted only at the top level.
                retid = GetLagerplatzFromStueckliste(posstk.Stuecklisten, False)
            End If

            ' Stops at the first entry that produced a positive place, so earlier positions win
            ' over later ones.
            If retid > 0 Then Exit For

        Next posstk

        ' As a fallback, takes the first entry that has stock tracking and a Stuecklistentyp of 0.
        ' Its PlatzID is then read from ELBELORArtikel for the current mandant and article, using
        ' a read-uncommitted hint.
        If retid <= 0 Then
            ' Sonst leere Stülistenkopfposition suchen
            posstk = stuecklisten.FirstOrDefault(Function(s) s.HatLagerfuehrung And s.Stuecklistentyp = 0)

            If posstk IsNot Nothing Then
                ' Wenn leere Stülistenposition gefunden Lagerplatz an Hand des Artikels aus den Bestand suchen
                Dim selectstr As String = String.Format("Mandant = {0} and Artikelnummer = {1}", Man.Id, SqlStrings.ToSqlString(posstk.Artikelnummer))
                retid = CType(Man.MainDevice, GenericDevice).GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORArtikel WITH (ReadUnCommitted)", selectstr)
            End If
        End If

        ' A value of 0 or below tells the caller that no storage place was found.
        GetLagerplatzFromStueckliste = retid

    End Function


    ''' <summary>
    ''' Returns True when the position passes. The checked date is the later of Liefertermin and a
    ''' valid USER_OCDate. If the limit is exceeded, it returns False when the mode is not Checked
    ''' and throws when it is. For example, if USER_OCDate is two days after Liefertermin and the
    ''' maximum falls between the two, the OC date is compared and the check fails.
    ''' </summary>
    Private Function CheckOCDate(ByVal pos As BelegPosition) As Boolean

        Dim lieferdatum As Date
        Dim lieferterminmodeMax As MdeBelegfreigabeChBoxMode = MdeBelegfreigabeChBoxMode.Unchecked
        Dim liefertermin_max As Date = Nothing

        lieferterminmodeMax = BehaviourConfiguration.CheckLieferterminMode

        ' When the check is switched off, every position passes.
        If lieferterminmodeMax = MdeBelegfreigabeChBoxMode.Unchecked Then Return True

        liefertermin_max = BehaviourConfiguration.LieferterminMax

        ' Without a valid maximum date there is nothing to compare against, so the position
        ' passes.
        If Not DateTimeHelper.IsValidDate(liefertermin_max) Then Return True

        lieferdatum = pos.Liefertermin

        ' A position that lacks USER_OCDate, or whose USER_OCDate is not a valid date, returns
        ' True here without its Liefertermin being compared to the maximum.
        If pos.UserProperties.Contains("USER_OCDate") Then

            If DateTimeHelper.IsValidDate(ConversionHelper.ToDateTime(pos.UserDefinedProperty("USER_OCDate"))) Then
                If ConversionHelper.ToDateTime(pos.UserDefinedProperty("USER_OCDate")) > lieferdatum Then
                    lieferdatum = ConversionHelper.ToDateTime(pos.UserDefinedProperty("USER_OCDate"))
                End If
            Else
                Return True ' Nur Liefertermin prüfen
            End If
        Else
            Return True ' Nur Liefertermin prüfen
        End If

        ' Only the date parts are compared, so times of day are ignored. A date equal to the
        ' maximum passes.
        If lieferdatum.Date <= liefertermin_max.Date Then
            Return True
        End If


        ' Checked mode turns a violation into error 25020 and aborts the run; any other active
        ' mode lets the caller decide using the False result.
        If lieferterminmodeMax = MdeBelegfreigabeChBoxMode.Checked Then
            ' Hard fehler...
            Throw New OfficeLineException(25020,
                        $"Auftrag {pos.Parent.BelegnummerFormatiert} Pos. {pos.Positionsnummer} " &
                        $"(Artikel {pos.Artikelnummer}): Auslieferungsdatum {lieferdatum.Date.ToShortDateString} " &
                        $"ist größer als das max. angegebene Auslieferungsdatum.")
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Wenn Vorposition kein Nachlieferung war, kann keine weitere Nachlieferung gemacht werden wenn andere Position noch offen
    ''' </summary>
    Private Sub CheckOCDateNachlieferung(ByVal pos As BelegPosition, anzahlPosOCDate As Integer)

        ' vorpos refers to the same object as pos; no earlier position is looked up.
        Dim vorpos As BelegPosition
        Dim lieferterminmodeMax As MdeBelegfreigabeChBoxMode = MdeBelegfreigabeChBoxMode.Unchecked

        lieferterminmodeMax = BehaviourConfiguration.CheckLieferterminMode

        ' This check can throw only while the delivery-date mode is not Unchecked.
        If lieferterminmodeMax = MdeBelegfreigabeChBoxMode.Unchecked Then Return

        vorpos = pos

        If vorpos.UserProperties.Contains("USER_Nachlieferung") Then
            ' The check goes on only if USER_Nachlieferung exists and is false. The parent order
            ' must also carry USER_Teilmengenlieferung; if that property is missing, nothing is
            ' checked.
            If Not ConversionHelper.ToBoolean(vorpos.UserDefinedProperty("USER_Nachlieferung")) Then

                ' VorPos vom KDOrderPos Service ist keine Nachlieferung
                ' geht nun sicherheitshalber nur über Liefertermin

                If vorpos.Parent.UserProperties.Contains("USER_Teilmengenlieferung") Then
                    ' ist der Auftrag als Teilmengenlieferung angelegt (APP->Auftrag)
                    If Not ConversionHelper.ToBoolean(vorpos.Parent.UserProperties("USER_Teilmengenlieferung").Value) Then

                        ' Throws when any other MDE position has a delivery date after today that
                        ' differs from this one and this position's date is also after today, or
                        ' whenever anzahlPosOCDate is above zero. For example, positions due
                        ' tomorrow and in a week under one order trigger error 25020.
                        If (MdeBeleg.MdePositionenAll.Any(Function(p) p.Liefertermin > Date.Now.Date AndAlso p.Liefertermin <> vorpos.Liefertermin) AndAlso vorpos.Liefertermin > Date.Now.Date) Or anzahlPosOCDate > 0 Then

                            Throw New OfficeLineException(25020, $"Unterschiedliche Liefertermine vorhanden. " &
                                                    $"Auftrag {vorpos.Parent.BelegnummerFormatiert} Pos. {vorpos.Positionsnummer} Artikel {vorpos.Artikelnummer} darf nicht geliefert werden.")

                        End If

                    Else
                        ' alles ok wartet auf kompletten Auftrag und darf nicht freigegeben werden
                        ' Überprüfung findet später bei Vollmenge statt
                    End If

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the position satisfies every active filter. matchAll is actually set as
    ''' soon as one filter's comparison contradicts its operand, which ends the loop. For example,
    ''' the filter Integer &gt; 5 against a value of 3 gives compResult -1, which sets matchAll and
    ''' yields False.
    ''' </summary>
    Private Function CheckFilter(ByVal pos As BelegPosition) As Boolean
        '-1 wenn akueller Positionswert kleiner Filterwert
        ' 0 wenn akueller Positionswert gleich Filterwert
        ' 1 wenn akueller Positionswert größer Filterwert

        Dim matchAll As Boolean = False
        Dim compResult As Integer = Integer.MinValue

        Try
            For Each f As Filter In Filter

                If matchAll Then Exit For

                If f.Active = False Then Continue For

                ' A filter without a data type is rejected, so the type-0 branch below is never
                ' reached for an active filter.
                If f.Type = 0 Then
                    Throw New NotSupportedException($"Datentyp für Filter '{f.Name}' nicht angegeben.")
                End If

                Dim pvalue As Object = Nothing

                Try
                    ' The Boolean result is ignored; whatever pvalue holds afterwards goes into
                    ' the comparison.
                    If MdeBasicFunctions.GetPublicValue(pos, f.Name, pvalue) Then
                    End If

                Catch ex As Exception
                    Throw New NotSupportedException($"Eigenschaft für Filter '{f.Name}' konnte nicht ermittelt werden. {ex.Message}")
                End Try

                Try
                    Dim isConvertable As Boolean = True
                    compResult = Integer.MinValue
                    Dim CC As System.Globalization.CultureInfo
                    ' Filter expressions are parsed with en-US rules, so decimals need a point and
                    ' dates follow US order, whatever the machine's culture.
                    CC = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
                    Dim d1 As Date
                    Dim d2 As Date
                    Dim de1 As Decimal
                    Dim de2 As Decimal
                    Dim s1 As Short
                    Dim s2 As Short
                    Dim i1 As Integer
                    Dim i2 As Integer
                    Dim st As String
                    Try


                        ' Despite its name, isConvertable is set to True only when the expression
                        ' fails to parse; it triggers the exception below.
                        isConvertable = False

                        Select Case f.Type
                            Case 0
                                'Do Nothing
                            Case FilterTypeEnum.Datum
                                If Date.TryParse(f.Expression, CC, DateTimeStyles.None, d1) Then
                                    ' A property value that is not of the filter's type makes the
                                    ' CType call throw, and the error is passed on to the caller.
                                    d2 = CType(pvalue, Date)
                                    compResult = d2.CompareTo(d1)
                                Else
                                    isConvertable = True
                                End If

                            Case FilterTypeEnum.Decimal
                                If Decimal.TryParse(f.Expression, NumberStyles.Any, CC, de1) Then
                                    de2 = CType(pvalue, Decimal)
                                    compResult = de2.CompareTo(de1)
                                Else
                                    isConvertable = True
                                End If

                            Case FilterTypeEnum.[Short]
                                If Short.TryParse(f.Expression, NumberStyles.Any, CC, s1) Then
                                    s2 = CType(pvalue, Short)
                                    compResult = s2.CompareTo(s1)
                                Else
                                    isConvertable = True
                                End If

                            Case FilterTypeEnum.[Integer]
                                If Integer.TryParse(f.Expression, NumberStyles.Any, CC, i1) Then
                                    i2 = CType(pvalue, Integer)
                                    compResult = i2.CompareTo(i1)
                                Else
                                    isConvertable = True
                                End If

                            ' All other types are compared as strings with String.Compare, which
                            ' uses the current culture and is case-sensitive.
                            Case Else

                                st = f.Expression
                                compResult = String.Compare(CStr(pvalue), st)

                        End Select

                        If isConvertable Then
                            Throw New NotSupportedException($"Ausdruck '{f.Expression}' kann nicht in den angegebenen Datentyp konvertiert werden.")
                        End If
                    Catch ex As Exception
                        Throw
                    End Try


                    ' compResult is the sign of position value minus filter value. Each case flags
                    ' the position when that sign breaks the operand; for example, "<=" is broken
                    ' only by a positive result.
                    Select Case f.Operand
                        Case "="

                            If compResult <> 0 Then
                                matchAll = True
                            End If

                        Case "<"

                            If compResult >= 0 Then
                                matchAll = True
                            End If

                        Case ">"
                            If compResult <= 0 Then
                                matchAll = True
                            End If
                        Case "<="
                            If compResult > 0 Then
                                matchAll = True
                            End If

                        Case ">="
                            If compResult < 0 Then
                                matchAll = True
                            End If

                        Case "<>"
                            If compResult = 0 Then
                                matchAll = True
                            End If
                        Case Else
                            ' An unknown operand aborts the whole filter evaluation instead of
                            ' skipping that filter.
                            Throw New NotSupportedException($"Operand '{f.Operand}' nicht unterstützt.")
                    End Select

                Catch ex As Exception
                    Throw
                End Try
            Next

            Return Not matchAll

        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Removes the reference matching all three keys from every position of the Soll document. A
    ''' position left without references is removed together with its bill-of-materials children.
    ''' Otherwise its quantities are rebuilt from the references that remain.
    ''' </summary>
    Private Sub RemoveReferenzFromSollbeleg(ByVal sollbeleg As MdeBeleg, referenzTyp As String, referenzBelId As Integer, referenzBelPosId As Integer)

        Try
            ' Matches are collected into a separate list first, because the loop below removes
            ' positions from the collections being searched.
            Dim posToRemove As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)()

            posToRemove.AddRange(sollbeleg.MdePositionen.Where(Function(p) p.MdePosReferenzen.Any(Function(r) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelId = referenzBelId AndAlso r.ReferenzBelPosId = referenzBelPosId)))
            For Each mdePos In posToRemove
                mdePos.MdePosReferenzen.Remove(Function(r) r.ReferenzTyp = referenzTyp AndAlso r.ReferenzBelId = referenzBelId AndAlso r.ReferenzBelPosId = referenzBelPosId)

                ' falls keine Referenzen der mdePos mehr, dann aus Soll-Beleg abgleichen, ansonsten korrigieren 
                If Not mdePos.MdePosReferenzen.Any Then
                    If mdePos.StuecklistenTyp <> Stuecklistentyp.Keine Then
                        RemoveStuecklisteFromSollbelegPos(mdePos)
                    End If

                    ' Removal happens in MdePositionenAll even though the search ran over
                    ' MdePositionen.
                    sollbeleg.MdePositionenAll.Remove(mdePos)
                Else
                    ' Mengen korrigieren
                    mdePos.MengeBasis = mdePos.MdePosReferenzen.Sum(Function(r) r.MengeBasis)
                    mdePos.Menge = mdePos.MdePosReferenzen.Sum(Function(r) r.Menge)
                End If

            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Walks the bill-of-materials tree depth-first. Each child is removed from its parent's list
    ''' and from the document's flat list MdePositionenAll, so no nested position remains.
    ''' </summary>
    Private Shared Sub RemoveStuecklisteFromSollbelegPos(ByVal mdePos As MdeBelegPosition)
        Dim sblPos As MdeBelegPosition

        Try

            If mdePos.StuecklistenTyp <> Stuecklistentyp.Keine Then
                ' Runs backwards so that removing an entry does not shift the indices still to be
                ' visited.
                For jj As Integer = mdePos.Stueckliste.Count - 1 To 0 Step -1
                    sblPos = mdePos.Stueckliste(jj)
                    RemoveStuecklisteFromSollbelegPos(sblPos)

                    mdePos.Stueckliste.Remove(sblPos)

                    mdePos.Parent.MdePositionenAll.Remove(sblPos)
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

#Region "Validation" 'Kapselung
    ''' <summary>
    ''' Gibt zurück, ob in den Basis- und der Lagermenge einer Position das gleiche eingetragen ist
    ''' </summary>
    Private Shared Function ValidateLagerplatzaufteilung(pos As BelegPosition) As Boolean

        Try
            If Not pos.Positionstyp = Positionstyp.Artikel Then Return True
            If pos.Stuecklistentyp = Stuecklistentyp.Typ2 Then Return True

            If pos.Lagerplatz Is Nothing Then pos.Lagerplatz = New LagerPositionCollection

            ' Storage places holding a quantity but no base quantity have their base quantities
            ' recalculated before summing. A conversion factor of 0 is replaced by 1, and that
            ' change is written back onto the position.
            If pos.Lagerplatz.Any(Function(p) p.MengeBasis = 0D AndAlso p.Menge <> 0D) Then
                If pos.UmrechnungsfaktorLagerME = 0D Then pos.UmrechnungsfaktorLagerME = 1D
                LagerIntegration.RefreshLagerposBasisMenge(pos.Lagerplatz, pos.UmrechnungsfaktorLagerME, pos.MengeBasisNks)
            End If

            Dim menge_summe As Decimal = pos.Lagerplatz.Sum(Function(p) p.MengeBasis)
            ' Uses exact decimal equality. For example, a MengeBasis of 10 with places of 4 and 6
            ' is valid; an empty collection sums to 0 and is valid only when MengeBasis is 0.
            Return pos.MengeBasis = menge_summe
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region
End Class
