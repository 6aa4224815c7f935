' Turns a captured MDE document into pallets by splitting each quantity reference of every
' processable position into pallets of a per-position target quantity. The pallets are created
' through a PalettenManagerManuell and collected in ZielPaletten and a local cache. When the
' document type defines a follow-up type, a result MDE document is built with one position per
' pallet, and that position's quantities, charges and serial numbers are filled back from the
' pallet. Execute then opens a transaction, runs the pallet manager, saves the result document and
' writes label settings from label positions into the article master. It commits only when no
' errors, and in automatic mode no warnings, were recorded; the protocol entry and document status
' are written in every outcome.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions

Public Class PalEtikettierungInventur
  Inherits MdeBuildBaseCore

#Region " Members "

  ''' <summary>
  ''' Result document of the follow-up type; it stays Nothing when the source type has none, which
  ''' switches off all result handling in Execute.
  ''' </summary>
  Private WithEvents _mdeBelegResult As MdeBeleg
  ''' <summary>
  ''' Behaviour configuration of the result document type; it is only read when _mdeBelegResult
  ''' exists.
  ''' </summary>
  Private _behConfigResultBeleg As BehaviorConfiguration
  ''' <summary>
  ''' Creates the new pallets and processes them when its Execute runs inside the transaction.
  ''' </summary>
  Private _palManagerManuell As PalettenManagerManuell
  ''' <summary>
  ''' Holds every pallet created in this run, so the stock flag can be cleared on all of them at
  ''' once.
  ''' </summary>
  Private _palCache As PalettenCollection

#End Region

#Region " Construction & Initialization "

  ''' <summary>
  ''' Adds nothing to the base initialization; all work happens in Execute.
  ''' </summary>
  Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Int16, ByVal mdeBeleg As MdeBeleg,
    ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean

    Return MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)
  End Function

#End Region

