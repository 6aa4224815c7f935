' Undoes and recreates pallet reservations for production orders when an MDE document whose
' ReferenzTyp is "FA" is processed. ReservierePalettenForProdAuftrag walks the document's pallet
' references and fills two dictionaries: pallet positions whose current reservation must be
' undone, and positions to reserve for a target order. All undos run before any new reservation.
' Each undo first runs CheckReservierungen, which may warn or throw, then UndoReservierungen,
' which deletes or shrinks stored reservations. Through the UndoReservierungSollbelegMengen
' overloads, UndoReservierungen also resets processed quantities on referencing Sollbeleg
' positions and restores those documents from history.
#Region "Imports"

Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE.DataAccess
Imports belnetor.Sage100.Integration.Reservierung
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports System.Text

#End Region

Namespace BusinessLogic

  ''' <summary>
  ''' Stateless helper: every member is Shared and all working data lives in locals or parameters,
  ''' so concurrent calls share no state inside this class.
  ''' </summary>
  Public Class ReservierungHelper

    ''' <summary>
    ''' Work record for one pallet position. Because it is a Structure, reading it from a Dictionary
    ''' yields a copy, so every change must be written back under the same key, which is why the Add
    ''' methods remove and re-add entries.
    ''' </summary>
    Private Structure MdePalettenReservierung

      Public PalPos As IPalettePosition
      Public MdePosRefPal As MdePositionRefPal

      ''' <summary>
      ''' Target order BelId used for the new reservation; stays 0 for records created only for
      ''' undo.
      ''' </summary>
      Public ZielFaBelId As Integer
      ''' <summary>
      ''' Set by AddPalettenReservierungUndo only; tells the processing loop to check and undo the
      ''' existing reservation.
      ''' </summary>
      Public IstReserviert As Boolean
      ''' <summary>
      ''' Set by AddPalettenReservierung only; tells the processing loop to create a reservation for
      ''' ZielFaBelId.
      ''' </summary>
      Public IstZuReservieren As Boolean
      ''' <summary>
      ''' Base-unit quantity to release, accumulated over every distinct pallet reference that hits
      ''' the same pallet position.
      ''' </summary>
      Public MengeBasisUndo As Decimal
      Public MengeUndo As Decimal

      Public ReservierungModus As MdeEnum.MdeReservierungModes

    End Structure

#Region " Public Methods "

    ''' <summary>
    ''' Entry point; errors collects warnings, while a conflicting reservation in the not-allowed
    ''' mode ends the call with an OfficeLineException. quellPaletten may be Nothing, in which case
    ''' the source-pallet matching in the picking branch is skipped.
    ''' </summary>
    Public Shared Sub ReservierePalettenForProdAuftrag(man As Mandant, mdeBeleg As MdeBeleg,
      quellPaletten As PalettenCollectionBase, zielPaletten As PalettenCollectionBase,
      errors As ApplicationStateInfo)
      If man Is Nothing Then Throw New ArgumentNullException(NameOf(man))
      If mdeBeleg Is Nothing Then Throw New ArgumentNullException(NameOf(mdeBeleg))
      If zielPaletten Is Nothing Then Throw New ArgumentNullException(NameOf(zielPaletten))
      If errors Is Nothing Then Throw New ArgumentNullException(NameOf(errors))

      ' The reservation mode comes from the document type (MdeBelegKennzeichen) for this Mandant,
      ' not from the document itself.
      Dim reservierungModus = CType(MdeBelegarten.MdeBelegartReservierung(man, mdeBeleg.MdeBelegKennzeichen), MdeEnum.MdeReservierungModes)
      If reservierungModus = MdeEnum.MdeReservierungModes.MdeOhneReservierung Then Return
      ' Only the four "erneute Reservierung" modes create new reservations; the delete modes reach
      ' this point too but only undo existing reservations.
      Dim reserviereDirekt As Boolean = (
      (reservierungModus = MdeEnum.MdeReservierungModes.MdeErneuteReservierungZulaessig) OrElse
      (reservierungModus = MdeEnum.MdeReservierungModes.ModeErneuteReservierungMitSollbelegMenge) OrElse
      (reservierungModus = MdeEnum.MdeReservierungModes.ModeErneuteReservierungTeilmengeMitSollbelegMenge) OrElse
      (reservierungModus = MdeEnum.MdeReservierungModes.MdeErneuteReservierungNichtZulaessig))

      ' Both alternatives require ReferenzTyp "FA" and differ only in whether a Sollbeleg is
      ' attached, so the method continues for any "FA" document with or without Sollbeleg and
      ' returns for all others.
      If Not (((Not mdeBeleg.MdeSollbeleg Is Nothing) AndAlso (mdeBeleg.ReferenzTyp = "FA")) OrElse
        ((mdeBeleg.MdeSollbeleg Is Nothing) AndAlso (mdeBeleg.ReferenzTyp = "FA"))) Then Return
      ' Keyed "<pallet position>::0", so each pallet position appears at most once in the undo
      ' list.
      Dim palettenReservierungenUndo As New Dictionary(Of String, MdePalettenReservierung)
      ' Keyed "<pallet position>::<target BelId>", so the same pallet position may be reserved
      ' once per distinct target order.
      Dim palettenReservierungenZuReservieren As New Dictionary(Of String, MdePalettenReservierung)
      ' Picking document types also look at source and target pallets; other types use only the
      ' pallet position stored on the reference.
      Dim istKommissionierung As Boolean = ConversionHelper.ToBoolean(
      MdeBelegarten.MdeBelegArt(man, mdeBeleg.MdeBelegKennzeichen).IstKommissionierung)

      Try
        ' Reservierungen rückabwickeln und Liste erstellen
        Dim positionen = mdeBeleg.MdePositionen
        If istKommissionierung Then
          For Each mdePos As MdeBelegPosition In positionen
            ' Only article positions carry pallet references relevant here; any other position
            ' type is skipped.
            If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
              If Not String.Equals(mdePosRef.ReferenzTyp, "FA") Then Continue For
              For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                Dim palReserviert As Boolean = False
                Dim zielReserviert As Boolean = False
                ' References without a pallet have no pallet position to reserve, so they are
                ' ignored in both branches.
                If mdePosRefPal.Palette Is Nothing Then Continue For
                If Not quellPaletten Is Nothing Then
                  For Each palSource As IPalette In quellPaletten
                    ' Source pallets are matched by their ToString text, then narrowed to
                    ' positions with the same article number and AuspraegungID as the reference's
                    ' parent position.
                    If palSource.ToString <> mdePosRefPal.Palette.ToString Then Continue For
                    For Each palPosSource As IPalettePosition In palSource.Positionen
                      If palPosSource.Artikelnummer <> mdePosRef.Parent.Artikelnummer Or palPosSource.AuspraegungID <> mdePosRef.Parent.AuspraegungID Then Continue For

                      ' GetReservierungFA returns the BelId of the order currently holding the
                      ' position, so a value above 0 means it is reserved and must be released
                      ' first.
                      If DataAccess.ReservierungData.GetReservierungFA(man, palPosSource) > 0 Then
                        AddPalettenReservierungUndo(palettenReservierungenUndo, mdePosRefPal, palPosSource, mdePosRef.Menge, mdePosRef.MengeBasis)
                      End If
                      ' Set for every matching source position, reserved or not; source positions
                      ' are only ever undone here, never reserved again.
                      palReserviert = True
                    Next
                  Next
                End If
                ' The target pallet position is the one that receives the new reservation in the
                ' picking case.
                Dim palPosZiel As IPalettePosition = MdeBasicFunctions.GetSourcePalettePosFromZielpaletten(mdePosRefPal, zielPaletten)
                If Not palPosZiel Is Nothing Then
                  If DataAccess.ReservierungData.GetReservierungFA(man, palPosZiel) > 0 Then
                    AddPalettenReservierungUndo(palettenReservierungenUndo, mdePosRefPal, palPosZiel, mdePosRef.Menge, mdePosRef.MengeBasis)
                  End If
                  If reserviereDirekt Then
                    ' The reference's own BelId wins; the document's ReferenzBelId is the
                    ' fallback, and when both are 0 or less nothing is reserved, which also keeps
                    ' AddPalettenReservierung from being called with 0.
                    Dim zielFaBelId As Integer = mdePosRef.ReferenzBelId
                    If zielFaBelId <= 0 Then zielFaBelId = mdeBeleg.ReferenzBelId
                    If zielFaBelId > 0 Then
                      AddPalettenReservierung(palettenReservierungenZuReservieren, mdePosRefPal, palPosZiel, zielFaBelId)
                    End If
                  End If
                  zielReserviert = True
                End If
                ' Fallback when the pallet matched neither a source nor a target pallet: the
                ' reference's own pallet position is undone and reserved, as in the non-picking
                ' branch below.
                If Not palReserviert And Not zielReserviert Then
                  Dim palPos As IPalettePosition = mdePosRefPal.PalettePosition
                  If DataAccess.ReservierungData.GetReservierungFA(man, palPos) > 0 Then
                    AddPalettenReservierungUndo(palettenReservierungenUndo, mdePosRefPal, palPos, mdePosRef.Menge, mdePosRef.MengeBasis)
                  End If
                  If reserviereDirekt Then
                    Dim zielFaBelId As Integer = mdePosRef.ReferenzBelId
                    If zielFaBelId <= 0 Then zielFaBelId = mdeBeleg.ReferenzBelId
                    If zielFaBelId > 0 Then
                      AddPalettenReservierung(palettenReservierungenZuReservieren, mdePosRefPal, palPos, zielFaBelId)
                    End If
                  End If
                End If
              Next
            Next
          Next
        Else
          ' Non-picking documents: the pallet position stored on each pallet reference is both the
          ' one released and the one reserved again.
          For Each mdePos As MdeBelegPosition In positionen
            If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
              If Not String.Equals(mdePosRef.ReferenzTyp, "FA") Then Continue For
              For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                If mdePosRefPal.Palette Is Nothing Then Continue For
                Dim palPos As IPalettePosition = mdePosRefPal.PalettePosition
                If DataAccess.ReservierungData.GetReservierungFA(man, palPos) > 0 Then
                  AddPalettenReservierungUndo(palettenReservierungenUndo, mdePosRefPal, palPos, mdePosRef.Menge, mdePosRef.MengeBasis)
                End If
                If reserviereDirekt Then
                  Dim zielFaBelId As Integer = mdePosRef.ReferenzBelId
                  If zielFaBelId <= 0 Then zielFaBelId = mdeBeleg.ReferenzBelId
                  If zielFaBelId > 0 Then
                    AddPalettenReservierung(palettenReservierungenZuReservieren, mdePosRefPal, palPos, zielFaBelId)
                  End If
                End If
              Next
            Next
          Next
        End If

        ' Nothing to do, and no database access, when neither list received an entry.
        If palettenReservierungenUndo.Count > 0 OrElse palettenReservierungenZuReservieren.Count > 0 Then

          Dim palettenReservierungen As Dictionary(Of String, MdePalettenReservierung)
          ' Pass 1 processes the undo list, pass 2 the reservation list, so every existing
          ' reservation is released before any new one is written. That matters when a position
          ' appears in both lists.
          For step1 As Short = 1 To 2

            If step1 = 1 Then
              palettenReservierungen = palettenReservierungenUndo
            Else
              palettenReservierungen = palettenReservierungenZuReservieren
            End If

            ' Zu reservierende Positionen durchlaufen und reservierung erstellen
            For Each palRes As MdePalettenReservierung In palettenReservierungen.Values
              ' Only undo records have IstReserviert set, so this branch runs only in pass 1.
              If palRes.IstReserviert Then
                ' Bereits vorhandene Reservierung löschen
                CheckReservierungen(man, reservierungModus, palRes.PalPos, palRes.MdePosRefPal.Parent.Parent, errors)
                UndoReservierungen(man, mdeBeleg, reservierungModus, palRes.PalPos, palRes.MdePosRefPal.Parent.Parent, palRes.MengeBasisUndo, errors)
              End If
              ' Only reservation records have IstZuReservieren set, so this runs only in pass 2;
              ' reserviereDirekt is rechecked although the list is only filled when it is True.
              If reserviereDirekt AndAlso palRes.IstZuReservieren Then
                DataAccess.ReservierungData.ReservierePalettenForProdAuftrag(man, palRes.PalPos, palRes.ZielFaBelId, palRes.MdePosRefPal.Parent.Parent)
              End If

            Next
          Next

        End If
      Catch ex As Exception
        Throw
      End Try

    End Sub

