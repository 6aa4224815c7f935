' Finds or creates the document position in Beleg that an MDE position reference should book into,
' then merges batch and serial numbers into storage-place entries. GetAbfBelegPosition scans the
' document's article positions when merging is requested. It compares article, variant, reference
' id or delivery date and descriptions, manual price and storage place. For parts lists it uses
' the recursive GetAbfBelegStueckliste. If nothing fits, it clones or creates a position with zero
' quantities and appends it. PositionAddChargen and PositionAddSeriennummern fill a
' storage-position collection, and throw error 5403 when no storage position matches. All of them
' share the class state Beleg, MdeBeleg and Errors.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public Class MdeBuildAbfBelege
  Inherits MdeBuildBase

  'Paletten/Pallettenposition
  Private Function GetAbfBelegPosition(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal appErrors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal zusammenfassen As Boolean, ByVal ignoreReferenzBelPosId As Boolean) As belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement
    ' preisGleich is the running match flag: it starts True for each article position and every
    ' criterion can only narrow it. After the loop, True means a matching position or parts-list
    ' entry was found. neuePos marks a match whose manual price or discount differs, which leads
    ' to a clone instead of reuse. The result wraps a parts-list entry, the matched position or a
    ' new one. It is Nothing for an unmatched replacement article, a failed SetArtikel, or any
    ' exception.
    Dim preisGleich As Boolean = False, neuePos As Boolean = False
    Dim posIndex As Integer

    Dim artPos As BelegPosition = Nothing
    Dim artStueckliste As BelegStueckliste = Nothing
    Try

      ' Without zusammenfassen, preisGleich stays False, so a new position is always built unless
      ' the MDE item is a replacement article.
      If zusammenfassen Then
        For i As Integer = 0 To Beleg.Positionen.Count - 1
          ' Flags are reset per position so a non-article position, which is skipped, leaves
          ' preisGleich False.
          preisGleich = False : neuePos = False : posIndex = 0

          artPos = Beleg.Positionen.ItemByIndex(i)
          If artPos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel Then
            preisGleich = True

            If preisGleich Then preisGleich = (artPos.Artikelnummer = mdePosRef.Parent.Artikelnummer)
            If preisGleich Then preisGleich = (artPos.AuspraegungsHandle = mdePosRef.Parent.AuspraegungID)

            If preisGleich Then
              ' With a usable reference position id, the match relies only on the user field
              ' USER_ReferenzBelPosID; delivery date and descriptions are not compared. A missing
              ' or unconvertible field leaves 0, which never equals the positive reference id. For
              ' example, a stored 0 against reference 4711 gives no match.
              If Not ignoreReferenzBelPosId And mdePosRef.ReferenzBelPosId > 0 Then
                Dim iReferenzBelPosId As Integer = 0
                Try
                  iReferenzBelPosId = Renlarex.Core.Tools.ConversionHelper.ToInt32(artPos.UserDefinedProperty("USER_ReferenzBelPosID"))
                Catch
                End Try
                If preisGleich Then preisGleich = (iReferenzBelPosId = mdePosRef.ReferenzBelPosId)

              Else

                ' An invalid MDE delivery date disables this criterion, so any delivery date of
                ' the existing position is accepted.
                If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(mdePosRef.Liefertermin) Then
                  If preisGleich Then preisGleich = (artPos.Liefertermin = mdePosRef.Liefertermin)
                End If

                ' Descriptions are compared only when the field USER_MengeKg is absent from table
                ' abaPalettenPos.
                If Not belnetor.OfficeLine.Integration.BasicFunctions.FieldExist(man, "USER_MengeKg", "abaPalettenPos") Then
                  If preisGleich Then preisGleich = (artPos.Bezeichnung1 = mdePosRef.Parent.Bezeichnung1)
                  If preisGleich Then preisGleich = (artPos.Bezeichnung2 = mdePosRef.Parent.Bezeichnung2)
                End If
              End If
            End If

            If preisGleich Then
              ' This check applies only when the MDE document type carries prices and the MDE
              ' price is manual. A position with the same manual price and discount is reused.
              ' Otherwise neuePos is set while preisGleich stays True, so the loop still stops at
              ' this position and it becomes the clone source.
              If MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen) <> 0 And mdePosRef.Parent.IstEinzelpreisManuell Then
                If artPos.IstEinzelpreisManuell Then
                  If artPos.Einzelpreis = mdePosRef.Parent.Einzelpreis And artPos.Rabatt = mdePosRef.Parent.Rabatt Then
                    ' Noop
                  Else
                    neuePos = True
                  End If
                Else
                  neuePos = True
                End If
              Else
                ' Noop
              End If
            End If

            If preisGleich Then
              ' Without the license option checked here, the storage place takes part in matching.
              ' A zero-quantity position gets its first storage place overwritten with the MDE
              ' one. A filled position must already sit on the same place. Example: Menge 5 on
              ' place 12 against MDE place 15 gives no match, and scanning continues.
              If Not Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(CType(32768, Renlarex.Licensing.OfficeLine.LicenseOptionsWawi)) Then
                ' wenn Mandant einplatzfähig, dann überschreiben
                If Not artPos.Lagerplatz Is Nothing Then
                  If artPos.Lagerplatz.Count > 0 Then
                    If artPos.Menge = 0 Then
                      artPos.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID
                      artPos.Lagerplatz(0).Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, mdePosRef.Parent.LagerplatzID)
                    Else
                      If preisGleich Then preisGleich = (artPos.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID)
                    End If
                  End If
                End If
              End If
            End If

            ' The first match wins. artPos keeps pointing at it, and the clone branch or the final
            ' return uses it.
            If preisGleich Then
              posIndex = i
              Exit For
            End If

            ' Stückliste/Stücklistenposition
            If Not artPos.Stuecklistentyp = 0 Then
              Dim artStuecklistePos As BelegStueckliste = Nothing
              For Each stueckPos As BelegStueckliste In artPos.Stueckliste
                artStuecklistePos = GetAbfBelegStueckliste(man, artPos, stueckPos, mdePosRef, zusammenfassen, ignoreReferenzBelPosId)
                If Not artStuecklistePos Is Nothing Then
                  preisGleich = True
                  artStueckliste = artStuecklistePos
                  Exit For
                End If
              Next

              If Not artStueckliste Is Nothing Then
                artPos = Nothing
                ' Referenz auf Objekte der Stückliste merken
                Return New belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement(artStueckliste)
              Else
                ' Nothing. nur Artikelpos berücksichtigen
              End If
            End If

          End If

          ' Clearing artPos means that after a loop without a match artPos is Nothing, and the
          ' new-position branch builds one.
          artPos = Nothing
        Next
      End If


      If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
        If preisGleich Then
          Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': gleichartige Artikelposition im Beleg vorhanden", CType(mdePosRef.Parent.PosIndex, String), mdePosRef.Parent.Artikelnummer))
        Else
          Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': keine gleichartige Artikelposition im Beleg vorhanden", CType(mdePosRef.Parent.PosIndex, String), mdePosRef.Parent.Artikelnummer))
        End If
      End If

      ' Not binds tighter than And, and And binds tighter than Or. This reads as (Not preisGleich)
      ' Or (preisGleich And neuePos). An exact match skips this block and returns the existing
      ' position unchanged.
      If Not preisGleich Or preisGleich And neuePos Then
        ' Position zugfügen

        If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("neue Artikelposition hinzufügen")

        ' The clone takes the matched position's data, drops its pallets, links back to the
        ' matched position's Vorgangsposition handle and is flagged as manually priced. The
        ' matched position stays in the document as it was.
        If preisGleich And neuePos Then
          ' clone, da das Objekt noch referenziert wird
          Dim posClone As BelegPosition = Nothing
          If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Einzelpreis/Rabatt geändert, Position clonen")
          posClone = artPos.CloneData()      '  254.11
          MdeBasicFunctions.PosClearPaletten(man, posClone)    ' nicht clonen, Platten-Seq. nicht übernehmen, bug904
          posClone.SetVorgangspositionsReferenz(artPos.VorgangspositionsHandle)
          posClone.IstEinzelpreisManuell = True
          artPos = Nothing
          artPos = posClone
          posClone = Nothing
        Else
          ' A replacement article without a matching position produces no new position at all.
          If mdePosRef.Parent.IstErsatzartikel Then
            Return Nothing
          End If
          artPos = New BelegPosition(Beleg)
          If Not artPos.Initialize(Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel) Then
            ' Err.Raise throws, so control goes to the Catch, which logs the error and reaches the
            ' final Return Nothing.
            Err.Raise(5200, "MdeBuildAbfBelege::GetAbfBelegPosition", Renlarex.Core.Tools.StringHelper.ReplaceString(MdeConst.LoadResString(200), TypeName(artPos) & ".Initialize"))
            Return Nothing
          End If
          If Not artPos.SetArtikel(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID) Then
            Dim errm As String = String.Empty
            errm = Renlarex.Core.Tools.StringHelper.ReplaceString(MdeConst.LoadResString(200), TypeName(artPos) & ".SetArtikel")
            ' The message is resource text 200 with its placeholder replaced by the type name plus
            ' ".SetArtikel", followed by the document's latest error if there is one. Document
            ' errors go to the MDE position, and class errors go to the MDE document.
            If artPos.Parent.Errors.Count > 0 Then errm &= Environment.NewLine & artPos.Parent.Errors(artPos.Parent.Errors.Count - 1).Description
            Me.Errors.AppendError(5200, errm)
            artPos.Parent.Errors.CopyTo(mdePosRef.Parent.Errors)
            Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            Return Nothing
          End If

          '18639 ' 276.2 SP3 Mengeneinheit der Position übernehmen, wenn nicht durch Beleg z.B. durch Bestellung bereits vorgegeben
          If mdePosRef.ReferenzBelId = 0 Or mdePosRef.Parent.Parent.ReferenzBelId = 0 Then
            If Not mdePosRef.Parent.MengeArt = artPos.Mengenart Then
              If mdePosRef.Parent.MengeArt >= 0 AndAlso Not mdePosRef.Parent.MengeArt = 3 Then
                Dim lastMengeBasis As Decimal = artPos.MengeBasis
                artPos.Mengenart = mdePosRef.Parent.MengeArt
                Select Case artPos.Mengenart
                  Case Renlarex.OfficeLine.Engine.ArtikelMengenart.Verpackungs
                    artPos.Mengeneinheit = artPos.VKVerpackungsMengeneinheit
                    If artPos.UmrechnungsfaktorHandelME = 0 Then artPos.UmrechnungsfaktorHandelME = 1
                    If artPos.VKUmrechnungsfaktorVerpackungsME = 0 Then artPos.VKUmrechnungsfaktorVerpackungsME = 1
                  Case Renlarex.OfficeLine.Engine.ArtikelMengenart.Handels
                    artPos.Mengeneinheit = artPos.HandelMengeneinheit
                    If artPos.UmrechnungsfaktorHandelME = 0 Then artPos.UmrechnungsfaktorHandelME = 1
                  Case Else
                    artPos.Mengeneinheit = artPos.BasisMengeneinheit
                End Select
                If Not artPos.MengeBasis.Equals(lastMengeBasis) Then
                  artPos.MengeBasis = lastMengeBasis
                  artPos.RefreshMenge(True, 0)
                End If
              End If
            End If
          End If

          ' Positions tied to a reference document get number "0". Others get the next number from
          ' GetNextPosNumber.
          If mdePosRef.ReferenzBelId > 0 Or mdePosRef.Parent.Parent.ReferenzBelId > 0 Then
            ' wenn bezogene Position, so autom. positionnummern beim Speichern belassen
            artPos.Positionsnummer = "0"
          Else
            artPos.Positionsnummer = GetNextPosNumber(artPos, True)
          End If
        End If

        ' The document's delivery date is the default, and a valid MDE date overrides it. This
        ' applies to clones and to new positions alike.
        artPos.Liefertermin = Beleg.Liefertermin
        If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(mdePosRef.Liefertermin) Then
          artPos.Liefertermin = mdePosRef.Liefertermin
        End If
        '#14711
        If mdePosRef.VorPosId > 0 Then
          ' umterstellen auf Vorposition
          artPos.SetVorgangspositionsReferenz(mdePosRef.VorPosId)
        End If

        ' Stores the reference id that the matching at the top of this method reads on later
        ' calls. If the user field does not exist, the exception is swallowed.
        If Not ignoreReferenzBelPosId And mdePosRef.ReferenzBelPosId > 0 Then
          ' merken der Referenz-ID
          ' 254.26 ERR:abgit#6685. es kann Kunde mit anderer Version bestellen und Waren liefern
          Try
            artPos.UserDefinedProperty("USER_ReferenzBelPosID") = mdePosRef.ReferenzBelPosId
          Catch ex As Exception
            ' handle User-defined Property is not available
          End Try
        End If

        ' With a manual MDE price, price, discount and flag are set before one Calculate.
        ' Otherwise a nonzero MDE price or discount is applied without the manual flag: price
        ' first, recalculated, then discount, recalculated. When both are zero, the price from
        ' SetArtikel stays.
        If MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen) <> 0 And mdePosRef.Parent.IstEinzelpreisManuell Then
          artPos.Einzelpreis = mdePosRef.Parent.Einzelpreis
          artPos.Rabatt = mdePosRef.Parent.Rabatt
          artPos.IstEinzelpreisManuell = True
          artPos.Calculate()
        Else
          If mdePosRef.Parent.Einzelpreis <> 0 Or mdePosRef.Parent.Rabatt <> 0 Then
            artPos.Einzelpreis = mdePosRef.Parent.Einzelpreis
            artPos.Calculate()
            artPos.Rabatt = mdePosRef.Parent.Rabatt
            artPos.Calculate()
          End If
        End If

        ' definitiv setzen   '14718
        artPos.Menge = 0.0
        ' The position enters the document with zero quantity and base quantity and an empty
        ' storage-place collection, whether it is new or cloned.
        artPos.MengeBasis = 0.0
        artPos.RefreshMenge(True, 0)
        ' Each parts-list entry gets the same reset, for both its current and its load values.
        artPos.Lagerplatz = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection()

        ' Stückliste auch initialisieren
        If Not artPos.Stueckliste Is Nothing Then
          For Each stuecklPos As BelegStueckliste In artPos.Stueckliste
            stuecklPos.MengeBasis = 0
            stuecklPos.MengeBasisLoad = 0.0
            stuecklPos.LagerplatzLoad = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection()
            stuecklPos.Lagerplatz = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection()
          Next stuecklPos
        End If


        '#10643 Palette wird nicht übertragen
        Beleg.Positionen.Add(artPos)

      End If
      ' Rückgabe eines Paletten-/Positionsdaten-Objektes als Referenz
      Return New belnetor.OfficeLine.Integration.AbfBelegPositionsBaseElement(artPos)
    Catch ex As Exception
      ' Every exception, including the Err.Raise above, is logged into the class Errors, and the
      ' method then returns Nothing.
      belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the entry itself when it matches the MDE item, otherwise the first matching
  ''' descendant, otherwise Nothing. zusammenfassen is only passed on. The null checks throw before
  ''' the Try, so they reach the caller, whose own Catch logs them.
  ''' </summary>
  Private Function GetAbfBelegStueckliste(ByVal man As Mandant, ByVal posMain As BelegPosition, ByVal stueck As BelegStueckliste, ByVal mdePosRef As MdePositionReferenz, ByVal zusammenfassen As Boolean, ByVal ignoreReferenzBelPosId As Boolean) As BelegStueckliste
    Dim subArtStueckliste As BelegStueckliste = Nothing

    If posMain Is Nothing Then Throw New ArgumentNullException("Position")
    If stueck Is Nothing Then Throw New ArgumentNullException("Stueckliste")

    Try
      Dim neuePos As Boolean = False, preisGleich As Boolean = False
      Dim preisAbweichend As Boolean = False
      Dim lagerplatzCol As belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase = Nothing
      Dim iReferenzBelPosId As Integer = 0

      preisGleich = True
      Try
        ' The reference id is read from the parent article position, so every entry in its parts
        ' list is compared against the same value. A missing field leaves 0.
        iReferenzBelPosId = Renlarex.Core.Tools.ConversionHelper.ToInt32(posMain.UserDefinedProperty("USER_ReferenzBelPosID"))
      Catch
      End Try
      If preisGleich Then preisGleich = (stueck.Artikelnummer = mdePosRef.Parent.Artikelnummer)
      If preisGleich Then preisGleich = (stueck.AuspraegungsHandle = mdePosRef.Parent.AuspraegungID)

      If preisGleich Then
        ' Unlike the article level, no delivery date is compared here, and descriptions are used
        ' whenever no reference id applies.
        If Not ignoreReferenzBelPosId And mdePosRef.ReferenzBelPosId > 0 Then
          If preisGleich Then preisGleich = (iReferenzBelPosId = mdePosRef.ReferenzBelPosId)
        Else
          If preisGleich Then preisGleich = (stueck.Bezeichnung1 = mdePosRef.Parent.Bezeichnung1)
          If preisGleich Then preisGleich = (stueck.Bezeichnung2 = mdePosRef.Parent.Bezeichnung2)
        End If
      End If

      If preisGleich Then
        ' Only the unit price is compared here, not the discount. A difference is recorded in
        ' preisAbweichend.
        If MdeBelegarten.MdeBelegartMitPreis(man, MdeBeleg.MdeBelegKennzeichen) <> 0 And mdePosRef.Parent.IstEinzelpreisManuell Then
          If stueck.IstEinzelpreisManuell Then
            If stueck.Einzelpreis = mdePosRef.Parent.Einzelpreis Then
              ' Noop
            Else
              preisAbweichend = True
            End If
          Else
            preisAbweichend = True
          End If
        Else
          ' Noop
        End If
      End If


      If preisGleich Then
        If Not Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(CType(32768, Renlarex.Licensing.OfficeLine.LicenseOptionsWawi)) Then
          ' wenn Mandant einplatzfähig, dann überschreiben
          If Not stueck.Lagerplatz Is Nothing Then
            If stueck.Lagerplatz.Count > 0 Then
              ' Here the empty-entry test uses MengeBasis rather than Menge. A zero base quantity
              ' lets the MDE storage place overwrite the first entry, and otherwise places must be
              ' equal.
              If stueck.MengeBasis = 0 Then  ' aktuelle Lagerplatz als leerer Eintrag vorhanden
                stueck.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID
                stueck.Lagerplatz(0).Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, mdePosRef.Parent.LagerplatzID)
              Else
                If preisGleich Then preisGleich = (stueck.Lagerplatz(0).PlatzHandle = mdePosRef.Parent.LagerplatzID)
              End If
            End If
          End If
        End If
      End If

      ' Rekursion in Unterobjekte
      If Not preisGleich And Not stueck.Stuecklistentyp = 0 Then
        ' Recursion goes into the Stuecklisten children only when this entry did not match and has
        ' a nonzero parts-list type. If no child matches, neuePos is set, which makes the method
        ' return Nothing.
        For Each subStueck As BelegStueckliste In stueck.Stuecklisten
          subArtStueckliste = GetAbfBelegStueckliste(man, posMain, subStueck, mdePosRef, zusammenfassen, ignoreReferenzBelPosId)
          If Not subArtStueckliste Is Nothing Then
            Exit For
          End If
        Next

        If subArtStueckliste Is Nothing Then
          ' Referenz nicht merken
          neuePos = True
        End If
      End If


      If preisGleich Or Not subArtStueckliste Is Nothing Then
        Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': gleichartige Stuecklistenposition im Beleg vorhanden", CType(mdePosRef.Parent.PosIndex, String), mdePosRef.Parent.Artikelnummer))
      Else
        Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': keine gleichartige Stuecklistenposition im Beleg vorhanden", CType(mdePosRef.Parent.PosIndex, String), mdePosRef.Parent.Artikelnummer))
      End If

      ' Example: the entry matches and returns itself. The entry misses but a grandchild matches,
      ' so the grandchild comes back through each recursion level.
      If Not neuePos And preisGleich Then
        Return stueck
      End If

      If Not neuePos And Not subArtStueckliste Is Nothing Then
        Return subArtStueckliste
      End If

      Return Nothing
    Catch ex As Exception
      ' An exception is logged and treated like no match, so the caller falls back to article
      ' positions.
      belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
      Return Nothing
    End Try

  End Function

  ' Einfügen von neuen Chargennummern zu bereits vorhandenen Chargen in der Position
  Private Function PositionAddChargen(ByVal man As Mandant, ByRef lagerPosCollection As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection, ByVal mdePos As MdeBelegPosition, ByVal mdePosRef As MdePositionReferenz) As Boolean
    ' This runs in two stages. First, each non-empty batch in mdePosRef.Chargen is registered in
    ' ELBELORChargen per client, article and batch. Then MdePosRefChargen are merged into the
    ' matching storage positions. lagerPosCollection is ByRef, so a Nothing collection is replaced
    ' by an empty one, which then fails with 5403. The method returns True or throws.
    Dim duplFound As Boolean
    Dim lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
    Dim chEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
    Dim liefChg As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
    Dim lagerPosFound As Boolean
    Dim sq As String
    Dim i As Integer
    Dim mdePosRefCh As MdePositionRefCh

    Try
      If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Chargen prüfen...")
      liefChg = mdePosRef.Chargen
      If liefChg Is Nothing Then liefChg = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()

      'neue Chargen übertragen
      For Each chEintrag In liefChg
        ' Batches registered in ELBELORChargen come from Chargen, while the batches booked onto
        ' storage places below come from MdePosRefChargen. Empty batch numbers are skipped.
        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(chEintrag.Charge) Then
          ' The existence check and the insert run as one statement, so a repeated batch for the
          ' same client and article is not inserted again. Text values go through ToSqlString, and
          ' the client id is numeric.
          sq = "IF NOT EXISTS (SELECT 1 FROM ELBELORChargen WITH (ReadUncommitted)"
          sq &= " WHERE Mandant=" & CType(man.Id, String)
          sq &= "   AND Artikel=" & Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePos.Artikelnummer)
          sq &= "   AND Charge=" & Renlarex.Core.Tools.SqlStrings.ToSqlString(chEintrag.Charge)
          sq &= ")"
          sq &= " BEGIN"
          sq &= " INSERT INTO ELBELORChargen (Mandant, Artikel, Charge) "
          sq &= String.Format(" VALUES ({0}, {1}, {2})", man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePos.Artikelnummer), Renlarex.Core.Tools.SqlStrings.ToSqlString(chEintrag.Charge))
          sq &= " END"
          man.MainDevice.GenericConnection.ExecuteNonQuery(sq)
        End If
      Next
      liefChg = Nothing

      If lagerPosCollection Is Nothing Then lagerPosCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection()

      lagerPosFound = False
      For Each lagerPos In lagerPosCollection
        ' With LagerplatzID 0, every storage position in the collection receives the batches.
        ' Example: two places and a batch of 3 give 3 on each place.
        If mdePos.LagerplatzID = 0 Or lagerPos.PlatzHandle = mdePos.LagerplatzID Then
          lagerPosFound = True

          For i = 0 To mdePosRef.MdePosRefChargen.Count - 1
            mdePosRefCh = CType(mdePosRef.MdePosRefChargen(i), MdePositionRefCh)
            duplFound = False

            If lagerPos.ChargenCollection Is Nothing Then lagerPos.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()

            For Each chEintrag In lagerPos.ChargenCollection
              ' Batch numbers compare case-insensitively, and the existing spelling is kept.
              ' Example: "ab12" with 2 plus "AB12" with 3 gives 5.
              If UCase(chEintrag.Charge) = UCase(mdePosRefCh.Charge) Then
                duplFound = True
                chEintrag.Menge += mdePosRefCh.Menge  ' Summe
                Exit For
              End If
            Next

            If Not duplFound Then
              chEintrag = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag()
              chEintrag.Charge = mdePosRefCh.Charge
              chEintrag.Menge = mdePosRefCh.Menge
              lagerPos.ChargenCollection.Add(chEintrag)
              chEintrag = Nothing
            End If
          Next
          mdePosRefCh = Nothing
        End If
      Next

      ' Raised when the collection is empty or no storage position has the MDE place. The Catch
      ' rethrows it to the caller.
      If Not lagerPosFound Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5403, String.Format("Lagerposition konnte nicht ermittelt werden. ({0})", System.Reflection.MethodBase.GetCurrentMethod.Name))

      ' Daten gültig!
      Return True

    Catch ex As Exception
      Throw
    End Try
  End Function

  ' Einfügen von neuen Seriennummern zu bereits vorhandenen Seriennummern in der Position
  Private Function PositionAddSeriennummern(ByVal man As Mandant, ByRef lagerPosCollection As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection, ByVal mdePos As MdeBelegPosition, ByVal mdePosRef As MdePositionReferenz) As Boolean
    ' Uses the same storage-place selection as PositionAddChargen. Serial numbers already present,
    ' compared case-insensitively, are skipped, and there is no quantity to add up. The method
    ' returns True or throws 5403 when no storage position matches.
    Dim duplFound As Boolean
    Dim lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
    Dim seEintrag As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag
    Dim lagerPosFound As Boolean
    Dim i As Integer

    Try
      If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Seriennummern in Position einfügen...")
      If lagerPosCollection Is Nothing Then lagerPosCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection()

      lagerPosFound = False
      For Each lagerPos In lagerPosCollection
        If mdePos.LagerplatzID = 0 Or lagerPos.PlatzHandle = mdePos.LagerplatzID Then
          lagerPosFound = True

          For i = 0 To mdePosRef.MdePosRefSeriennummern.Count - 1
            Dim mdePosRefSe As MdePositionRefSn = CType(mdePosRef.MdePosRefSeriennummern(i), MdePositionRefSn)
            duplFound = False

            If lagerPos.SeriennummernEintraege Is Nothing Then lagerPos.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection()

            For Each seEintrag In lagerPos.SeriennummernEintraege
              If seEintrag.Seriennummer.ToUpper = mdePosRefSe.Seriennummer.ToUpper Then
                duplFound = True
                Exit For
              End If
            Next

            ' New serial numbers are converted by the MDE reference entry itself before being
            ' appended.
            If Not duplFound Then lagerPos.SeriennummernEintraege.Add(mdePosRefSe.ToSeriennummernEintrag)
          Next
        End If
      Next

      If Not lagerPosFound Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(5403, String.Format("Lagerposition konnte nicht ermittelt werden. ({0})", System.Reflection.MethodBase.GetCurrentMethod.Name))

      ' Daten gültig!
      Return True

    Catch ex As Exception
      Throw
    End Try
  End Function

End Class