#Region " Methods "

  Public Overrides Sub Execute()
    Dim trans As Boolean
    Dim belegOK As Boolean
    Try
      ' The follow-up type decides whether a result document is created at all.
      Dim zielKennzeichen = MdeBelegarten.MdeBelegArt(Man, MdeBeleg.MdeBelegKennzeichen).MdeFolgeBelegart
      If Not String.IsNullOrEmpty(zielKennzeichen) Then
        initMdeBelegResult(zielKennzeichen)
        _behConfigResultBeleg = PalettenIntegrationFactory.CreateBehaviourConfig(Man, TrackingEventType.MdeBeleg, _mdeBelegResult.MdeBelegKennzeichen, Errors,
                                                                              _mdeBelegResult.Belegkennzeichen)
      End If

      ' Created before the position loop because mdePosRef2Paletten asks it for each new pallet.
      _palManagerManuell = New PalettenManagerManuell(Man, Errors, TrackingEventType.MdeBeleg, MdeBeleg.MdeBelegKennzeichen, MdeBeleg.MdeBelID, MdeBeleg.MachineID, AutoVerarbeiten)

      _palCache = New PalettenCollection(Man, Nothing, Errors)
      ' One meter step per position plus three further steps.
      OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionenAll.Count + 3))

      For i As Integer = 0 To MdeBeleg.MdePositionenAll.Count - 1
        Dim mdePos = MdeBeleg.MdePositionenAll(i)
        ' Positions flagged with workflow or deleted-article errors and label positions produce no
        ' pallets, and skipped positions do not advance the meter; label positions are used later
        ' by updateStammDaten.
        If mdePos.lPosType = aoMdePositionsTypen.MdePosTypErrorInvalidWorkflowStatus Then
          Continue For
        End If
        If mdePos.lPosType = aoMdePositionsTypen.MdePosTypErrorArtikelGeloescht Then
          Continue For
        End If
        If mdePos.lPosType = aoMdePositionsTypen.MdePosEtikett Then
          Continue For
        End If

        'Faktor zwischen Basismenge und Menge berechnen
        Dim faktor = If(mdePos.Menge = 0, 0D, mdePos.MengeBasis / mdePos.Menge)

        ' faktor converts a quantity into a base quantity; e.g. Menge 25 and MengeBasis 50 give 2,
        ' while Menge 0 gives 0, so every pallet's base quantity becomes 0.
        For Each mdePopRef As MdePositionReferenz In mdePos.MdePosReferenzen
          mdePos.Ladungstraeger = mdePos.Ladungstraeger

          ' Lowers the reference and its position by the quantity placed on pallets.
          Dim palRootCol = mdePosRef2Paletten(mdePopRef, getMengeProPalette(mdePos, mdePos), faktor)
          ' Without a result document the pallets are still created and handed to the manager, but
          ' nothing is mirrored into a follow-up document.
          If Not _mdeBelegResult Is Nothing Then
            ' in einem Beleg-Resultat soll pro Paletten-Position genau eine Palettenposition entstehen.
            ' dementsprechend muss auch pro Palette eine Lagertagebucheinträge-Position entstehen
            ' das heisst mehrere Paletten-Positionen -> pro Paletten-Position eine Palette ->
            ' pro Palette ein LTB-Position in seinem (der Paletten-Position - Result entsprechenden) MDE-Beleg
            For Each palRoot As Palette In palRootCol
              ' auf mdeposArtikel zum ZielBeleg übertragen
              Dim mdePosResult As MdeBelegPosition = _mdeBelegResult.addPosition()
              ' Mengen leeren, werden ggf. aus Palette nachgelesen
              mdePosResult.CopyValues(mdePos, False, True)
              ' Achtung, speziell bei AVor in Inventibewegungen entsteht evtl. unerwünscht die Einlagerung ins Soll,
              ' da die Menge nicht konfiguriert ist - deshalb leeren
              mdePosResult.MengeBasis = 0
              mdePosResult.Menge = 0
              ' in deren Collection der zu transferierenden MdeBelegPosition hängt.
              Dim mdeKomponentePos As MdePositionReferenz = mdePosResult.addMdePositionReferenz()
              ' The copied reference and its position are zeroed, so addPalette2MdePosRef sets
              ' their quantities to exactly those of this one pallet.
              mdeKomponentePos.CopyValues(mdePopRef, False, True)
              mdeKomponentePos.MengeBasis = 0
              mdeKomponentePos.Menge = 0
              ' Each pallet from mdePosRef2Paletten has a single position, created there with
              ' AddPosition(0).
              addPalette2MdePosRef(palRoot.Positionen(0), mdeKomponentePos)
            Next
          End If
        Next
        OnMeterUpdate(New TaskMeterUpdateEventArgs())
      Next

      ' trans is true from just before BeginTransaction until commit or rollback, so the Catch
      ' block only rolls back within that span.
      trans = True
      Man.MainDevice.GenericConnection.BeginTransaction()

      OnMeterUpdate(New TaskMeterUpdateEventArgs())
      ' Errors gathered during pallet creation are copied onto the source document.
      If Errors.Count > 0 Then
        Errors.CopyTo(MdeBeleg.Errors)
      End If

      ' The document counts as OK without errors and, in automatic processing, without warnings.
      belegOK = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0
      OnMeterUpdate(New TaskMeterUpdateEventArgs())
      If belegOK Then

        If Not (_mdeBelegResult Is Nothing) Then
          ' For this stock effect, all pallets created in this run are marked as not in stock
          ' before the manager processes them.
          If _behConfigResultBeleg.LagerWirkung = PalettenEnum.PalLagerWirkung.BistLif Then
            For Each pal As IPalette In _palCache
              pal.IstInBestand = False
            Next
          End If

          ' The manager runs before updatePalettenInBelegResult and Save, so the pallet data
          ' copied into the result references is read after the manager has processed the pallets.
          _palManagerManuell.Execute()
          updatePalettenInBelegResult()
          OnMeterRemove(New EventArgs())
          _mdeBelegResult.Save(Nothing, False)
          If _mdeBelegResult.Errors.Count > 0 Then _mdeBelegResult.Errors.CopyTo(MdeBeleg.Errors)

        Else
          _palManagerManuell.Execute()
        End If
      End If
      ' Runs whatever belegOK says, but inside the transaction, so a rollback also discards the
      ' article master updates.
      updateStammDaten()
      ' Evaluated again because the steps above may have added errors or warnings to Errors.
      belegOK = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0
      If belegOK Then
        PrintPalettenPrepare()

        Man.MainDevice.GenericConnection.CommitTransaction()

      Else
        Man.MainDevice.GenericConnection.RollbackTransaction()
      End If
      trans = False
    Catch ex As Exception
      ' Only rolls back when the transaction was opened and not yet ended.
      If trans Then Man.MainDevice.GenericConnection.RollbackTransaction()

      belegOK = False

      ' The exception message goes onto the source document under code 25020, and belegOK is
      ' false, so the status written in Finally marks failure.
      MdeBeleg.Errors.AppendError(25020, ex.Message)
    Finally
      ' ProtokollEintrag speichern
      MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, 0, CStr(0), Errors.GetDescriptionSummary)
      ' Finally runs on success and on failure, so the protocol entry, the document status and the
      ' meter removal always happen.
      MdeProtokoll.Save()
      UpdateBelegStatus(belegOK, 0, "")
      'Status des urspünglichen Belegs speichern
      SaveBelegStatus()
      OnMeterRemove(New EventArgs())
    End Try
  End Sub

  ''' <summary>
  ''' Builds the WHERE clause that selects this position's row in abaMdeBelegePositionen by mandant,
  ''' machine, session, document id and position id; only MachineId is quoted via
  ''' SqlStrings.ToSqlString, and the numeric ids are inserted as they are.
  ''' </summary>
  Private Function getClause(ByVal mdePos As MdeBelegPosition) As String
    Dim clause As New StringBuilder
    clause.AppendFormat("Mandant = {0}", Man.Id)
    clause.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(mdePos.MachineID))
    clause.AppendFormat(" AND SessionId = {0}", mdePos.SessionId)
    clause.AppendFormat(" AND MdeBelId = {0}", mdePos.MdeBelID)
    clause.AppendFormat(" AND MdeBelPosId = {0}", mdePos.MdeBelPosId)
    Return clause.ToString
  End Function

  Private Function getMengeProPalette(ByVal mdePos As MdeBelegPosition, ByVal mdeposArtikel As MdeBelegPosition) As Decimal
    ' Target quantity per pallet stored with the position; 1 is passed as the lookup's last
    ' argument.
    Dim mengeProPalette = Man.MainDevice.GenericConnection.Lookup.GetDecimal("SollmengeHandelseinheitJePalette", "abaMdeBelegePositionen", getClause(mdePos), 1D)
    ' A stored 0 means no split, so the whole position quantity goes onto one pallet.
    If mengeProPalette = 0 Then mengeProPalette = mdeposArtikel.Menge
    Return mengeProPalette
  End Function

  Private Function getEtikettenAnzahlProPalette(ByVal mdePos As MdeBelegPosition) As Integer
    ' Number of pallet labels configured for the position, read with the same clause.
    Return Man.MainDevice.GenericConnection.Lookup.GetInt32("PalettenEtikettAnzahl", "abaMdeBelegePositionen", getClause(mdePos), 1)
  End Function

  Private Function isUpdateStammdaten(ByVal mdePos As MdeBelegPosition) As Boolean
    ' Whether the label settings of this position should be written to the article master.
    Return Man.MainDevice.GenericConnection.Lookup.GetBoolean("MitUebernameInArtikelstamm", "abaMdeBelegePositionen", getClause(mdePos), True)
  End Function

  Private Sub updateStammDaten()
    ' A label position refers to the article position directly before it; the first position has
    ' no predecessor, and a predecessor that is not an article position is ignored.
    For i As Integer = 0 To MdeBeleg.MdePositionenAll.Count - 1
      Dim mdePos = MdeBeleg.MdePositionenAll(i)
      If mdePos.lPosType = aoMdePositionsTypen.MdePosEtikett Then
        If i = 0 Then Continue For 'Abbruch wenn es die erste Position im Beleg ist
        If Not isUpdateStammdaten(mdePos) Then Continue For
        'Vorgängerposition finden
        Dim vorgaenger = MdeBeleg.MdePositionenAll(i - 1)
        If Not vorgaenger.lPosType = aoMdePositionsTypen.MdePosTypArtikel Then Continue For
        updateStammDaten(mdePos, vorgaenger)
      End If

    Next
  End Sub
  ''' <summary>
  ''' Writes the label count, the load carrier and the target quantity per pallet of a label
  ''' position into the article record of mdePosArtikel.
  ''' </summary>
  Private Sub updateStammDaten(ByVal mdePos As MdeBelegPosition, ByVal mdePosArtikel As MdeBelegPosition)
    If mdePos.lPosType = aoMdePositionsTypen.MdePosEtikett Then
      Dim sql As New StringBuilder
      Dim palettenEtikettAnzahl = getEtikettenAnzahlProPalette(mdePos)
      Dim sollMengeHandelseinheitJePalette = Man.MainDevice.GenericConnection.Lookup.GetDecimal("SollmengeHandelseinheitJePalette", "abaMdeBelegePositionen", getClause(mdePos), 1D)
      ' When none of the three values is set, no statement is run.
      If palettenEtikettAnzahl = 0 And String.IsNullOrEmpty(mdePos.Ladungstraeger) And sollMengeHandelseinheitJePalette = 0 Then Exit Sub

      ' Each assignment is appended with a leading comma, and the Replace before execution removes
      ' the comma after SET; e.g. a load carrier alone gives " UPDATE ELBELORArtikel SET ,
      ' USER_PalettenLadungstraeger = ...", which becomes " UPDATE ELBELORArtikel SET
      ' USER_PalettenLadungstraeger = ...".
      sql.Append(" UPDATE ELBELORArtikel SET ")
      If palettenEtikettAnzahl > 0 Then sql.AppendFormat(", USER_PalettenetikettAnzahl = {0}", palettenEtikettAnzahl)
      If Not String.IsNullOrEmpty(mdePos.Ladungstraeger) Then sql.AppendFormat(", USER_PalettenLadungstraeger = {0}", SqlStrings.ToSqlString(mdePos.Ladungstraeger))
      ' Str always writes a period as the decimal separator, so this SQL literal does not depend
      ' on the current culture.
      If sollMengeHandelseinheitJePalette > 0 Then sql.AppendFormat(", USER_VPVKUmrechnung = {0}", Str(sollMengeHandelseinheitJePalette))
      sql.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1}", Man.Id, SqlStrings.ToSqlString(mdePosArtikel.Artikelnummer))
      Man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString.Replace(" UPDATE ELBELORArtikel SET ,", " UPDATE ELBELORArtikel SET "))
    End If
  End Sub

  ''' <summary>
  ''' Erzeugt len. belnetor.OfficeLine.Wawi.RVB.Paletten.Palette(n) und stellt pro Palette ein LagerPosition bereit
  ''' die als Entnahmemenge verbucht wird.
  ''' </summary>
  ''' <param name="mdePosRef"></param>
  ''' <param name="mengeProPalette"></param>
  ''' <param name="faktor"></param>
  Private Function mdePosRef2Paletten(ByVal mdePosRef As MdePositionReferenz, ByVal mengeProPalette As Decimal, ByVal faktor As Decimal) As List(Of Palette)

    ' Returns the pallets it creates for one reference, each holding one position with part of the
    ' reference quantity, which deduct takes from the reference and its parent position.
    Dim paletten As New List(Of Palette)
    ' The pallet quantity is rounded to the decimal places of the position's quantity unit: VE and
    ' VPE use DezimalstellenVK, ME uses DezimalstellenLager, and any other unit uses
    ' DezimalstellenBasis.
    If mdePosRef.Parent.MengeArt = VersandEinheiten.Art.VE Then
      mengeProPalette = Math.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenVK)
    ElseIf mdePosRef.Parent.MengeArt = VersandEinheiten.Art.ME Then
      mengeProPalette = Math.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenLager)
    ElseIf mdePosRef.Parent.MengeArt = VersandEinheiten.Art.VPE Then
      mengeProPalette = Math.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenVK)
    Else
      mengeProPalette = Math.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenBasis)
    End If
    ' Example: a reference quantity of 25 with 10 per pallet gives pallets of 10, 10 and 5,
    ' because the last pass lowers mengeProPalette to the remainder.
    Do While mdePosRef.Menge > 0
      If (mdePosRef.Menge < mengeProPalette) Then mengeProPalette = mdePosRef.Menge
      ' deduct reduces nothing for a quantity of 0, so this keeps the loop moving when rounding
      ' yields 0; the whole remainder then goes onto one pallet.
      If (mengeProPalette = 0) Then mengeProPalette = mdePosRef.Menge
      Dim lp = deduct(mdePosRef, mengeProPalette)
      ' With faktor 2, a pallet of 10 gets a base quantity of 20.
      lp.MengeBasis = lp.Menge * faktor

      ' The manager creates the pallet, so it belongs to the pallets its Execute later processes.
      Dim pal As Palette = _palManagerManuell.GetNewPalette("", 0, 0)
      pal.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, mdePosRef.Parent.Parent.MdeErfasser)
      Dim palPos1 = pal.AddPosition(0)
      PalettePositionDataProvider.SetArtikel(Man, palPos1, mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, Nothing, Nothing, Nothing, Nothing)
      ' The LagerPosition carries the charges and serial numbers deducted for this pallet.
      palPos1.SetMenge(lp, Nothing)

      If Not String.IsNullOrEmpty(mdePosRef.Parent.Ladungstraeger) Then
        PalettenDataProvider.SetLadungstraeger(Man, pal, mdePosRef.Parent.Ladungstraeger)
      End If

      ' Added to the local cache for the stock flag, to ZielPaletten, and to the list returned to
      ' Execute.
      _palCache.Add(pal)
      ZielPaletten.Add(pal)
      paletten.Add(pal)
    Loop

    Return paletten
  End Function

  ''' <summary>
  ''' Bucht die entsprechend mögliche Menge von der SN/Charge ab und erzeugt ein evtl. erforderliches LagerPosition
  ''' </summary>
  ''' <param name="mdePosRef">
  ''' belnetor.OfficeLine.Wawi.MDE.MdePositionReferenz in deren Chargen bzw. Seriennummern abgebucht werden muss.
  ''' In dessen Parent (belnetor.OfficeLine.Wawi.MDE.MdeBelegPosition) wird die resultierende Menge abgebucht. 
  ''' </param>
  ''' <param name="menge">evtl. abzubuchende Menge</param>
  Private Function deduct(ByVal mdePosRef As MdePositionReferenz, ByVal menge As Decimal) As LagerPosition
    Dim lp As New LagerPosition
    ' A quantity of 0 yields an empty LagerPosition and changes nothing.
    If menge = 0 Then Return lp

    'Soviel verbuchen wie möglich
    If mdePosRef.Menge < menge Then menge = mdePosRef.Menge
    ' Menge bereinigen
    lp.Menge = menge
    ' The quantity is capped at what the reference still holds, then removed from both the
    ' reference and its parent position.
    mdePosRef.Menge = mdePosRef.Menge - menge
    mdePosRef.Parent.Menge = mdePosRef.Parent.Menge - menge

    ' Charges and serial numbers are split using the same quantity.
    lp.ChargenCollection = deduct(mdePosRef.Chargen, menge)
    lp.SeriennummernEintraege = deduct(mdePosRef.Seriennummern, menge)


    Return lp
  End Function

  ''' <summary>
  ''' Takes menge from the charges in collection order, lowering each source entry, and returns new
  ''' entries holding the parts taken. Example: charges A=3 and B=5 with menge 6 give A=3 and B=3,
  ''' leaving A=0 and B=2. Entries with no quantity are skipped, and when the charges hold less than
  ''' menge, everything available is returned.
  ''' </summary>
  Private Function deduct(ByVal chargen As ChargenEintragCollection, ByVal menge As Decimal) As ChargenEintragCollection
    Dim chargenCol As New ChargenEintragCollection

    ' Nothing or an empty collection gives an empty result.
    If chargen Is Nothing Then Return chargenCol
    If chargen.Count = 0 Then Return chargenCol

    Dim exit_ As Boolean = False
    For Each ce As ChargenEintrag In chargen
      If ce.Menge <= 0 Then Continue For
      Dim chargenEintrag As New ChargenEintrag()
      chargenEintrag.Charge = ce.Charge

      If ce.Menge >= menge Then
        exit_ = True
        chargenEintrag.Menge = menge
        ce.Menge = ce.Menge - menge
      Else
        chargenEintrag.Menge = ce.Menge
        menge = menge - ce.Menge
        ce.Menge = 0
      End If
      chargenCol.Add(chargenEintrag)
      If exit_ Then Exit For
    Next

    Return chargenCol
  End Function

  ''' <summary>
  ''' Copies serial numbers starting from the last entry, one entry per unit, and stops once the
  ''' count equals menge or every entry has been copied.
  ''' </summary>
  Private Function deduct(ByVal serNrn As SeriennummernEintragCollection, ByVal menge As Decimal) As SeriennummernEintragCollection
    Dim serNrnCol As New SeriennummernEintragCollection
    Dim anzahl As Decimal

    If serNrn Is Nothing Then Return serNrnCol
    If serNrn.Count = 0 Then Return serNrnCol

    For i As Integer = serNrn.Count - 1 To 0 Step -1
      Dim serNrnEintrag As New SeriennummernEintrag

      serNrnEintrag.Seriennummer = serNrn.Item(i).Seriennummer
      anzahl = anzahl + 1
      serNrnCol.Add(serNrnEintrag)
      If menge = anzahl Then Exit For
    Next

    Return serNrnCol
  End Function
