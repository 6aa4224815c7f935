' These routines prepare and tidy a document (Beleg) built from mobile data entry positions before
' it is saved. They check positions before they are inserted. They also balance payment condition
' amounts against the gross total and clear absolute discounts that a linked document already
' carries. Other steps fill in position numbers, quantities, process-position links, prices and
' delivery dates, and drop zero-quantity positions. Database lookups go through the generic
' connection of Me.Man.MainDevice, using purchase (EK) tables when Erfassungsart is Bestellung and
' sales (VK) tables otherwise. Some methods record failures in Errors through LogError,
' AppendError or AppendWarning, while others rethrow to their caller.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Erweiterungen
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration.Lager
Imports belnetor.Sage100.Integration.Telrirel

Partial Public Class MdeBuildAbf
  Inherits MdeBuildBase

  ''' <summary>
  ''' Returns False when the position must not be inserted. Only article positions are checked, and
  ''' every other position type passes. For each reference, a missing quantity or base quantity is
  ''' derived from the other, and the pallet licence is checked. If an exception is logged, the
  ''' function ends without a Return and so yields the Boolean default False.
  ''' </summary>
  Private Function prepareMdePosForInsert(ByVal mdePos As MdeBelegPosition) As Boolean

    ' Despite its name, True here means the position is blocked; the function returns its
    ' negation.
    Dim positionActive As Boolean = False
    Try

      Dim hasPaletten As Boolean = False

      Dim msg As String

      'Artikelpositionen

      If (mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then

        ' Both unit conversions below depend on the conversion data being initialised first.
        If Not mdePos.MengenumrechnungInited Then mdePos.InitMengenumrechnungen()

        'Zeiger auf basismenge setzen
        For Each zeiger As MdePositionReferenz In mdePos.MdePosReferenzen

          If positionActive Then
            Exit For
          End If

          ' A value is filled only when exactly one side is zero. If both are zero or both are
          ' set, the reference is left unchanged.
          If zeiger.Menge = 0 And zeiger.MengeBasis <> 0 Then
            zeiger.Menge = mdePos.ConvertBasisMenge(zeiger.MengeBasis, CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart))
          ElseIf (zeiger.MengeBasis = 0 And zeiger.Menge <> 0) Then
            zeiger.MengeBasis = mdePos.ConvertToBasisMenge(zeiger.Menge, CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart))
          End If

          'Lizenzcheck Palettenverwaltung
          If Not hasPaletten Then
            ' The licence is checked at most once per position. hasPaletten becomes True at the
            ' first reference with pallets, whether or not the licence check passes.
            If Me.MitPaletten And zeiger.MdePosRefPaletten.Count > 0 Then
              If Not MdeBasicFunctions.HatPalettenLizenz(Me.Man, False) Then
                msg = StringHelper.ReplaceString(My.Resources.errCheckLicenseFailed, My.Resources.abaPalettenverwaltung)
                ' Error 5201 is recorded and the loop stops, so the position is rejected.
                Errors.AppendError(5201, msg)
                positionActive = True
              End If
              hasPaletten = True
            End If
          End If

          If positionActive Then
            Exit For
          End If

        Next

      End If

      Return Not positionActive

    Catch ex As Exception
      ' After logging, the function returns False.
      LogError(ex, Errors)
    End Try

  End Function

  ''' <summary>
  ''' Makes the sum of the payment condition amounts equal the document's gross amount. A positive
  ''' difference is added entirely to the last entry. A negative difference is taken from the
  ''' entries from last to first, and no entry goes below zero. Example: entries 30 and 50 with
  ''' gross 10 give a difference of -70. The last entry drops to 0, leaving -20, and the first
  ''' becomes 10.
  ''' </summary>
  Private Sub RecalcZahlungskonditionen(ByVal beleg As Beleg)

    Try
      Dim zkd As BelegZkd
      Dim i As Integer

      Dim summeZkdBetraege As Decimal = 0D
      Dim differenzZkd As Decimal = 0D
      Dim akt_differenzZkd As Decimal = 0D

      ' A missing collection is replaced by an empty one so the summing loop simply runs zero
      ' times.
      If beleg.ZKDs Is Nothing Then beleg.ZKDs = New BelegZkdCollection

      For i = 0 To beleg.ZKDs.Count - 1
        zkd = beleg.ZKDs(i)
        summeZkdBetraege += zkd.Betrag
      Next

      differenzZkd = beleg.Bruttobetrag - summeZkdBetraege

      ' When there are no entries, the difference cannot be assigned anywhere and the amounts stay
      ' as they are.
      If differenzZkd <> 0D Then
        If beleg.ZKDs.Count > 0 Then
          For i = beleg.ZKDs.Count - 1 To 0 Step -1
            If differenzZkd = 0D Then Exit For
            zkd = beleg.ZKDs(i)
            If differenzZkd > 0D Then
              zkd.Betrag = zkd.Betrag + differenzZkd
              differenzZkd = 0D
            ElseIf zkd.Betrag + differenzZkd >= 0D Then
              zkd.Betrag = zkd.Betrag + differenzZkd
              differenzZkd = 0D
            Else
              ' This entry cannot absorb the whole shortfall, so it is set to zero. The loop
              ' carries the rest to the next earlier entry. Any remainder left after the first
              ' entry is not applied.
              akt_differenzZkd = -(zkd.Betrag)
              zkd.Betrag = zkd.Betrag + akt_differenzZkd
              differenzZkd = differenzZkd - akt_differenzZkd
            End If
            zkd = Nothing
          Next
        Else
          If beleg.ZKDs.Count > 0 Then
            zkd = beleg.ZKDs(0)
            zkd.Betrag = zkd.Betrag + differenzZkd
          End If
          zkd = Nothing
        End If

      End If
    Catch ex As Exception
      LogError(ex, Errors)
    End Try
  End Sub

#Region "Gleichgewichtsstatistik"
  ''' <summary>
  ''' Applies only to invoice-side documents (Rechnung). If the document type counts the invoiced
  ''' balance statistic and this document has any absolute discount, the discount is checked against
  ''' the process. When another document in the same process already carries an absolute discount,
  ''' warning 4066 is issued and every absolute discount flag here is cleared with its value set to
  ''' 0.
  ''' </summary>
  Private Sub CheckAbsolutrabatt(ByVal beleg As Beleg)

    'check für belegart einaufstellen
    If Not beleg.Erfassungsart = Erfassungsart.Rechnung Then
      Exit Sub
    End If

    'check Gleichgewichtsstatistik
    If beleg.Belegart.GleichgewichtsStatistikBerechnet And (beleg.HatAbsolutrabatt1 Or beleg.HatAbsolutrabatt2 Or beleg.HatAbsolutrabatt3) = True Then
      'check ob schon eine absolutrabatt exist
      If absolutrabattExists(beleg.Erfassungsart, beleg.VorgangsHandleNew, beleg.Belegart.GleichgewichtsStatistikBerechnetWirkung) Then
        Errors.AppendWarning(4066, My.Resources.WarningAbsolutrabatt)
        If beleg.HatAbsolutrabatt1 Then
          beleg.HatAbsolutrabatt1 = False
          beleg.Rabatt1 = 0
        End If
        If beleg.HatAbsolutrabatt2 Then
          beleg.HatAbsolutrabatt2 = False
          beleg.Rabatt2 = 0
        End If
        If beleg.HatAbsolutrabatt3 Then
          beleg.HatAbsolutrabatt3 = False
          beleg.Rabatt3 = 0
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns True when a document in the given process has a document type in the balance-statistic
  ''' list and at least one absolute discount flag stored as -1. Table names come from BelegeTable
  ''' for the given Erfassungsart, and the client restricts rows to the current Mandant.
  ''' </summary>
  Private Function absolutrabattExists(ByVal lErfassungsart As Erfassungsart, ByVal vorID As Integer, ByVal ggbErechnetWirkung As Short) As Boolean

    Dim rstAbs As IGenericRecordset
    Dim cmd As String
    Dim belartenGGSatische As String

    Dim belarten As New Belegarten
    Dim belegTable = BelegeTable.Belege(lErfassungsart, False)
    Dim belegartTable = BelegeTable.Belegarten(lErfassungsart)
    Dim vorgangTable = BelegeTable.BelegeVorgaenge(lErfassungsart)

    belartenGGSatische = belarten.RechnungsbelegeGleichgewichtsstatistik(Me.Man, lErfassungsart, CType(ggbErechnetWirkung, GleichgewichtsstatistikWirkung), True)

    ' With no matching document types, the IN list would be empty, so the query is skipped and
    ' False is returned.
    If String.IsNullOrEmpty(belartenGGSatische) Then
      absolutrabattExists = False
      Exit Function
    End If

    cmd = "SELECT " & belegTable & ".BelID FROM " & belegTable
    cmd &= " INNER JOIN " & belegartTable & " ON (" & belegartTable & ".Kennzeichen = " & belegTable
    cmd &= ".Belegkennzeichen)"
    cmd &= " INNER JOIN " & vorgangTable & " ON (" & belegTable & ".BelID = " & vorgangTable & ".BelID AND " & belegTable
    cmd &= ".Mandant = " & vorgangTable & ".Mandant)"
    cmd &= " WHERE " & belegTable & ".Mandant=" & CInt(Me.Man.Id)
    cmd &= " AND " & vorgangTable & ".VorID = " & vorID
    cmd &= " AND " & belegartTable & ".Gleichgewichtsstatistik IN (" & belartenGGSatische & ") "
    cmd &= " AND (" & belegTable & ".RabattAbsolut1 = -1 OR " & belegTable & ".RabattAbsolut2 = -1 OR " & belegTable & ".RabattAbsolut3 = -1) "

    rstAbs = DirectCast(Me.Man.MainDevice, GenericDevice).GenericConnection.OpenRecordset(cmd)
    ' Any returned row is enough; the BelIDs themselves are not used.
    absolutrabattExists = Not rstAbs.EOF

    rstAbs.Close()
    rstAbs.Dispose()

  End Function
#End Region

  '' check die positionsnummer bei kopieren od. wandeln,
  '' wenn pos. ohne positionsnummer neu in Beleg kommt,
  '' soll die positionsnummer mit standard lückensystem versehen werden
  Private Sub refreshPosNumber(ByVal beleg As Beleg)
    ' Only article positions whose number is exactly "0" get a new number. Each new number comes
    ' from the current document's positions, so numbers assigned earlier in this loop count for
    ' the next one. Example: "10", "0", "0" become "10", "11", "12".
    For Each ABFPos As BelegPosition In beleg.Positionen


      'Position ist Artikelposition
      If ABFPos.Positionstyp = Positionstyp.Artikel Then

        'Check Positionnumber
        If ABFPos.Positionsnummer = "0" Then
          ABFPos.Positionsnummer = Me.GetNextPosNumber(ABFPos, False)
        End If

      End If

    Next
  End Sub

  ''' <summary>
  ''' Handles positions whose article release mode is one of the two "not released, insert into
  ''' target document with quantity" modes and whose base quantity is still zero. For each, the
  ''' remaining quantity of its process position is read and applied, and prices are refreshed. The
  ''' whole document is recalculated at the end.
  ''' </summary>
  Private Sub addPositionenOhneFreigabe(ByVal beleg As Beleg)
    Dim belegartHelper As New MdeBelegArtHelper

    Dim tabVorgangPositionen As String = "KHKVKVorgaengePositionen"
    If beleg.Erfassungsart = Erfassungsart.Bestellung Then
      tabVorgangPositionen = "KHKEKVorgaengePositionen"
    End If

    For Each pos As BelegPosition In beleg.Positionen

      ' The release mode depends on the article, its variant and the MDE document type of the
      ' current MdeBeleg.
      Dim freigabeModus As MdeEnum.MdeFreigabeModusArtikel = belegartHelper.FreigabeModusArtikel(pos.ArtikelItem(Me.Man), pos.AuspraegungsHandle, MdeBelegarten.MdeBelegArt(Me.Man, Me.MdeBeleg.MdeBelegKennzeichen))

      If freigabeModus <> MdeEnum.MdeFreigabeModusArtikel.NichtFreigebenInZielbelegEinfuegenMengeByVorPos _
         AndAlso freigabeModus <> MdeEnum.MdeFreigabeModusArtikel.NichtFreigebenInZielbelegEinfuegenMengeByReferenzPos Then
        Continue For
      End If

      If pos.MengeBasis <> 0 Then Continue For

      Dim sbSQL As New System.Text.StringBuilder
      ' Remaining quantity is ordered minus delivered plus returned, with NULLs counted as 0.
      ' Example: ordered 10, delivered 7, returned 2 gives 5.
      sbSQL.Append("SELECT ISNULL(GGBestellt, 0) - ISNULL(GGGeliefert, 0) + ISNULL(GGRetour, 0) AS Restmenge")
      sbSQL.AppendFormat(" FROM {0} WITH (ReadUnCommitted)", tabVorgangPositionen)
      sbSQL.Append(" WHERE Mandant = @Mandant")
      sbSQL.Append("  AND VorPosID = @VorPosID")
      Dim cmdSql As IGenericCommand = DirectCast(Me.Man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sbSQL.ToString, True)
      cmdSql.AppendInParameter("Mandant", GetType(Short), CType(Me.Man.Id, Short))
      cmdSql.AppendInParameter("VorPosID", GetType(Integer), pos.VorgangspositionsHandle)
      Try
        Using rdr As IGenericReader = cmdSql.ExecuteReader
          ' If no row matches, MengeBasis stays 0. If several rows match, the last one read wins.
          While rdr.Read
            pos.MengeBasis = rdr.GetDecimal("Restmenge")
          End While
        End Using
      Catch ex As Exception
        Throw
      End Try

      'Neue Preise holen und Menge neu setzen
      pos.RefreshMenge(True, 0)
      pos.Calculate()
    Next
    beleg.Calculate(False)
  End Sub

  ''' <summary>
  ''' Removes article positions with base quantity 0. The property read for the document's
  ''' Erfassungsart decides the mode. When it is set, every such position is removed. Otherwise
  ''' removal needs a document type that counts delivered or returned quantities, and then only
  ''' positions whose process position is already fully delivered or marked fulfilled are removed.
  ''' Errors are logged and end the method.
  ''' </summary>
  Private Sub mRemoveEmptyPos(ByVal oBeleg As Beleg)

    Dim bDelPos As Boolean
    Dim abflieferung As Boolean

    Try

      'Wenn Lieferung
      '  Check Setting in Verkaufsparameter (Nullpositionen in Lieferung übernehmen - disallow)
      'Wenn Retoure (Lieferretoure, Rechnungsretoure)
      '  Check Setting in Einkausparameter (Nullpositionen in Wareneingang übernehmen - disallow)

      If oBeleg.Erfassungsart = Erfassungsart.Bestellung Then
        If (ConversionHelper.ToBoolean(Me.Man.PropertyManager.GetValue(250200453))) Then
          abflieferung = True
        End If
      ElseIf oBeleg.Erfassungsart = Erfassungsart.Rechnung Then
        If (ConversionHelper.ToBoolean(Me.Man.PropertyManager.GetValue(250200454))) Then
          abflieferung = True
        End If
      End If

      If Not abflieferung Then
        Dim oBelegArten As New Belegarten
        Dim oBelegArt As Belegart
        oBelegArt = oBelegArten.Belegart(Me.Man, oBeleg.Erfassungsart, oBeleg.Kennzeichen)
        ' Without delivered or returned statistics, the method leaves without removing anything.
        If Not (oBelegArt.GleichgewichtsStatistikGeliefert Or oBelegArt.GleichgewichtsStatistikRetour) Then
          bDelPos = True
        End If
        oBelegArt = Nothing
        oBelegArten = Nothing
        If bDelPos Then
          Exit Sub
        End If
      End If

      Dim oBeschaffung As BelegPosition
      Dim nBuchen As Boolean
      Dim sbGG As String
      Dim tabVorgangPositionen As String

      ' Iterates backwards so RemoveAt does not shift positions that have not been visited yet.
      For i As Integer = oBeleg.Positionen.Count - 1 To 0 Step -1
        oBeschaffung = oBeleg.Positionen.ItemByIndex(i)
        If oBeschaffung.Positionstyp = Positionstyp.Artikel Then
          If oBeschaffung.MengeBasis = 0 Then

            If Not abflieferung Then
              'nur Positionen ohne Menge prüfen
              sbGG = "(Mandant = " & CInt(Me.Man.Id) & ")"
              sbGG &= " AND (VorPosID = " & oBeschaffung.VorgangspositionsHandle & ")"
              ' A position qualifies when net delivered (delivered minus returned) has reached the
              ' ordered quantity or GGErfuellt holds -1.
              sbGG &= " AND (((GGGeliefert - GGRetour) >= GGBestellt) OR (GGErfuellt = -1))"

              If oBeleg.Erfassungsart = Erfassungsart.Bestellung Then
                tabVorgangPositionen = "KHKEKVorgaengePositionen"
              Else
                tabVorgangPositionen = "KHKVKVorgaengePositionen"
              End If

              nBuchen = DirectCast(Me.Man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("VorPosID", tabVorgangPositionen, sbGG)

              If nBuchen Then
                oBeleg.Positionen.RemoveAt(i)
              End If

            Else
              'alle Positionen abhandeln, auch die Nullmengenpositionen
              oBeleg.Positionen.RemoveAt(i)
            End If

          End If

        End If
        oBeschaffung = Nothing
      Next i

    Catch ex As Exception
      LogError(ex, Errors)
      Exit Sub
    End Try

  End Sub

  ''Vorgangsposition setzen
  Private Sub setVorgangsposition(ByVal pos As BelegPosition, ByVal mdePosRef As MdePositionReferenz)
    Dim cmd As Text.StringBuilder
    Dim rst As IGenericRecordset = Nothing

    Try

      ' Runs only when the position has no process-position link and the MDE document has no
      ' reference document. It then looks for an open process position in the same process, with
      ' the same article and variant, in another document. If one is found, the position is linked
      ' to it.
      If pos.VorgangspositionsHandle = 0 And (mdePosRef.Parent.Parent.ReferenzBelId = 0) Then

        cmd = New Text.StringBuilder
        ' The $&$ placeholder in every table name is replaced below with EK for Bestellung or VK
        ' for Rechnung.
        cmd.Append("SELECT DISTINCT TOP 1 ELBELOR$&$VorgaengePositionen.VorPosID")
        cmd.Append(" FROM ELBELOR$&$Belege WITH (ReadUnCommitted)")
        cmd.Append("  INNER JOIN ELBELOR$&$Belegarten WITH (ReadUnCommitted)")
        cmd.Append("   ON ELBELOR$&$Belege.Belegkennzeichen = ELBELOR$&$Belegarten.Kennzeichen")
        cmd.Append("  INNER JOIN ELBELOR$&$BelegePositionen WITH (ReadUnCommitted)")
        cmd.Append("   ON ELBELOR$&$Belege.BelID = ELBELOR$&$BelegePositionen.BelID")
        cmd.Append("   AND ELBELOR$&$Belege.Mandant = ELBELOR$&$BelegePositionen.Mandant")
        cmd.Append("  INNER JOIN ELBELOR$&$VorgaengePositionen WITH (ReadUnCommitted)")
        cmd.Append("   ON ELBELOR$&$BelegePositionen.VorPosID = ELBELOR$&$VorgaengePositionen.VorPosID")
        cmd.Append("   AND ELBELOR$&$BelegePositionen.Mandant = ELBELOR$&$VorgaengePositionen.Mandant")
        cmd.Append(" WHERE (ELBELOR$&$Belege.SaveStatus <> 1)")
        cmd.AppendFormat("  AND ELBELOR$&$Belege.Mandant = {0}", Me.Man.Id.ToString)
        ' Positions of the document being built are excluded so the position cannot link to
        ' itself.
        cmd.AppendFormat("  AND ELBELOR$&$BelegePositionen.BelID <> {0}", pos.Parent.Handle.ToString)
        cmd.AppendFormat("  AND ELBELOR$&$BelegePositionen.Artikelnummer = {0}", SqlStrings.ToSqlString(pos.Artikelnummer))
        cmd.AppendFormat("  AND ELBELOR$&$BelegePositionen.AuspraegungID = {0}", pos.AuspraegungsHandle.ToString)
        cmd.AppendFormat("  AND ELBELOR$&$VorgaengePositionen.VorID = {0}", pos.Parent.VorgangsHandle)
        cmd.Append("  AND ELBELOR$&$Belegarten.Gleichgewichtsstatistik <> 0")
        cmd.Append("  AND ELBELOR$&$VorgaengePositionen.GGErfuellt = 0")
        ' A still-open position means the ordered quantity exceeds what this document type counts:
        ' delivered or invoiced.
        If pos.Parent.Belegart.GleichgewichtsStatistikGeliefert Then
          cmd.Append("  AND ELBELOR$&$VorgaengePositionen.GGBestellt > ELBELOR$&$VorgaengePositionen.GGGeliefert")
        ElseIf pos.Parent.Belegart.GleichgewichtsStatistikBerechnet Then
          cmd.Append("  AND ELBELOR$&$VorgaengePositionen.GGBestellt > ELBELOR$&$VorgaengePositionen.GGBerechnet")
        End If

        If pos.Parent.Erfassungsart = Erfassungsart.Bestellung Then
          cmd.Replace("$&$", "EK")
        ElseIf pos.Parent.Erfassungsart = Erfassungsart.Rechnung Then
          cmd.Replace("$&$", "VK")
        End If

        ' Errors from the lookup are swallowed and leave the position unlinked; the recordset is
        ' released in every case.
        Try
          rst = DirectCast(Me.Man.MainDevice, GenericDevice).GenericConnection.OpenRecordset(cmd.ToString)
          If (Not rst.EOF And Not rst.BOF) Then
            pos.SetVorgangspositionsReferenz(rst.GetInt32("VorPosID"))
          End If
        Catch ex As Exception
        Finally
          ToolsErrors.DisposeRecordset(rst)
        End Try

      End If

    Catch ex As Exception
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Keeps process-position reference quantities within the position quantity. With a single link,
  ''' the position's quantity and base quantity are copied over. References are then grouped by the
  ''' first zero level among ReferenzEbene2 to 5. In each group, the running total is capped at
  ''' pos.Menge. Example: pos.Menge 10 with first-level references 6 and 7 keeps 6 and cuts the
  ''' second to 4.
  ''' </summary>
  Private Sub updateVorgangsReferenzen(ByVal pos As BelegPosition)

    Try
      Dim VorgangspositionsReferenz As BelegVorgangspositionsReferenz
      Dim menge As Decimal
      Dim mengeP21 As Decimal
      Dim mengeP22 As Decimal
      Dim mengeP23 As Decimal
      Dim mengeZukaeuf As Decimal

      If pos.VorgangspositionsReferenzen.Count > 0 Then

        'Menge setzen
        If Not pos.HatMehrereVorgangspositionsReferenzen Then
          For Each VorgangspositionsReferenz In pos.VorgangspositionsReferenzen
            VorgangspositionsReferenz.Menge = pos.Menge
            VorgangspositionsReferenz.MengeBasis = pos.MengeBasis
          Next
        End If

        'Mengen in Handelspositionen und zugekaufte Positionen prüfen und Menge aufteilen
        menge = 0
        mengeP21 = 0
        mengeP22 = 0
        mengeP23 = 0
        mengeZukaeuf = 0

        For Each VorgangspositionsReferenz In pos.VorgangspositionsReferenzen

          If VorgangspositionsReferenz.ReferenzEbene2 = 0 Then
            If (menge + VorgangspositionsReferenz.Menge) > pos.Menge Then
              ' Only Menge is reduced here; MengeBasis of the reference is not recalculated.
              VorgangspositionsReferenz.Menge = pos.Menge - menge
            End If
            menge += VorgangspositionsReferenz.Menge

          ElseIf VorgangspositionsReferenz.ReferenzEbene3 = 0 Then
            If (mengeP21 + VorgangspositionsReferenz.Menge) > pos.Menge Then
              VorgangspositionsReferenz.Menge = pos.Menge - mengeP21
            End If
            mengeP21 += VorgangspositionsReferenz.Menge

          ElseIf VorgangspositionsReferenz.ReferenzEbene4 = 0 Then
            If (mengeP22 + VorgangspositionsReferenz.Menge) > pos.Menge Then
              VorgangspositionsReferenz.Menge = pos.Menge - mengeP22
            End If
            mengeP22 += VorgangspositionsReferenz.Menge

          ElseIf VorgangspositionsReferenz.ReferenzEbene5 = 0 Then
            If (mengeP23 + VorgangspositionsReferenz.Menge) > pos.Menge Then
              VorgangspositionsReferenz.Menge = pos.Menge - mengeP23
            End If
            mengeP23 += VorgangspositionsReferenz.Menge

          ElseIf VorgangspositionsReferenz.ReferenzEbene5 <> 0 Then
            If (mengeZukaeuf + VorgangspositionsReferenz.Menge) > pos.Menge Then
              VorgangspositionsReferenz.Menge = pos.Menge - mengeZukaeuf
            End If
            mengeZukaeuf += VorgangspositionsReferenz.Menge
          End If

        Next

      End If

    Catch ex As Exception
      Throw
    End Try
  End Sub

  ''Einzelpreis setzen
  Private Sub updateEinzelpreis(ByVal pos As BelegPosition, _
  ByVal mdePosRef As MdePositionReferenz)
    Try

      Dim bPreisRefresh As Boolean
      bPreisRefresh = False

      ' A manually entered unit price is never replaced.
      If Not pos.IstEinzelpreisManuell Then
        ' Without a referenced source position, the price is always fetched again. With one, the
        ' refresh depends on the property for the document's Erfassungsart.
        If mdePosRef.ReferenzBelPosId = 0 Then
          bPreisRefresh = True
        Else
          If pos.Parent.Belegart.Erfassungsart = Erfassungsart.Bestellung Then
            If (Me.Man.PropertyManager.PropertiesAllUsers.GetBoolean(250200450, False)) Then
              bPreisRefresh = True
            End If
          ElseIf pos.Parent.Belegart.Erfassungsart = Erfassungsart.Rechnung Then
            If (Me.Man.PropertyManager.PropertiesAllUsers.GetBoolean(250200451, False)) Then
              bPreisRefresh = True
            End If
          End If
        End If
      End If

      If bPreisRefresh And Not pos.IstEinzelpreisManuell Then
        'Preis kann nochmal geholt werden
        pos.RefreshArtikelpreis()

      End If

    Catch ex As Exception
      Throw
    End Try

  End Sub

  ''Liefertermin setzen
  Private Sub setLiefertermin(ByVal pos As BelegPosition)
    Try


      ' Positions that are Nothing are ignored.
      If pos Is Nothing Then Exit Sub

      Dim bEinkaufPreisUebernehmen As Short
      Dim bVerkaufPreisUebernehmen As Short
      Dim bSetLieferdatum As Boolean

      bSetLieferdatum = False
      ' The delivery date is set only when the property for the Erfassungsart equals 1 and the
      ' document type affects stock or delivered quantities. Returned quantities count only on the
      ' purchase side.
      If pos.Parent.Belegart.Erfassungsart = Erfassungsart.Bestellung Then
        bEinkaufPreisUebernehmen = ConversionHelper.ToInt16(Me.Man.PropertyManager.GetValue(250200427))
        If bEinkaufPreisUebernehmen = 1 And _
        (pos.Parent.Belegart.GleichgewichtsStatistikGeliefert Or _
        pos.Parent.Belegart.GleichgewichtsStatistikRetour Or _
        pos.Parent.Belegart.Lagerbuchung) Then

          bSetLieferdatum = True
        End If
      ElseIf pos.Parent.Belegart.Erfassungsart = Erfassungsart.Rechnung Then
        bVerkaufPreisUebernehmen = ConversionHelper.ToInt16(Me.Man.PropertyManager.GetValue(250200428))
        If bVerkaufPreisUebernehmen = 1 And _
        (pos.Parent.Belegart.GleichgewichtsStatistikGeliefert Or _
        pos.Parent.Belegart.Lagerbuchung) Then
          bSetLieferdatum = True
        End If
      End If

      If bSetLieferdatum Then
        ' The round trip through the short date string drops the time of day from the MDE document
        ' date.
        pos.Liefertermin = ConversionHelper.ToDateTime(Me.MdeBeleg.Belegdatum.ToShortDateString)
        ' The delivery week is the DIN 1355 calendar week of the new delivery date.
        pos.Lieferwoche = CalendarWeekDIN1355.FromDate(pos.Liefertermin).ToInt32
      End If

    Catch ex As Exception
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Returns the largest integer part of existing position numbers plus one. The numbers come from
  ''' the reference document's stored positions when requested and available, and from the current
  ''' document otherwise. Example: "12.3" and "7" give "13". If nothing above 0 is found, the
  ''' document's own numbering for article positions is used. On error, the recordset is released,
  ''' the error logged, and an empty string returned.
  ''' </summary>
  Private Function GetNextPosNumber(ByVal oPos As BelegPosition, ByVal useReferenzbeleg As Boolean) As String

    Const msSqlPosNummer As String = "Position"

    Dim rst As IGenericRecordset = Nothing
    Dim MaxPosNummer As Integer
    Dim PositionsNummern As String
    Dim pos As String

    Try

      PositionsNummern = ""
      MaxPosNummer = 0

      If (oPos.Parent.HandleReferenzbeleg > 0) And useReferenzbeleg Then

        Dim where As String = String.Format("Mandant = {0} AND BelID = {1}", Man.Id, oPos.Parent.HandleReferenzbeleg)
        Dim cmd As String
        If oPos.Parent.Erfassungsart = Erfassungsart.Bestellung Then
          cmd = String.Format("SELECT Position FROM KHKEKBelegePositionen WHERE {0}", where)
        Else
          cmd = String.Format("SELECT Position FROM KHKVKBelegePositionen WHERE {0}", where)
        End If

        rst = DirectCast(Man.MainDevice, GenericDevice).GenericConnection.OpenRecordset(cmd)
        While Not rst.BOF And Not rst.EOF
          Dim position_length As Integer = 0
          Dim position_number As Integer = 0
          pos = ConversionHelper.ToString(rst(msSqlPosNummer))
          If Not String.IsNullOrEmpty(pos) Then
            ' Only the part before the first dot counts. Empty numbers count as 0, and negative
            ' ones are clamped to 0.
            position_length = pos.IndexOf(".")
            If position_length > -1 Then
              pos = pos.Substring(0, position_length)
            End If
            ' Text that is not numeric makes CInt throw, which ends in the error path and returns
            ' an empty string.
            position_number = CInt(pos)
            If position_number < 0 Then
              position_number = 0
            End If
          End If
          If position_number > MaxPosNummer Then
            MaxPosNummer = position_number
          End If
          rst.MoveNext()
        End While
        rst.Close()
        rst.Dispose()

      Else
        For Each o As BelegPosition In oPos.Parent.Positionen
          Dim position_length As Integer = 0
          Dim position_number As Integer = 0
          pos = ConversionHelper.ToString(o.Positionsnummer)
          If Not String.IsNullOrEmpty(pos) Then
            position_length = pos.IndexOf(".")
            If position_length > -1 Then
              pos = pos.Substring(0, position_length)
            End If
            position_number = CInt(pos)
            If position_number < 0 Then
              position_number = 0
            End If
          End If
          If position_number > MaxPosNummer Then
            MaxPosNummer = position_number
          End If
        Next
      End If

      ' A maximum of 0 leaves the result empty, which triggers the fallback below.
      If (MaxPosNummer > 0) Then
        PositionsNummern = CStr(MaxPosNummer + 1)
      End If

      If String.IsNullOrEmpty(PositionsNummern) Then
        PositionsNummern = oPos.Parent.GetNextPositionnumber(Positionstyp.Artikel, oPos.Reihenfolge)

      End If
      Return PositionsNummern

    Catch ex As Exception
      ToolsErrors.DisposeRecordset(rst)
      LogError(ex, Errors)
      Return String.Empty
    End Try
  End Function
End Class