#End Region

#Region " Private Methods "


    ''' <summary>
    ''' Adds or updates a record for reserving palPos for order faBelId; faBelId must not be 0,
    ''' which callers guarantee by checking it is above 0.
    ''' </summary>
    Private Shared Sub AddPalettenReservierung(palettenReservierungen As Dictionary(Of String, MdePalettenReservierung),
      mdePosRefPal As MdePositionRefPal, palPos As IPalettePosition, faBelId As Integer)

      If faBelId = 0 Then Throw New ArgumentNullException(NameOf(faBelId))

      Dim item As MdePalettenReservierung
      ' Example: a pallet position whose ToString is "P1" and order 4711 give the key "P1::4711";
      ' the same pair seen again from another reference maps to the same record.
      Dim key As String = String.Format("{0}::{1}", CObj(palPos).ToString, faBelId.ToString)

      If palettenReservierungen.ContainsKey(key) Then
        item = palettenReservierungen.Item(key)
        ' An existing reservation record is left as it is; the first pallet reference stays the
        ' one whose parent position is used later.
        If Not item.IstZuReservieren Then
          item.IstZuReservieren = True
          If item.ZielFaBelId = 0 Then item.ZielFaBelId = faBelId
          ' Remove and Add store the modified copy of the structure back, since item is a separate
          ' value.
          palettenReservierungen.Remove(key)
          palettenReservierungen.Add(key, item)
        End If
      Else
        item = New MdePalettenReservierung
        item.ZielFaBelId = faBelId
        item.IstZuReservieren = True
        item.MdePosRefPal = mdePosRefPal
        item.PalPos = palPos
        palettenReservierungen.Add(key, item)
      End If

    End Sub

    ''' <summary>
    ''' Adds or merges an undo record for palPos; the key always ends in "::0", independent of any
    ''' order.
    ''' </summary>
    Private Shared Sub AddPalettenReservierungUndo(palettenReservierungen As Dictionary(Of String, MdePalettenReservierung),
      mdePosRefPal As MdePositionRefPal, palPos As IPalettePosition, mengeUndo As Decimal, mengeBasisUndo As Decimal)

      Dim item As MdePalettenReservierung
      Dim key As String = String.Format("{0}::{1}", CObj(palPos).ToString, 0)

      If palettenReservierungen.ContainsKey(key) Then
        Dim changed As Boolean = False
        item = palettenReservierungen.Item(key)
        ' Quantities are added only when a different pallet reference object hits an already known
        ' position, so visiting the same reference twice, as in the picking branch with source and
        ' target, does not double the quantity.
        If Not item.IstReserviert OrElse Not Object.ReferenceEquals(item.MdePosRefPal, mdePosRefPal) Then
          If Not item.IstReserviert Then
            item.IstReserviert = True
          End If
          If Not Object.ReferenceEquals(item.MdePosRefPal, mdePosRefPal) Then
            changed = True
            ' Example: two references with 3 and 2 base units on the same pallet position give
            ' MengeBasisUndo 5, and MdePosRefPal then points to the second reference.
            item.MengeUndo += mengeUndo
            item.MengeBasisUndo += mengeBasisUndo
            item.MdePosRefPal = mdePosRefPal
            changed = True
          End If
        End If
        If changed Then
          palettenReservierungen.Remove(key)
          palettenReservierungen.Add(key, item)
        End If
      Else
        ' A fresh structure has all fields 0 or False, so the additions below simply store the
        ' given quantities.
        item = New MdePalettenReservierung
        If Not item.IstReserviert Then
          item.IstReserviert = True
        End If
        item.MengeUndo += mengeUndo
        item.MengeBasisUndo += mengeBasisUndo
        item.MdePosRefPal = mdePosRefPal
        item.PalPos = palPos
        palettenReservierungen.Add(key, item)
      End If

    End Sub

    ''' <summary>
    ''' Reports an existing reservation of palPos according to the mode; returns at once when
    ''' GetReservierungFA yields 0 (not reserved).
    ''' </summary>
    Private Shared Sub CheckReservierungen(man As Mandant, reservierungModus As MdeEnum.MdeReservierungModes,
      palPos As IPalettePosition, mdePos As MdeBelegPosition, errors As ApplicationStateInfo)
      Dim reservierteFAId As Integer = DataAccess.ReservierungData.GetReservierungFA(man, palPos)
      If reservierteFAId = 0 Then Return
      ' Message placeholders: {0} is the pallet's Versandeinheit, {1} the order currently holding
      ' it; errPosMeldung prefixes it with the position index for the document-level collection.
      Dim msg As String = MdeBasicFunctions.MdeReplaceBezVersandeinheit(man, My.Resources.PaletteLangX0BereitsFuerFAX1Reserviert)
      msg = String.Format(msg, palPos.Versandeinheit, reservierteFAId)
      Dim errPosMeldung As String = String.Format(My.Resources.errPosMeldung, mdePos.PosIndex, msg)
      Select Case reservierungModus
        ' Re-reservation allowed: the conflict is only reported as warning 25020, both on the
        ' position and in the caller's collection.
        Case MdeEnum.MdeReservierungModes.MdeErneuteReservierungZulaessig
          mdePos.Errors.AppendWarning(25020, msg)
          errors.AppendWarning(25020, errPosMeldung)
        ' Re-reservation not allowed: a reservation for the document's own ReferenzBelId passes
        ' silently, any other order records error 25020 on the position and aborts the run.
        Case MdeEnum.MdeReservierungModes.MdeErneuteReservierungNichtZulaessig
          If reservierteFAId <> mdePos.Parent.ReferenzBelId Then
            mdePos.Errors.AppendError(25020, msg)
            Throw New OfficeLineException(25020, errPosMeldung)
          End If
        Case MdeEnum.MdeReservierungModes.ModeErneuteReservierungMitSollbelegMenge
          ' Nothing to do
          ' Wird in UndoReservierungen gemacht
        Case MdeEnum.MdeReservierungModes.ModeErneuteReservierungTeilmengeMitSollbelegMenge
          ' Nothing to do
        Case MdeEnum.MdeReservierungModes.MdeReservierungLoeschen
          ' Nothing to do
        Case MdeEnum.MdeReservierungModes.MdeReservierungLoeschenMitSollbelegMenge
          ' Nothing to do
      End Select

    End Sub

    ''' <summary>
    ''' Releases up to mengeBasisUndo base units of the Versandeinheit reservations for palPos, by
    ''' deleting or shrinking reservation rows and, in Sollbeleg modes, resetting processed
    ''' Sollbeleg quantities.
    ''' </summary>
    Private Shared Sub UndoReservierungen(man As Mandant, mdeBeleg As MdeBeleg,
      reservierungModus As MdeEnum.MdeReservierungModes,
      palPos As IPalettePosition, mdePos As MdeBelegPosition, mengeBasisUndo As Decimal,
      errors As ApplicationStateInfo)

      Dim reserviertMengeBasisSollbelegUndo As Decimal
      Dim reserviertMengeBasisSollbelegUndoGesamt As Decimal
      Dim reservierteMengeBasisGesamt As Decimal

      Dim res As Items.Reservierung
      Dim reservierungenList As New Items.ReservierungenList


      ' Nothing is released for pallet positions without stock or when no quantity is to be
      ' undone.
      If palPos.MengeBasis <= 0 Then Return
      If mengeBasisUndo <= 0 Then Return

      ' In these two modes every matching reservation row is deleted whole, whatever the remaining
      ' quantity.
      Dim useSollbelegMenge As Boolean = (reservierungModus = MdeEnum.MdeReservierungModes.ModeErneuteReservierungMitSollbelegMenge) OrElse (reservierungModus = MdeEnum.MdeReservierungModes.MdeReservierungLoeschenMitSollbelegMenge)

      ' Partial-delete modes reset Sollbeleg quantities through UndoReservierungSollbelegMengen
      ' before the reservation row is changed.
      Dim teilloeschen As Boolean = ((reservierungModus = MdeEnum.MdeReservierungModes.MdeReservierungLoeschenMitSollbelegMenge) OrElse
        (reservierungModus = MdeEnum.MdeReservierungModes.ModeErneuteReservierungMitSollbelegMenge) OrElse
        (reservierungModus = MdeEnum.MdeReservierungModes.ModeErneuteReservierungTeilmengeMitSollbelegMenge))

      ' Versandeinheit must parse as a Long; otherwise Long.Parse throws and the exception
      ' propagates to the caller.
      Try
        ' Versandeinheitreservierungen für den FA holen (ohne Limit)
        reservierungenList.AddRange(DataAccess.ReservierungData.GetVersandeinheitReservierungenForFertigung(man, Long.Parse(palPos.Versandeinheit),
          palPos.Belegjahr, Nothing, mdePos.Parent.MdeBelID, mdePos.MdeBelPosId))

        ' Zweimal durchlaufen. Einmal für die aktuelle Reservierung, einmal für alte Reservierungen
        For step1 As Short = 1 To 2

          ' Reservierungsliste durchlaufen
          For Each res In reservierungenList
            ' Pass 1 always walks the whole list; pass 2 stops once the released total has reached
            ' mengeBasisUndo.
            If step1 > 1 AndAlso reservierteMengeBasisGesamt >= mengeBasisUndo Then Exit For

            ' Variable zurücksetzen für nachfolgende Schleifendurchläufe
            reserviertMengeBasisSollbelegUndo = 0

            ' Level 1: Sollbelegmengen reduzieren
            ' Nur wenn bereits eine reservierung vorhanden ist
            If res.IstGeloescht OrElse res.BelId.GetValueOrDefault = 0 OrElse res.MengeBasis.GetValueOrDefault <= 0 OrElse res.MengeLager.GetValueOrDefault <= 0 Then Continue For

            ' And evaluates both sides; the reset runs only in partial-delete modes while the
            ' accumulated Sollbeleg reset is still below mengeBasisUndo.
            If teilloeschen And reserviertMengeBasisSollbelegUndoGesamt < mengeBasisUndo Then
              ' Soll-/Referenzbeleg Mengen nur zurücksetzen, wenn der Soll-/Referenzbelege nicht gelöscht werden sollen
              Dim reserviertMengeBasisSollbelegZuLoeschen As Decimal = Math.Min(mengeBasisUndo - reservierteMengeBasisGesamt, res.MengeBasis.GetValueOrDefault)
              ' Pass 1 uses the overload that works from the reservation row's own MDE position;
              ' pass 2 uses the overload that searches by order BelId and article.
              If step1 = 1 Then
                ' Aktueller Sollbeleg auch zu reservierungsbeleg für reservierung => löschen
                reserviertMengeBasisSollbelegUndo = UndoReservierungSollbelegMengen(man, mdeBeleg,
                  res, mdePos.Parent.MdeSollbeleg, reserviertMengeBasisSollbelegZuLoeschen, errors)
                reserviertMengeBasisSollbelegUndoGesamt += reserviertMengeBasisSollbelegUndo
              Else
                ' alten Sollbeleg, in der Reservierstabelle stehen geblieben => holen aus Historie, löschen und in die Standardtabelle speichern
                reserviertMengeBasisSollbelegUndo = UndoReservierungSollbelegMengen(man, mdeBeleg,
                  mdeBeleg.MdeBelegKennzeichen, res.BelId.GetValueOrDefault, reserviertMengeBasisSollbelegZuLoeschen,
                  palPos, mdePos.Parent.MdeSollbeleg, errors)
                reserviertMengeBasisSollbelegUndoGesamt += reserviertMengeBasisSollbelegUndo
              End If
            End If

            ' Base units still to release before this row; rows deleted whole can push the total
            ' past mengeBasisUndo, making this negative for later rows.
            Dim mengeRestBasis As Decimal = mengeBasisUndo - reservierteMengeBasisGesamt
            ' The reservation is deleted whole in the Sollbeleg modes, or when the reset target
            ' quantity covers its base quantity, or, outside the partial modes, when the rest
            ' covers it. Otherwise it is reduced below.
            If useSollbelegMenge OrElse (teilloeschen And reserviertMengeBasisSollbelegUndo >= res.MengeBasis.GetValueOrDefault) OrElse (Not teilloeschen And mengeRestBasis >= res.MengeBasis.GetValueOrDefault) Then

              ' Level 2. 1:1 löschen
              ' Alle Reservierungsmengen zurücksetzen, da Reservierung komplett gelöscht wird
              res.IstGeloescht = True
              ' A whole deletion counts the row's full base quantity as released, even when it
              ' exceeds what was left to undo.
              reservierteMengeBasisGesamt += res.MengeBasis.GetValueOrDefault

              ' Level 3 abschließen, Reservierung speichern
              res.IstGeloescht = True
              ' Saved with IstGeloescht set; rows marked this way in pass 1 are skipped in pass 2
              ' by the check at the start of the loop.
              DataAccess.ReservierungData.Save(man, res)
            Else

              ' Level 2: Reservierung teilweise aufheben
              Dim umrechnungsFaktor As Decimal = 0
              ' Conversion factor base per stock unit, e.g. MengeBasis 8 and MengeLager 4 give 2;
              ' a zero result falls back to 1.
              If res.MengeLager.GetValueOrDefault <> 0 Then
                ' Menge Lager zu Menge Basis
                umrechnungsFaktor = res.MengeBasis.GetValueOrDefault / res.MengeLager.GetValueOrDefault
              End If
              If umrechnungsFaktor = 0 Then umrechnungsFaktor = 1

              ' In pass 1 with a Sollbeleg reset, the row shrinks exactly by the reset amount
              ' rather than by the remaining quantity.
              If step1 = 1 And teilloeschen And reserviertMengeBasisSollbelegUndo > 0 Then
                ' Level 3: Nur Reservierung verringern, bereits gebuchte Sollbelegmengen zurückbuchen
                res.MengeBasis = res.MengeBasis.GetValueOrDefault - reserviertMengeBasisSollbelegUndo
                reservierteMengeBasisGesamt += reserviertMengeBasisSollbelegUndo
              Else
                ' Level 3: Reservierung um die Restmenge verringern oder vollständig aufheben
                If mengeRestBasis >= res.MengeBasis.GetValueOrDefault Then
                  ' Remaining quantity covers the row: it is marked deleted and its full base
                  ' quantity is counted.
                  res.IstGeloescht = True
                  reservierteMengeBasisGesamt += res.MengeBasis.GetValueOrDefault
                ElseIf mengeRestBasis > 0 Then
                  ' Example: row MengeBasis 8, rest 3 gives MengeBasis 5; with factor 2 the stock
                  ' quantity below becomes 2.5.
                  res.MengeBasis = res.MengeBasis.GetValueOrDefault - mengeRestBasis
                  reservierteMengeBasisGesamt += mengeRestBasis
                End If
              End If

              ' Reservierungsmenge Lager anhand von Basis-/Lagermenge umrechnen
              If res.MengeBasis.GetValueOrDefault <= 0 Then
                ' A row reduced to zero or below is zeroed in both units and marked deleted, so no
                ' negative reservation is stored.
                res.MengeBasis = 0
                res.MengeLager = 0
                res.IstGeloescht = True
              ElseIf Not res.IstGeloescht Then
                ' Stock quantity is recomputed from the new base quantity with the factor taken
                ' before the change.
                res.MengeLager = res.MengeBasis.GetValueOrDefault / umrechnungsFaktor
              End If

              ' Every row reaching this branch is saved, even when mengeRestBasis was 0 or less
              ' and nothing changed.
              DataAccess.ReservierungData.Save(man, res)
            End If
          Next
        Next
        ' The list is only local, so clearing just drops the loaded rows once both passes are
        ' done.
        reservierungenList.Clear()

      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Resets processed quantities on Sollbeleg positions that caused reservations for order
    ''' faBelId and the pallet's article, up to mengeReserviert base units; returns the base
    ''' quantity actually reset.
    ''' </summary>
    Private Shared Function UndoReservierungSollbelegMengen(man As Mandant, mdeBeleg As MdeBeleg, mdeBelegKz As String, faBelId As Integer, mengeReserviert As Decimal, palPos As IPalettePosition, excludeSollbeleg As MdeBeleg, errors As ApplicationStateInfo) As Decimal

      Dim reducedRef As Decimal
      Dim reduced As Decimal
      Dim reservierteMenge As Decimal
      Dim mengeFaktor As Decimal
      Dim key As String

      Dim save As New List(Of String)

      ' Returns 0 without touching data when nothing is to be reset or the production order is
      ' already finished.
      If mengeReserviert <= 0 Then Return 0
      If PpsHelper.IstFertigungsauftragBeendet(man, faBelId) Then Return 0

      Try
        ' The reader called with False yields the current Sollbeleg positions, excluding
        ' excludeSollbeleg; positions are reduced in the order the reader returns them.
        Using rdrSource As IGenericReader = SqlMde.ReservierungVerursacherSollbelegPositionenReader(man, mdeBelegKz, faBelId, palPos.Artikelnummer, False, excludeSollbeleg)
          Do While rdrSource.Read
            mengeFaktor = 0
            If rdrSource.GetDecimal("MengeRef") <> 0 Then
              ' Example: MengeBasisRef 12 and MengeRef 6 give factor 2; with 5 base units left,
              ' reducedRef is 5 and reduced 2.5.
              mengeFaktor = rdrSource.GetDecimal("MengeBasisRef") / rdrSource.GetDecimal("MengeRef")
            End If
            If mengeFaktor = 0 Then mengeFaktor = 1

            If (mengeReserviert - reservierteMenge) > rdrSource.GetDecimal("MengeBasisRef") Then
              reducedRef = rdrSource.GetDecimal("MengeBasisRef")
            Else
              reducedRef = mengeReserviert - reservierteMenge
            End If
            reduced = reducedRef / mengeFaktor

            ' Neue Methode zum reduzieren des Referenzbelegs. Mengen werden vom System übernommen Mengen sind (in der Reihenfolge des SELECTs)
            '  - Referenz-/Sollbelegmengen werden generell in Basismenge erfasst (d.h. Faktor wird nicht berücksichtigt)
            SqlMde.ReservierungVerursacherSollbelegResetMengeVerarbeitet(man,
              rdrSource.GetString("MachineID"),
              rdrSource.GetInt32("SessionID"),
              rdrSource.GetInt64("MdeBelID"),
              rdrSource.GetInt32("MdeBelPosID"),
              rdrSource.GetInt32("ReferenzBelPosID"),
              rdrSource.GetInt32("ReferenzBelPosStID"),
              reduced, reducedRef, False)

            reservierteMenge += reducedRef

            ' Stops as soon as the reset total reaches the requested quantity, so later positions
            ' keep their processed quantity.
            If reservierteMenge >= mengeReserviert Then Exit Do
          Loop
        End Using

        ' When current Sollbelege covered the whole quantity, the history pass below is skipped.
        If reservierteMenge >= mengeReserviert Then Return reservierteMenge

        ' zusätzlich neueste bereits erfasste zu löschende Sollbelege löschen
        ' INT: 37455
        Using rdrKeep As IGenericReader = SqlMde.ReservierungVerursacherSollbelegPositionenReader(man,
          mdeBelegKz, faBelId, palPos.Artikelnummer, True, excludeSollbeleg)

          ' The reader called with True yields further Sollbeleg positions; their documents are
          ' restored from history after the loop.
          Do While rdrKeep.Read
            Dim machineID As String = rdrKeep.GetString("MachineID")
            Dim sessionID As Integer = rdrKeep.GetInt32("SessionID")
            Dim belID As Long = rdrKeep.GetInt64("MdeBelID")

            Dim resql As New StringBuilder
            resql.AppendFormat("Mandant = {0} AND MachineID = {1} AND SessionID = {2} AND MdeBelID = {3}",
              man.Id, SqlStrings.ToSqlString(machineID), sessionID, belID)
            ' A row for this MachineID, SessionID and MdeBelID still in abaMdeBelege means the
            ' document is not in history, so it is skipped.
            If man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", resql.ToString) Then
              ' Kein Vorgang in der Historie => kann nicht zurückgeholt werden
              Continue Do
            End If

            mengeFaktor = 0
            If rdrKeep.GetDecimal("MengeRef") <> 0 Then
              mengeFaktor = rdrKeep.GetDecimal("MengeBasisRef") / rdrKeep.GetDecimal("MengeRef")
            End If
            If mengeFaktor = 0 Then mengeFaktor = 1

            If (mengeReserviert - reservierteMenge) > rdrKeep.GetDecimal("MengeBasisRef") Then
              reducedRef = rdrKeep.GetDecimal("MengeBasisRef")
            Else
              reducedRef = mengeReserviert - reservierteMenge
            End If
            reduced = reducedRef / mengeFaktor

            key = String.Empty
            key = Expression.SetParameter(key, "MachineID", machineID)
            key = Expression.SetParameter(key, "SessionID", sessionID.ToString)
            key = Expression.SetParameter(key, "MdeBelID", belID.ToString)
            ' Each distinct document key gets UpdateMengeVerarbeitet0 only once and is restored
            ' only once, even when several of its positions are reduced.
            If Not save.Contains(key) Then
              save.Add(key)
              SqlMde.ReservierungVerursacherSollbelegUpdateMengeVerarbeitet0(man, machineID, sessionID, belID, True)
            End If
            ' Neue Methode zum reduzieren des Referenzbelegs. Mengen werden vom System übernommen Mengen sind (in der Reihenfolge des SELECTs)
            '  - Referenz-/Sollbelegmengen werden generell in Basismenge erfasst (d.h. Faktor wird nicht berücksichtigt)
            SqlMde.ReservierungVerursacherSollbelegResetMengeVerarbeitet(man,
              machineID, sessionID, belID, rdrKeep.GetInt32("MdeBelPosID"),
              rdrKeep.GetInt32("ReferenzBelPosID"), rdrKeep.GetInt32("ReferenzBelPosStID"),
              reduced, reducedRef, True)

            reservierteMenge += reducedRef
            If reservierteMenge >= mengeReserviert Then Exit Do
          Loop
        End Using

        ' Restores each touched document: load from history, save to the standard table, then
        ' delete the history copy only if the save succeeded; any failure becomes warning 25020
        ' and processing continues.
        For Each key In save
          Dim rm As New MdeBeleg
          rm.Initialize(man, mdeBeleg.Belegjahr)
          If rm.Load(
              Expression.GetParameter(key, "MachineID"),
              CInt(Expression.GetParameter(key, "SessionID")),
              CLng(Expression.GetParameter(key, "MdeBelID")),
              MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_HISTORY, 0) Then
            If rm.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
              rm.Delete(False, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_HISTORY)
            Else
              errors.AppendWarning(25020, String.Format(
                "MDE-Sollbeleg '{0}' aus Historie zurückholen fehlgeschlagen", Expression.GetParameter(key, "MdeBelID")))
            End If
          Else
            errors.AppendWarning(25020, String.Format(
                "MDE-Sollbeleg '{0}' aus Historie zurückholen fehlgeschlagen", Expression.GetParameter(key, "MdeBelID")))
          End If
          ' Each loaded document is disposed whatever the outcome of load and save.
          rm.Dispose()
        Next

        UndoReservierungSollbelegMengen = reservierteMenge
      Catch ex As Exception
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Beim Reservierungsverursacher werden die verarbeiteten Mengen der Soll-/Referenzbelegpositionen
    ''' um die aufzuhebende Reservierungsmenge zurückgesetzt.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="mdeBeleg"></param>
    ''' <param name="rmSource"></param>
    ''' <param name="excludeSollbeleg"></param>
    ''' <param name="mengeBasisUndo">Menge in Basiseinheit</param>
    ''' <param name="errors"></param>
    ''' <returns>Reservierte menge in Basiseinheit</returns>
    ''' <remarks></remarks>
    Private Shared Function UndoReservierungSollbelegMengen(man As Mandant, mdeBeleg As MdeBeleg,
      rmSource As Items.Reservierung, excludeSollbeleg As MdeBeleg, mengeBasisUndo As Decimal,
      errors As ApplicationStateInfo) As Decimal

      Dim reducedRef As Decimal
      Dim reduced As Decimal
      Dim reservierteMenge As Decimal
      Dim mengeFaktor As Decimal
      Dim key As String

      Dim save As New List(Of String)

      ' Returns 0 when the row has no base quantity, no MdeBelId (via Exit Function, which leaves
      ' the default 0) or a finished order.
      If rmSource.MengeBasis.GetValueOrDefault <= 0 Then Return 0
      If rmSource.MdeBelId = 0 Then Exit Function
      If PpsHelper.IstFertigungsauftragBeendet(man, rmSource.BelId.GetValueOrDefault) Then Return 0
      ' The requested quantity is capped at the row's own base quantity, e.g. 10 requested against
      ' a row of 6 resets at most 6.
      If mengeBasisUndo > rmSource.MengeBasis.GetValueOrDefault Then mengeBasisUndo = rmSource.MengeBasis.GetValueOrDefault

      Try
        Using rdrSource As IGenericReader = SqlMde.ReservierungVerursacherSollbelegPositionenReader(man,
          rmSource.MdeBelId.GetValueOrDefault, rmSource.MdeBelPosId.GetValueOrDefault, False, excludeSollbeleg)

          Do While rdrSource.Read
            ' Rows without an MDE position BelId cannot be reset and are skipped.
            If rdrSource.GetInt32("MdeBelPosID") = 0 Then Continue Do

            mengeFaktor = 0
            If rdrSource.GetDecimal("MengeRef") <> 0 Then
              mengeFaktor = rdrSource.GetDecimal("MengeBasisRef") / rdrSource.GetDecimal("MengeRef")
            End If
            If mengeFaktor = 0 Then mengeFaktor = 1

            If (mengeBasisUndo - reservierteMenge) > rdrSource.GetDecimal("MengeBasisRef") Then
              reducedRef = rdrSource.GetDecimal("MengeBasisRef")
            Else
              reducedRef = mengeBasisUndo - reservierteMenge
            End If

            ' Reservierungsmenge des Referenzbeleges auf des verarbeiteten (abgebildete Soll-/Referenzbelege) limitieren
            ' direkte Methode, weil angenommen wird, dass die MengeVerarbeitet beim Vorgang auf den Sollbeleg y bisher
            ' noch zurückgesetzt wird.
            If reducedRef / mengeFaktor > rdrSource.GetDecimal("MengeVerarbeitetRef") Then
              reducedRef = rdrSource.GetDecimal("MengeVerarbeitetRef")
              If reducedRef < 0 Then reducedRef = 0
            End If
            reduced = reducedRef / mengeFaktor

            ' Positions with nothing left to reset are not written and do not count toward the
            ' total.
            If reducedRef > 0 Then
              ' Neue Methode zum reduzieren des Referenzbelegs. Mengen werden vom System übernommen Mengen sind (in der Reihenfolge des SELECTs)
              '  - Referenz-/Sollbelegmengen werden generell in Basismenge erfasst (d.h. Faktor wird nicht berücksichtigt)
              SqlMde.ReservierungVerursacherSollbelegResetMengeVerarbeitet(man,
                rdrSource.GetString("MachineID"),
                rdrSource.GetInt32("SessionID"),
                rdrSource.GetInt64("MdeBelID"),
                rdrSource.GetInt32("MdeBelPosID"),
                rdrSource.GetInt32("ReferenzBelPosID"),
                rdrSource.GetInt32("ReferenzBelPosStID"),
                reduced, reducedRef, False)

              reservierteMenge += reducedRef
            End If

            If reservierteMenge >= mengeBasisUndo Then Exit Do
          Loop
        End Using

        ' As in the other overload, the history pass runs only when current Sollbelege did not
        ' cover the quantity.
        If reservierteMenge >= mengeBasisUndo Then Return reservierteMenge


        ' zusätzlich neueste bereits erfasste zu löschende Sollbelege löschen
        ' INT: 37455
        Using rdrKeep As IGenericReader = SqlMde.ReservierungVerursacherSollbelegPositionenReader(man,
          rmSource.MdeBelId.GetValueOrDefault, rmSource.MdeBelPosId.GetValueOrDefault, True, excludeSollbeleg)

          Do While rdrKeep.Read
            Dim machineID As String = rdrKeep.GetString("MachineID")
            Dim sessionID As Integer = rdrKeep.GetInt32("SessionID")
            Dim belID As Long = rdrKeep.GetInt64("MdeBelID")

            Dim resql As New StringBuilder
            resql.AppendFormat("Mandant = {0} AND MachineID = {1} AND SessionID = {2} AND MdeBelID = {3}",
              man.Id, SqlStrings.ToSqlString(machineID), sessionID, belID)
            If man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", resql.ToString) Then
              ' Kein Vorgang in der Historie => kann nicht zurückgeholt werden
              Continue Do
            End If

            mengeFaktor = 0
            If rdrKeep.GetDecimal("MengeRef") <> 0 Then
              mengeFaktor = rdrKeep.GetDecimal("MengeBasisRef") / rdrKeep.GetDecimal("MengeRef")
            End If
            If mengeFaktor = 0 Then mengeFaktor = 1

            If (mengeBasisUndo - reservierteMenge) > rdrKeep.GetDecimal("MengeBasisRef") Then
              reducedRef = rdrKeep.GetDecimal("MengeBasisRef")
            Else
              reducedRef = mengeBasisUndo - reservierteMenge
            End If

            ' Reservierungsmenge des Referenzbeleges auf des verarbeiteten (abgebildete Soll-/Referenzbelege) limitieren
            ' direkte Methode, weil angenommen wird, dass die MengeVerarbeitet beim Vorgang auf den Sollbeleg y bisher
            ' noch zurückgesetzt wird.
            If reducedRef / mengeFaktor > rdrKeep.GetDecimal("MengeVerarbeitetRef") Then
              reducedRef = rdrKeep.GetDecimal("MengeVerarbeitetRef")
              If reducedRef < 0 Then reducedRef = 0
            End If
            reduced = reducedRef / mengeFaktor

            key = String.Empty
            key = Expression.SetParameter(key, "MachineID", machineID)
            key = Expression.SetParameter(key, "SessionID", sessionID.ToString)
            key = Expression.SetParameter(key, "MdeBelID", belID.ToString)
            ' The document key is recorded and UpdateMengeVerarbeitet0 is called even when this
            ' row ends up with nothing to reset, so such documents are still restored below.
            If Not save.Contains(key) Then
              save.Add(key)
              SqlMde.ReservierungVerursacherSollbelegUpdateMengeVerarbeitet0(man, machineID, sessionID, belID, True)
            End If

            If reducedRef > 0 Then
              ' Neue Methode zum reduzieren des Referenzbelegs. Mengen werden vom System übernommen Mengen sind (in der Reihenfolge des SELECTs)
              '  - Referenz-/Sollbelegmengen werden generell in Basismenge erfasst (d.h. Faktor wird nicht berücksichtigt)
              SqlMde.ReservierungVerursacherSollbelegResetMengeVerarbeitet(man,
                machineID, sessionID, belID, rdrKeep.GetInt32("MdeBelPosID"),
                rdrKeep.GetInt32("ReferenzBelPosID"), rdrKeep.GetInt32("ReferenzBelPosStID"),
                reduced, reducedRef, True)

              reservierteMenge += reducedRef
            End If

            If reservierteMenge >= mengeBasisUndo Then Exit Do
          Loop
        End Using

        ' Same restore sequence as the other overload: history load, standard save, history
        ' delete, with warnings on failure.
        For Each key In save
          Dim rm As New MdeBeleg
          rm.Initialize(man, mdeBeleg.Belegjahr)
          If rm.Load(
              Expression.GetParameter(key, "MachineID"),
              CInt(Expression.GetParameter(key, "SessionID")),
              CLng(Expression.GetParameter(key, "MdeBelID")),
              MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_HISTORY, 0) Then
            If rm.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
              rm.Delete(False, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_HISTORY)
            Else
              errors.AppendWarning(25020, String.Format(
                "MDE-Sollbeleg '{0}' aus Historie zurückholen fehlgeschlagen", Expression.GetParameter(key, "MdeBelID")))
            End If
          Else
            errors.AppendWarning(25020, String.Format(
              "MDE-Sollbeleg '{0}' aus Historie zurückholen fehlgeschlagen", Expression.GetParameter(key, "MdeBelID")))
          End If
          rm.Dispose()
        Next

        UndoReservierungSollbelegMengen = reservierteMenge
      Catch ex As Exception
        Throw
      End Try
    End Function

#End Region

  End Class

End Namespace
