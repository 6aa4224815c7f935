' Computes, per document position, the base-unit quantity that may still be released to the mobile
' data capture workflow. It supports three modes: the position's full quantity, the position
' quantity minus what is already fulfilled, or a stock-based calculation. The stock-based
' calculation combines ordered and delivered quantities from the process position tables with
' released and captured quantities returned by database functions. Callers pass one dictionary,
' keyed by process position handle, for all positions of a document and call once per position in
' sequence. Each call subtracts the quantity earlier positions with the same handle have already
' claimed, then adds its own. Helpers also build the reference number and switch a position to
' another quantity unit.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.Sage100.Wawi.Mde
Imports belnetor.Shared.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Liefert die verfügbare Artikelmenge je Belegposition für die Belegfreigabe.
    ''' </summary>
    Private Function GetLieferMengeBelegfreigabe(beleg As Beleg, pos As BelegPosition, ByRef vorPosMengenBeleg As Dictionary(Of Integer, Decimal), ByRef vkIstFreigabeZulaessig As Boolean) As Decimal
        ' Non-article positions return 0 at once and leave the caller's vkIstFreigabeZulaessig
        ' unchanged. In every other case the flag starts at True and can only become False in the
        ' stock-based mode, through GetMengenBelegfreigabe.
        Try
            If pos.Positionstyp <> Positionstyp.Artikel Then Return 0

            Dim lieferMenge As Decimal
            Dim gesamtmengeEK As Decimal = 0
            Dim verladeMenge As Decimal = 0
            Dim vorrausPosMenge As Decimal = 0
            Dim mengeFreigegeben As Decimal = 0
            Dim mengeErfasst As Decimal = 0
            Dim vkRestmengeLager As Decimal = 0
            Dim vkLagerbestandBasismenge As Decimal = 0

            'Freigabeebenen für VK grundsätzlich freigeben
            vkIstFreigabeZulaessig = True

            ' Artikelmenge_Beleg releases the position's full base quantity, limited only by the
            ' rounding and the cap further down.
            If MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.Artikelmenge_Beleg Then
                lieferMenge = pos.MengeBasis
            ElseIf MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.Posmenge_MengeFreigabe Then
                Dim bz As String()
                ' An empty result means no fulfilling document types are configured for this
                ' document, so nothing is subtracted.
                bz = BelegFreigabeAbfData.GetBelegartMdeBelegFreigabeMenge(Man, beleg.Handle, beleg.Erfassungsart)
                If bz.Length = 0 Then
                    lieferMenge = pos.MengeBasis
                Else
                    lieferMenge = pos.MengeBasis - BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(Man, bz, beleg.Erfassungsart, beleg.Handle, True, pos)
                    If lieferMenge < 0 Then lieferMenge = 0
                End If
            ElseIf MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.BelnetorLagerbestand Then
                ' A settled position releases nothing, but its earlier claim is still read so the
                ' dictionary update at the end keeps the running total. TryGetValue leaves
                ' vorrausPosMenge at 0 when the handle is not yet present.
                If pos.IstErledigt Then
                    lieferMenge = 0
                    vorPosMengenBeleg.TryGetValue(pos.VorgangspositionsHandle, vorrausPosMenge)
                Else
                    'Menge ermitteln
                    Dim selectCommand As String

                    If beleg.Erfassungsart = Erfassungsart.Einkauf Then
                        ' Purchasing counts the delivered quantity net of returns (GGGeliefert -
                        ' GGRetour). Sales uses GGGeliefert as it is. Both queries only return a
                        ' row while neither the position nor its process is marked fulfilled.
                        selectCommand = "SELECT vp.GGBestellt, (vp.GGGeliefert - vp.GGRetour) AS GGGeliefert, vp.GGBerechnet"
                        selectCommand &= " FROM KHKEKVorgaengePositionen vp WITH(ReadUncommitted)"
                        selectCommand &= "  INNER JOIN KHKEKVorgaenge v WITH(ReadUncommitted)"
                        selectCommand &= "   ON v.Mandant = vp.Mandant"
                        selectCommand &= "   AND v.VorID = vp.VorID"
                        selectCommand &= " WHERE vp.Mandant=" & Man.Id
                        selectCommand &= " And vp.VorPosID=" & pos.VorgangspositionsHandle
                        selectCommand &= " And ISNULL(vp.GGErfuellt, 0) = 0"
                        selectCommand &= " And ISNULL(v.GGErfuellt, 0) = 0"
                    Else
                        selectCommand = "Select vp.GGBestellt, vp.GGGeliefert, vp.GGBerechnet"
                        selectCommand &= " FROM KHKVKVorgaengePositionen vp With(ReadUncommitted)"
                        selectCommand &= "  INNER JOIN KHKVKVorgaenge v WITH(ReadUncommitted)"
                        selectCommand &= "   ON v.Mandant = vp.Mandant"
                        selectCommand &= "   AND v.VorID = vp.VorID"
                        selectCommand &= " WHERE vp.Mandant=" & Man.Id
                        selectCommand &= " And vp.VorPosID=" & pos.VorgangspositionsHandle
                        selectCommand &= " And ISNULL(vp.GGErfuellt, 0) = 0"
                        selectCommand &= " And ISNULL(v.GGErfuellt, 0) = 0"
                    End If

                    Using reader = Man.MainDevice.GenericConnection.ExecuteReader(selectCommand.ToString)
                        ' If no row matches, for example because the process is fulfilled, ordered
                        ' and delivered stay 0. The difference below then turns zero or negative
                        ' and is clamped to 0 later.
                        If reader.Read Then
                            gesamtmengeEK = reader.GetDecimal("GGBestellt")
                            verladeMenge = reader.GetDecimal("GGGeliefert")
                        End If
                        reader.Close()
                    End Using

                    'Freigaben ermitteln
                    GetMengenBelegfreigabe(Man, beleg.Handle, pos.Artikelnummer, pos.AuspraegungsHandle, pos.VorgangspositionsHandle, beleg.Erfassungsart, mengeFreigegeben, mengeErfasst, 0, vkRestmengeLager, vkLagerbestandBasismenge, vkIstFreigabeZulaessig)

                    ' Example: 100 ordered, 30 delivered, 20 already released and 10 captured
                    ' gives 100 - 30 - (20 + 10) = 40 still releasable.
                    lieferMenge = gesamtmengeEK - verladeMenge - (mengeFreigegeben + mengeErfasst)

                    'Freigabemenge nur für VK nachträglich anpassen
                    If beleg.Erfassungsart = Erfassungsart.Verkauf Then
                        ' Reads a client property by numeric key. Only when it converts to True is
                        ' the sales quantity further limited by stock or blocked by the
                        ' release-permission flag.
                        If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200452)) Then
                            If vkIstFreigabeZulaessig Then
                                If pos.HatLagerfuehrung Then
                                    ' A reserved position is capped by the article's stock in base
                                    ' units, and an unreserved one by the remaining stock
                                    ' quantity. Example: 40 releasable with 25 in stock and the
                                    ' position reserved gives 25.
                                    If pos.VKIstReserviert Then
                                        lieferMenge = Mathematic.Min(lieferMenge, vkLagerbestandBasismenge)
                                    Else
                                        lieferMenge = Mathematic.Min(lieferMenge, vkRestmengeLager)
                                    End If
                                Else
                                    'Bedarfs-Artikel ungeprüft zulassen
                                End If
                            Else
                                ' When the database reports that release is not permitted, the
                                ' quantity becomes 0. The flag is also returned to the caller.
                                lieferMenge = 0
                            End If
                        End If
                    End If

                    'Eine Position darf nur einmal angezeigt werden!
                    If Not vorPosMengenBeleg.ContainsKey(pos.VorgangspositionsHandle) Then vorPosMengenBeleg.Add(pos.VorgangspositionsHandle, 0)
                    ' Several positions can point to the same process position. The amount already
                    ' claimed by earlier ones is deducted. Example: 40 available, 15 claimed
                    ' earlier, leaves 25 for this position.
                    vorrausPosMenge = vorPosMengenBeleg.Item(pos.VorgangspositionsHandle)

                    lieferMenge = lieferMenge - vorrausPosMenge
                End If
            End If

            ' Rounds to the position's base-quantity decimals, then caps the result at the
            ' position's own base quantity. Example: 25.004 with 2 decimals and MengeBasis 20
            ' gives 20.
            lieferMenge = Mathematic.Round(lieferMenge, pos.MengeBasisNks)
            lieferMenge = Mathematic.Min(lieferMenge, pos.MengeBasis)

            ' Negative results, from over-release or earlier claims, become 0.
            If lieferMenge < 0 Then lieferMenge = 0

            ' In the fulfilled-quantity mode the value is computed again from scratch here, so
            ' that result replaces the rounded and capped value above.
            If MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.Artikelmenge_Beleg Then

            ElseIf MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.Posmenge_MengeFreigabe Then
                Dim bz As String()
                bz = BelegFreigabeAbfData.GetBelegartMdeBelegFreigabeMenge(Man, beleg.Handle, beleg.Erfassungsart)
                If bz.Length = 0 Then
                    lieferMenge = pos.MengeBasis
                Else
                    lieferMenge = pos.MengeBasis - BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(Man, bz, beleg.Erfassungsart, beleg.Handle, True, pos)
                    If lieferMenge < 0 Then lieferMenge = 0
                End If
            ElseIf MdeBelegFreigabeMengeModus = AbfBelegFreigabeMengeModus.BelnetorLagerbestand Then
                'Menge aufaddieren
                vorrausPosMenge = vorrausPosMenge + lieferMenge
                'Menge aktualisieren
                vorPosMengenBeleg.Item(pos.VorgangspositionsHandle) = vorrausPosMenge
            End If

            Return lieferMenge

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Liefert die Mengen der letzten erfolgreichen Mengenbelegfreigabe (VK).
    ''' </summary>
    Private Shared Sub GetMengenBelegfreigabeVk(ByVal man As Mandant, ByVal belId As Integer, ByVal erfassungsart As Erfassungsart, ByVal artikel As String, ByVal auspraegungId As Integer, ByRef mengeFreizugeben As Decimal, ByRef vkIstFreigabeZulaessig As Boolean)
        ' Rejects purchasing documents before any output parameter is set, by raising error code
        ' 5405.
        If erfassungsart = Erfassungsart.Einkauf Then
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5405, "Die Funktion 'GetMengenBelegfreigabeVk' ist im Einkauf nicht zulässig.")
        End If

        Try
            ' Defaults apply when the view returns no row: nothing left to release, and release
            ' allowed.
            mengeFreizugeben = 0
            vkIstFreigabeZulaessig = True

            Dim selectCommand As String

            Dim selectWhere As New System.Text.StringBuilder
            selectWhere.AppendFormat("(Mandant = {0})", man.Id)
            selectWhere.AppendFormat(" AND (BelID = {0})", belId)
            ' The article number is quoted through SqlStrings.ToSqlString. The numeric identifiers
            ' are inserted as they are.
            selectWhere.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(artikel))
            selectWhere.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)

            selectCommand = "SELECT MdeMengeNochFreizugeben, IstMdeFreigabeZulaessig FROM abaVwMdeFreigabeMengenVK WITH (ReadUnCommitted)"
            selectCommand &= " WHERE " & selectWhere.ToString
            'Suche nach Auftrag
            Using reader = man.MainDevice.GenericConnection.ExecuteReader(selectCommand)
                ' Only the first row of the view is read. Any further matching rows are ignored.
                If reader.Read Then
                    mengeFreizugeben = reader.GetDecimal("MdeMengeNochFreizugeben")
                    vkIstFreigabeZulaessig = ConversionHelper.ToBoolean(reader.GetValue("IstMdeFreigabeZulaessig"))
                End If
                reader.Close()
            End Using

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Liefert die Mengen der letzten erfolgreichen Mengenbelegfreigabe (EK/VK).
    ''' </summary>
    Private Shared Sub GetMengenBelegfreigabe(ByVal man As Mandant, ByVal belId As Integer, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal vorPosId As Integer, ByVal erfassungsart As Erfassungsart,
                                              ByRef mengeFreigegeben As Decimal, ByRef mengeErfasst As Decimal, ByRef mengeVerarbeitet As Decimal, ByRef vkRestmengeLager As Decimal,
                                              ByRef vkLagerbestandBasismenge As Decimal,
                                              ByRef vkIstFreigabeZulaessig As Boolean)
        Dim selectCommand As String
        Dim ekVk As String = String.Empty

        Try
            ' All outputs are reset first, so a missing row yields zero quantities and release
            ' permitted.
            mengeFreigegeben = 0
            mengeErfasst = 0
            mengeVerarbeitet = 0
            vkRestmengeLager = 0
            vkIstFreigabeZulaessig = True
            vkLagerbestandBasismenge = 0

            'EK/VK
            If erfassungsart = Erfassungsart.Einkauf Then
                ekVk = "EK"
            ElseIf erfassungsart = Erfassungsart.Verkauf Then
                ekVk = "VK"
            End If

            'EK/VK mit Pos-Daten
            Dim AF As Short = 0

            ' The same seven arguments feed three database functions, which return released,
            ' captured and processed base quantities in a single row.
            selectCommand = "SELECT dbo.abaMdeGetMdeBelegMengeBasisFreigegeben( {0}, {1}, {2}, {3}, {4}, {5}, {6} ) AS MengeFreigegeben"
            selectCommand &= ", dbo.abaMdeGetMdeBelegMengeBasisErfasst( {0}, {1}, {2}, {3}, {4}, {5}, {6} ) AS MengeErfasst"
            selectCommand &= ", dbo.abaMdeGetMdeBelegMengeBasisVerarbeitet( {0}, {1}, {2}, {3}, {4}, {5}, {6} ) AS MengeVerarbeitet"

            If erfassungsart = Erfassungsart.Einkauf Or erfassungsart = Erfassungsart.Verkauf Then
                ' For purchasing and sales, article and variant are passed as values. Otherwise
                ' SQL NULL is passed in their place.
                selectCommand = String.Format(selectCommand, man.Id, belId, vorPosId, SqlStrings.ToSqlString(artikel), auspraegungId, SqlStrings.ToSqlString(ekVk), AF)
            Else
                selectCommand = String.Format(selectCommand, man.Id, belId, vorPosId, "NULL", "NULL", SqlStrings.ToSqlString(ekVk), AF)
            End If

            'Suche nach Auftrag
            Using reader = man.MainDevice.GenericConnection.ExecuteReader(selectCommand)
                If reader.Read Then
                    mengeFreigegeben = reader.GetDecimal("MengeFreigegeben")
                    mengeErfasst = reader.GetDecimal("MengeErfasst")
                    mengeVerarbeitet = reader.GetDecimal("MengeVerarbeitet")
                End If
                reader.Close()
            End Using

            'nur VK
            If erfassungsart = Erfassungsart.Verkauf Then
                ' The two String.Format calls must stay in this order. The first fills {0}-{3} for
                ' the rest-quantity and permission functions. The stock function appended
                ' afterwards reuses {0}-{2} with different arguments, and the already replaced
                ' placeholders no longer contain braces.
                selectCommand = "SELECT dbo.abaMdeGetFreigabeVkBelegPosRestmenge( {0}, {1}, {2}, {3} ) AS Menge"
                selectCommand &= ", dbo.abaMdeGetIstFreigabeVkBelegPosZulaessig( {0}, {1}, {2}, {3} ) AS IstFreigabeZulaessig"
                selectCommand = String.Format(selectCommand, man.Id, belId, SqlStrings.ToSqlString(artikel), auspraegungId)

                selectCommand &= ", dbo.abaMdeGetArtikelLagerbestanBME( {0}, {1}, {2} ) AS LagerbestandBME"
                selectCommand = String.Format(selectCommand, man.Id, SqlStrings.ToSqlString(artikel), auspraegungId)

                'Suche nach Auftrag
                Using reader = man.MainDevice.GenericConnection.ExecuteReader(selectCommand)
                    If reader.Read Then
                        ' The remaining stock quantity, the release permission and the stock in
                        ' base units come back in one row. They are the three values
                        ' GetLieferMengeBelegfreigabe uses to cap or block sales quantities.
                        vkRestmengeLager = reader.GetDecimal("Menge")
                        vkIstFreigabeZulaessig = ConversionHelper.ToBoolean(reader.GetValue("IstFreigabeZulaessig"))
                        vkLagerbestandBasismenge = reader.GetDecimal("LagerbestandBME")
                    End If
                    reader.Close()
                End Using
            End If

        Catch
            Throw
        End Try
    End Sub

#Region "VersandVK"

    ''' <summary>
    ''' Liefert die verfügbare Artikelmenge je Belegposition für die Belegfreigabe.
    ''' </summary>
    Private Function GetLieferMengeBelegfreigabeVersandVk(beleg As Beleg, pos As BelegPosition, ByRef vorPosMengenBeleg As Dictionary(Of Integer, Decimal), ByRef vkIstFreigabeZulaessig As Boolean) As Decimal
        ' Shipping variant of the release calculation. It reads the mode per document instead of
        ' from MdeBelegFreigabeMengeModus, and it takes its totals from a dynamic SQL command
        ' built for the position.
        Dim gesamtmengeEK As Decimal = 0
        Dim verladeMenge As Decimal = 0

        Try
            ' Non-article positions return 0 without touching vkIstFreigabeZulaessig.
            If pos.Positionstyp <> Positionstyp.Artikel Then Return 0

            Dim mengeFreigegeben As Decimal = 0
            Dim mengeErfasst As Decimal = 0
            Dim vorrausPosMenge As Decimal = 0

            'Weitere Freigabeebenen für VK grundsätzlich freigeben
            vkIstFreigabeZulaessig = True

            'Entprechende Select-Anweisung verwenden
            Using reader = Man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBelegConverter.VersandVkPosGesamtmengenSelectCommand(Man, pos).DynamicSql)
                If reader.Read Then
                    ' The delivered sales quantity acts as the total. The shipped purchasing
                    ' quantity is what is subtracted from it.
                    gesamtmengeEK = reader.GetDecimal("MengeBasisGeliefertVK")
                    verladeMenge = ConversionHelper.ToDecimal(reader.GetValue("MengeBasisVersendetEK"))
                End If
                reader.Close()
            End Using

            Dim lieferMenge As Decimal

            Dim modus As AbfBelegFreigabeMengeModus
            ' The mode is looked up for this specific document, so documents of different types
            ' can be handled differently within one run.
            modus = BelegFreigabeAbfData.AbfBelegartMdeBelegFreigabeMengeModus(Man, beleg)

            If modus = AbfBelegFreigabeMengeModus.Artikelmenge_Beleg Then
                lieferMenge = pos.MengeBasis
            ElseIf modus = AbfBelegFreigabeMengeModus.Posmenge_MengeFreigabe Then
                Dim bz As String()
                bz = BelegFreigabeAbfData.GetBelegartMdeBelegFreigabeMenge(Man, beleg.Handle, beleg.Erfassungsart)
                If bz.Length = 0 Then
                    lieferMenge = pos.MengeBasis
                Else
                    lieferMenge = pos.MengeBasis - BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(Man, bz, beleg.Erfassungsart, beleg.Handle, True, pos)
                    If lieferMenge < 0 Then lieferMenge = 0
                End If
            ElseIf modus = AbfBelegFreigabeMengeModus.BelnetorLagerbestand Then
                ' Both quantities start at 0 and the literal 0 for the processed quantity is
                ' discarded. The result is delivered sales minus shipped purchasing minus released
                ' and captured. Example: 50 - 10 - (5 + 5) = 30.
                GetMengenBelegfreigabeVersandVk(Man, beleg.Handle, pos.VorgangspositionsHandle, beleg.Erfassungsart, mengeFreigegeben, mengeErfasst, 0, vkIstFreigabeZulaessig)
                lieferMenge = gesamtmengeEK - verladeMenge - (mengeFreigegeben + mengeErfasst)

                'Eine Position darf nur einmal angezeigt werden!
                If Not vorPosMengenBeleg.ContainsKey(pos.VorgangspositionsHandle) Then vorPosMengenBeleg.Add(pos.VorgangspositionsHandle, 0)
                vorrausPosMenge = vorPosMengenBeleg.Item(pos.VorgangspositionsHandle)

                lieferMenge = lieferMenge - vorrausPosMenge
            End If

            ' Rounding, the cap at the position quantity and the floor at 0 follow the same rules
            ' as the non-shipping calculation.
            lieferMenge = Mathematic.Round(lieferMenge, pos.MengeBasisNks)
            lieferMenge = Mathematic.Min(lieferMenge, pos.MengeBasis)

            If lieferMenge < 0 Then lieferMenge = 0

            If modus = AbfBelegFreigabeMengeModus.Artikelmenge_Beleg Then

            ElseIf modus = AbfBelegFreigabeMengeModus.Posmenge_MengeFreigabe Then
                Dim bz As String()
                bz = BelegFreigabeAbfData.GetBelegartMdeBelegFreigabeMenge(Man, beleg.Handle, beleg.Erfassungsart)
                If bz.Length = 0 Then
                    lieferMenge = pos.MengeBasis
                Else
                    lieferMenge = pos.MengeBasis - BelegFreigabeAbfData.MdeBelegFreigabeMengeErfuellt(Man, bz, beleg.Erfassungsart, beleg.Handle, True, pos)
                    If lieferMenge < 0 Then lieferMenge = 0
                End If
            ElseIf modus = AbfBelegFreigabeMengeModus.BelnetorLagerbestand Then
                'Menge aufaddieren
                vorrausPosMenge = vorrausPosMenge + lieferMenge
                'Menge aktualisieren
                vorPosMengenBeleg.Item(pos.VorgangspositionsHandle) = vorrausPosMenge
            End If

            Return lieferMenge

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Liefert die Mengen der letzten erfolgreichen Mengenbelegfreigabe (EK/VK).
    ''' </summary>
    Private Shared Sub GetMengenBelegfreigabeVersandVk(ByVal man As Mandant, ByVal belId As Integer, ByVal vorPosID As Integer, ByVal erfassungsart As Erfassungsart,
                                                       ByRef mengeFreigegeben As Decimal, ByRef mengeErfasst As Decimal, ByRef mengeVerarbeitet As Decimal,
                                                       ByRef vkIstFreigabeZulaessig As Boolean)
        Try

        Catch
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' As a side effect, copies the document's reference number into MdeBeleg.Bestellnummer. The
    ''' returned reference is the formatted document number.
    ''' </summary>
    Private Function CreateMdeReferenznummerAbf(beleg As Beleg) As String
        'Bestellnummer Kopf=Vorgangskopf.Referenznummer
        MdeBeleg.Bestellnummer = beleg.Referenznummer

        Dim mdeReferenznummer As String = ""

        If Info.IsNullOrEmpty(mdeReferenznummer) Then
            mdeReferenznummer = beleg.BelegnummerFormatiert
        End If

        ' Truncates to at most 20 characters. Example: a 24-character number keeps its first 20,
        ' and shorter values are returned unchanged.
        mdeReferenznummer = Left(mdeReferenznummer, 20)

        Return mdeReferenznummer
    End Function

    ''' <summary>
    ''' Ändert eine Position um eine bestimmte Mengeneinheit.
    ''' </summary>
    Private Function PosConvertMengeart(pos As BelegPosition, mengeartNeu As ArtikelMengenart) As Boolean
        ' Reads the article's stock unit from ELBELORArtikel. It is needed because the stock-unit
        ' check below cannot rely on the position alone.
        Dim filterBuilder As New System.Text.StringBuilder
        filterBuilder.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", Man.Id, SqlStrings.ToSqlString(pos.Artikelnummer))
        'Mengeneinheit Lager aus Artikel lesen
        Dim lagerMengeEinheit As String = Man.MainDevice.GenericConnection.Lookup.GetString("Lagermengeneinheit", "ELBELORArtikel", filterBuilder.ToString, String.Empty)

        ' When the target unit is missing on the position or lacks a conversion factor, the target
        ' falls back to the current unit, so no conversion happens. The packaging unit also
        ' requires the trading-unit factor.
        If Not pos.Mengenart = mengeartNeu Then
            'Prüfen, ob die neue Mengeneinheit vorhanden ist
            If mengeartNeu = ArtikelMengenart.BasisMengeneinheit And Info.IsNullOrEmpty(pos.BasisMengeneinheit) Then
                mengeartNeu = pos.Mengenart
            ElseIf mengeartNeu = ArtikelMengenart.LagerMengeneinheit And (Info.IsNullOrEmpty(lagerMengeEinheit) Or Info.IsNullOrEmpty(pos.UmrechnungsfaktorLagerME)) Then
                mengeartNeu = pos.Mengenart
            ElseIf mengeartNeu = ArtikelMengenart.HandelsMengeneinheit And (Info.IsNullOrEmpty(pos.HandelMengeneinheit) Or Info.IsNullOrEmpty(pos.UmrechnungsfaktorHandelME)) Then
                mengeartNeu = pos.Mengenart
            ElseIf mengeartNeu = ArtikelMengenart.VerpackungsMengeneinheit And (Info.IsNullOrEmpty(pos.VKVerpackungsMengeneinheit) Or Info.IsNullOrEmpty(pos.UmrechnungsfaktorHandelME) Or Info.IsNullOrEmpty(pos.VKUmrechnungsfaktorVerpackungsME)) Then
                mengeartNeu = pos.Mengenart
            End If
        End If

        ' Returns True on both paths. MengenCalc runs only when the target unit differs from the
        ' current one after the fallback checks.
        If pos.Mengenart = mengeartNeu Then
            Return True
        Else
            MengenCalc(pos, mengeartNeu, True)
            Return True
        End If

    End Function

End Class