#End Region

  ''' <summary>
  ''' initialisiert die MdeBelegResult Eigenschaft anhand zielKennzeichen
  ''' </summary>
  ''' <param name="zielKennzeichen">Folge Belegart des MDE - Eingabebeleges</param>
  ''' <remarks>liegt ein zielKennzeichen vor wird ein result Objekt erzeugt und die Eigenschaften des erfassten
  ''' Beleges hierher kopiert. danach wird als Belegkennzeichen in das result Objekt noch das zielKennzeichen eingetragen.
  ''' </remarks>
  Private Sub initMdeBelegResult(ByVal zielKennzeichen As String)
    ' The result document is initialized for the follow-up type and takes over the values of the
    ' captured document; MdeBelegKennzeichen is then set to the follow-up type.
    _mdeBelegResult = New MdeBeleg()
    _mdeBelegResult.Initialize(Man, MdeBeleg.Belegjahr, zielKennzeichen)
    _mdeBelegResult.CopyValues(MdeBeleg, False, True)

    _mdeBelegResult.MdeBelegKennzeichen = zielKennzeichen

  End Sub

  ''' <summary>
  ''' Adds one pallet position's quantities, charges and serial numbers onto a reference of the
  ''' result document and onto its parent position; Execute passes a freshly zeroed reference, so
  ''' the totals equal that one pallet.
  ''' </summary>
  Private Sub addPalette2MdePosRef(ByVal palettePos As PalettePosition, ByVal mdePosRef As MdePositionReferenz)
    mdePosRef.Menge = mdePosRef.Menge + palettePos.Menge
    mdePosRef.MengeBasis = mdePosRef.MengeBasis + palettePos.MengeBasis

    ' Die Mengen ergänzen...Parent wird ja anderen MdePosition (in OnlineLager Taskabhängig von Soll/Ist-Bewegung) angehängt
    mdePosRef.Parent.Menge = mdePosRef.Parent.Menge + palettePos.Menge
    mdePosRef.Parent.MengeBasis = mdePosRef.Parent.MengeBasis + palettePos.MengeBasis

    ' die Charge(n) der PPLP in die MdePosition übertragen
    For Each palCharge As Charge In palettePos.Chargen
      mdePosRef.Chargen.Add(palCharge)
    Next

    ' die seriennummer(n) der PPLP in die MdePosition übertragen
    For Each serNr As SeriennummernEintrag In palettePos.Seriennummern
      mdePosRef.Seriennummern.Add(serNr)
    Next

    ' The new pallet reference links the result reference to the pallet position.
    Dim pal As MdePositionRefPal = mdePosRef.AddMdePositionPalette("", 0, 0, 0)
    ' direkte Referenz Palettenposition mit Backreferenz - this.MdePosRefPaletten.Item(0).PalettePosition.MdePosrefPalette
    ' ist noch andere Verwendung muss die Referenz manuell erstellt oder Behavior erzeugt das.
    ' Referenz bestehender Palettenposition in der mdePosition
    pal.PalettePosition = palettePos

  End Sub

  ''' <summary>
  ''' Copies the shipping unit and document year from each linked pallet, and StID from its pallet
  ''' position, into every pallet reference of the result document; Execute calls it after the
  ''' manager's Execute and before Save.
  ''' </summary>
  Private Sub updatePalettenInBelegResult()
    For Each pos In _mdeBelegResult.MdePositionenAll
      For Each ref In pos.MdePosReferenzen
        For Each pal In ref.MdePosRefPaletten
          pal.Versandeinheit = pal.Palette.Versandeinheit
          pal.Belegjahr = pal.Palette.Belegjahr
          pal.StID = pal.PalettePosition.StID
        Next
      Next
    Next
  End Sub


#Region " EventHandling "

  ''' <summary>
  ''' Meter events of the result document, such as those raised while saving, are forwarded to this
  ''' task's own meter.
  ''' </summary>
  Private Sub _mdeBelegResult_MeterInit(ByVal sender As Object, ByVal e As TaskMeterInitEventArgs) Handles _mdeBelegResult.MeterInit
    OnMeterInit(e)
  End Sub

  Private Sub _mdeBelegResult_MeterRemove(ByVal sender As Object, ByVal e As EventArgs) Handles _mdeBelegResult.MeterRemove
    OnMeterRemove(e)
  End Sub

  Private Sub _mdeBelegResult_MeterUpdate(ByVal sender As Object, ByVal e As TaskMeterUpdateEventArgs) Handles _mdeBelegResult.MeterUpdate
    OnMeterUpdate(e)
  End Sub

#End Region

End Class
