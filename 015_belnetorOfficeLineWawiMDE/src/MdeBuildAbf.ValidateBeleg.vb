' Prepares an Office Line document built from MDE device data before it is saved. It adds scanned
' serial numbers to stock positions and passes pallet and colli references to the shared
' PalettenManager. It links document positions to process positions in the purchase or sales
' process tables, depending on _erfassungsArt, and tidies storage-place entries. It also checks
' bill-of-material quantities for trade BOM articles. Failures are reported through
' ApplicationStateInfo objects (Errors, or the one passed in) rather than thrown. The one
' exception is the BOM quantity helpers, which throw so that validateAbfBelegStuecklistenMenge can
' log and carry on.
Option Strict Off
Option Explicit On

Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports belnetor.OfficeLine.Wawi.MDE.abaToolsExtension
Imports belnetor.OfficeLine.Shared.VBHelper
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Shared
Imports belnetor.Shared.Mde

Imports belnetor.OfficeLine.Integration.Lager
Imports belnetor.Sage100.Integration

Imports belnetor.OfficeLine.Integration.Tools
Imports Renlarex.Core.Tools

Imports belnetor.OfficeLine.Integration.Paletten.Interfaces

Imports Renlarex.OfficeLine.Wawi.BelegBasic

Imports Renlarex.OfficeLine.Wawi.Basic

Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase


    ''' <summary>
    '''PositionAddSeriennummern ... Seriennummern in OL_Position einfuegen
    ''' </summary>
    ''' <param name="man"><see cref="Renlarex.OfficeLine.Engine.Mandant">Man</see></param>
    ''' <param name="lagerPosCollection"><see cref="Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection">LagerPositionCollection</see></param>
    ''' <param name="mdePos"><see cref="MdeBelegPosition">MdePosition</see></param>
    ''' <param name="mdePosRef"><see cref="MdePositionReferenz">MdePosRef</see></param>
    ''' <param name="errorsSerienNr"></param>
    ''' <returns>boolean</returns>
    Private Function PositionAddSeriennummern(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                        , ByRef lagerPosCollection As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection _
                                        , ByVal mdePos As MdeBelegPosition _
                                        , ByVal mdePosRef As MdePositionReferenz _
                                        , ByVal errorsSerienNr As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean

        ' Any exception is logged to errorsSerienNr, and the function then ends without a Return,
        ' so it yields False, just as when no storage position matches.
        Try

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                Debug.Print("Seriennummern in Position einfügen...")
            End If

            ' Because the collection is ByRef, a new empty collection reaches the caller. It has
            ' no entries, so the loop below does nothing, posLagerMatch stays False and error 5403
            ' is reported.
            If IsNothing(lagerPosCollection) Then lagerPosCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection

            Dim mdePosRefSN As MdePositionRefSn
            Dim lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
            Dim posLagerMatch As Boolean = False
            Dim sNrIstBereitsVorhanden As Boolean

            ' A stock position matches when the MDE position has no storage place (LagerplatzID 0)
            ' or when its PlatzHandle equals that place. With LagerplatzID 0 every stock position
            ' matches, so each one receives the full serial number list.
            For Each lagerPos In lagerPosCollection
                If mdePos.LagerplatzID = 0 Or _
                    lagerPos.PlatzHandle = mdePos.LagerplatzID Then
                    posLagerMatch = True
                    For i As Integer = 0 To mdePosRef.MdePosRefSeriennummern.Count - 1
                        mdePosRefSN = mdePosRef.MdePosRefSeriennummern(i)
                        sNrIstBereitsVorhanden = False
                        ' Creates the serial number collection only when needed, so the duplicate
                        ' search below can always iterate it.
                        If IsNothing(lagerPos.SeriennummernEintraege) Then _
                            lagerPos.SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection()
                        ' The duplicate check ignores case: "ab12" and "AB12" count as one serial
                        ' number. Entries added earlier in this loop are already in the
                        ' collection, so a serial number repeated in the MDE list is also added
                        ' only once.
                        For Each sNr As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag In lagerPos.SeriennummernEintraege
                            If sNr.Seriennummer.ToUpper = mdePosRefSN.Seriennummer.ToUpper Then
                                sNrIstBereitsVorhanden = True
                                Exit For
                            End If
                        Next
                        If Not sNrIstBereitsVorhanden Then _
                            lagerPos.SeriennummernEintraege.Add(mdePosRefSN.ToSeriennummernEintrag())
                    Next
                End If
            Next

            ' No stock position matched the MDE storage place, so nothing was added. Exit Function
            ' returns False with error 5403 in errorsSerienNr.
            If Not posLagerMatch Then
                errorsSerienNr.AppendError(5403, "Lagerposition konnte nicht ermittelt werden. (PositionAddSeriennummern)")
                Exit Function
            End If

            Return True

        Catch ex As Exception
            LogError(ex, errorsSerienNr)
        End Try

    End Function


    ''' <summary>
    '''PositionAddOl_Paletten ... Ol_Paletten in OL_Position einfuegen
    ''' </summary>
    ''' <param name="man"><see cref="Renlarex.OfficeLine.Engine.Mandant">Man</see></param>
    ''' <param name="beleg"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.Beleg">Beleg</see></param>
    ''' <param name="pos"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition">Position</see></param>
    ''' <returns>boolean</returns>
    Private Function positionAddPaletten(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                      , ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg _
                                      , ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition _
                                      , ByVal mdePos As MdeBelegPosition _
                                      , ByVal mdePosRef As MdePositionReferenz _
                                      , ByVal errorsPal As Renlarex.OfficeLine.Shared.ApplicationStateInfo _
                                      , ByVal ignoreReferenzBelPosId As Boolean) As Boolean

        Try

            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                Debug.Print("Paletten in Position einfügen...")
            End If

            ' Records the pallet manager's error count before this position is processed. The
            ' result compares counts, so errors left by earlier positions do not fail this one.
            ' For example, 3 before and 3 after gives True, and 3 before and 4 after gives False.
            Dim InitialErrorCount As Integer = PalettenManager.Errors.NumberOfErrors

            ' Components of a trade BOM collection article carry no pallets of their own here, so
            ' the position counts as successful without touching the pallet manager.
            If mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypHandel Then
                Return True ' -> mdePosition gehört zu einem MdeHandelsstückliste-Sammelartikel
            End If

            ' Production and PPS resource-list positions are only traced in debug output, and
            ' processing continues with their pallets.
            If mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypProduktion Or _
               mdePos.StuecklistenTyp = MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste Then
                Debug.Print(
                    String.Format("MDE-Pos {0} (StuecklistenTyp '{1}') sollte durch Online-Produktion bereits entfernt sein!",
                                  mdePos.PosIndex, mdePos.StuecklistenTyp))
            End If

            For Each smdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten

                ' For ordinary positions, each pallet reference is registered offline together
                ' with its collis and stock data. For pallet-type positions, the pallet object
                ' itself is added to the document.
                If mdePos.lPosType <> aoMdePositionsTypen.MdePositionsTypPalette Then
                    ' Normalpositionen: 
                    ' Paletten und Colli übergeben

                    If smdePosRefPal.PalettePosition Is Nothing Then
                        ' A reference without an initialized pallet position is skipped after a
                        ' debug trace. It adds no error, so it does not change the returned
                        ' result.
                        Debug.Print(String.Format("MDE-Pos. {0}: Palettenposition '{1}' nicht initialisiert", _
                                                  smdePosRefPal.Parent.Parent.PosIndex, smdePosRefPal.ToString))
                    Else

                        Dim tmpCollis As belnetor.OfficeLine.Integration.ColliCollection
                        tmpCollis = smdePosRefPal.MdePosRefPalCollis.ToColliCollection

                        ' LagerPosition muss zwingend übergeben werden, denn:

                        ' Die menge muss total sein (fuer alle Workplaces)
                        ' der id-Pool muss gesamt sein
                        ' die Events werden an mehrere Workplaces geschickt
                        ' Problem: es gibt beliebig viele Positionen für einen Artikel
                        ' und pro Position beliebig viele Onlinepositionen

                        Dim onlinePal As belnetor.OfficeLine.Integration.Paletten.IPalettePosition
                        ' Receives the stock data of this MDE reference (ToLagerPos), the collis
                        ' converted to the integration collection and the Office Line position.
                        ' The pallet manager works with these together.
                        onlinePal = PalettenManager.AddPaletteOffline(smdePosRefPal.PalettePosition, _
                                                                      mdePosRef.ToLagerPos, tmpCollis, pos)

                        ' Any exception during this cleanup is swallowed, including when onlinePal
                        ' is Nothing, so a failed lookup never stops the remaining pallets.
                        Try
                            ' True only when the online pallet has no shipping unit while the MDE
                            ' reference has one. The entry stored under the MDE shipping unit is
                            ' then dropped from PalettenZiel. The key is built as shipping unit,
                            ' colon, document year, for example "A1:" followed by the Belegjahr.
                            If String.IsNullOrEmpty(onlinePal.Versandeinheit) AndAlso _
                               onlinePal.Versandeinheit <> smdePosRefPal.Versandeinheit Then

                                ' check: bereits in Dictionary abgelegte Palette suchen und entfernen:
                                Dim versandEinheit As String = _
                                    String.Format("{0}:{1}", smdePosRefPal.Versandeinheit, smdePosRefPal.Belegjahr)
                                If PalettenManager.PalettenZiel.Contains(versandEinheit) Then
                                    ' die unter PalettentNr (=LE) abgelegte Palette entfernen
                                    PalettenManager.PalettenZiel.Remove(versandEinheit)
                                End If
                            End If
                        Catch ex As Exception
                        End Try


                        tmpCollis = Nothing
                        onlinePal = Nothing

                    End If
                Else  'Paletten
                    ' Pallet positions hand their pallet straight to the pallet manager together
                    ' with the document.
                    PalettenManager.AddPalette(smdePosRefPal.Palette, beleg)
                End If

            Next

            ' True when no new errors were added to PalettenManager.Errors during this call.
            Return (InitialErrorCount = PalettenManager.Errors.NumberOfErrors)

        Catch ex As Exception
            ' Logs the exception to errorsPal. The function then returns False by default.
            LogError(ex, errorsPal)
        End Try

    End Function

    ''' <summary>
    ''' ArtikelGetVorPosIDEK ... VorPosID aus Vorgangspositionstabelle besorgen
    '''                                 für Beschaffungsvorgänge (übergeben vom Mde-Device)
    '''                         Ermittlung durch Artikelnr und AuspraegungsID, ohne Eigenpositionen!
    ''' </summary>
    ''' <param name="man"><see cref="Renlarex.OfficeLine.Engine.Mandant">Man</see></param>
    ''' <param name="beleg"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.Beleg">Beleg</see></param>
    ''' <param name="pos"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition">Position</see></param>
    Private Sub ArtikelGetVorPosIDEK(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                     , ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg _
                                     , ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition _
                                     , ByVal mdePos As MdeBelegPosition _
                                     , ByVal mdePosRef As MdePositionReferenz)
        ' Holds the process ID, the candidate process position ID and the article number used to
        ' find the purchase process position.
        Dim vorhandle As Integer
        Dim vorposhandle As Integer
        Dim artikelnummer As String

        ' Without a process handle there is no process position to link, so the method leaves pos
        ' unchanged.
        vorhandle = beleg.VorgangsHandle
        If Info.IsNullOrEmpty(vorhandle) Then Exit Sub

        vorposhandle = mdePosRef.VorPosId

        ' Checks an MDE-supplied process position ID against KHKEKVorgaengePositionen for this
        ' client and process. If it is not found, the ID is discarded so it does not filter the
        ' query below.
        If Not Info.IsNullOrEmpty(vorposhandle) Then
            Dim whereCondition As String
            whereCondition = "Mandant=" & man.Id
            whereCondition &= " AND " & "VorID = " & vorhandle
            whereCondition &= " AND " & "VorPosID = " & vorposhandle

            If Not man.MainDevice.GenericConnection.Lookup.RowExists("VorPosID", "KHKEKVorgaengePositionen", _
                                                                     whereCondition) Then
                vorposhandle = Nothing
            End If

        End If

        If Not Info.IsNullOrEmpty(vorhandle) Then

            artikelnummer = pos.Artikelnummer
            Dim sql As String
            ' Joins purchase process positions to document positions on VorPosID and Mandant. It
            ' matches the document position's article number, the process position's variant, the
            ' process and the client. Only the article number is quoted via
            ' SqlStrings.ToSqlString; the numeric values are concatenated directly.
            ' ReadUncommitted lets the read run without waiting for row locks.
            sql = "" & _
                  "SELECT KHKEKVorgaengePositionen.*" & _
                  "  FROM KHKEKVorgaengePositionen WITH (ReadUncommitted) " & _
                  "INNER JOIN " & _
                  "       KHKEKBelegePositionen WITH (ReadUncommitted) ON (" & _
                  "    KHKEKVorgaengePositionen.VorPosID=KHKEKBelegePositionen.VorPosId" & _
                  "     AND KHKEKVorgaengePositionen.Mandant=KHKEKBelegePositionen.Mandant)" & _
                  "  WHERE KHKEKBelegePositionen.Artikelnummer=" & SqlStrings.ToSqlString(artikelnummer) & _
                  "   AND KHKEKVorgaengePositionen.AuspraegungID = " & pos.AuspraegungsHandle & _
                  "   AND KHKEKVorgaengePositionen.VorID=" & vorhandle & _
                  "   AND KHKEKVorgaengePositionen.Mandant=" & man.Id
            ' A still-valid MDE process position ID narrows the match to exactly that row.
            If Not Info.IsNullOrEmpty(vorposhandle) Then
                sql &= " AND KHKEKVorgaengePositionen.VorPosID=" & vorposhandle
            End If

            ' Only the first returned row is used, and no other row is tried if it is rejected
            ' below.
            With man.MainDevice.GenericConnection.OpenRecordset(sql)
                If Not .EOF Then
                    ' If any normal position in the document already references this process
                    ' position, the method exits without linking. This stops two positions from
                    ' claiming the same process position; for example, if position 1 already holds
                    ' VorPosID 57, a second position stays unlinked.
                    For Each p As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In beleg.Positionen
                        If p.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Normalposition And
                            p.VorgangspositionsHandle = ConversionHelper.ToInt32(.Item("VorPosId")) Then Exit Sub
                    Next

                    ' Links pos to the found process position.
                    pos.SetVorgangspositionsReferenz(ConversionHelper.ToInt32(.Item("VorPosId")))

                    ' The property is looked up as a public instance member declared directly on
                    ' BelegPosition, so an inherited property of that name is not found. When the
                    ' lookup fails, the contract value is simply not copied.
                    Dim propInfo As Reflection.PropertyInfo = GetType(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition).GetProperty("abaGGVertrag", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)

                    If propInfo IsNot Nothing Then
                        propInfo.SetValue(pos, ConversionHelper.ToDecimal(.Item("abaGGVertrag")), Nothing)
                    End If

                End If
            End With

        End If

    End Sub

    ''' <summary>
    ''' ArtikelGetVorPosIdVK ... VorPosID aus Vorgangspositionstabelle besorgen
    '''                                 für Verkaufsvorgänge (übergeben vom Mde-Device)
    '''                         Ermittlung durch Artikelnr und AuspraegungsID, incl.Eigenpositionen!
    ''' </summary>
    ''' <param name="man"><see cref="Renlarex.OfficeLine.Engine.Mandant">Man</see></param>
    ''' <param name="beleg"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.Beleg">Beleg</see></param>
    ''' <param name="pos"><see cref="Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition">Position</see></param>
    Private Sub ArtikelGetVorPosIdVK(ByVal man As Renlarex.OfficeLine.Engine.Mandant _
                                     , ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg _
                                     , ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition _
                                     , ByVal mdePos As MdeBelegPosition _
                                     , ByVal mdePosRef As MdePositionReferenz)
        ' Holds the process ID, the optional process position ID and the article number used to
        ' find the sales process position.
        Dim vorhandle As Integer
        Dim vorposhandle As Integer
        Dim artikelnummer As String

        vorhandle = beleg.VorgangsHandle
        ' Without a process handle there is nothing to link to, so pos is left unchanged.
        If Info.IsNullOrEmpty(vorhandle) Then Exit Sub

        vorposhandle = mdePosRef.VorPosId

        If Not Info.IsNullOrEmpty(vorhandle) Then

            artikelnummer = pos.Artikelnummer

            Dim sql As String
            ' Unlike the purchase variant, this reads the sales process table directly by article
            ' number, variant, process and client. The MDE process position ID is not checked
            ' first, so an ID that does not exist just returns no rows and no link is set.
            sql = "" & _
                 "SELECT *" &
                 " FROM KHKVKVorgaengePositionen WITH (ReadUncommitted) " &
                 " WHERE Artikelnummer=" & SqlStrings.ToSqlString(artikelnummer) & _
                 "   AND AuspraegungID = " & pos.AuspraegungsHandle & _
                 "   AND VorID=" & vorhandle & _
                 "   AND Mandant=" & man.Id
            If Not Info.IsNullOrEmpty(vorposhandle) Then
                sql &= " AND VorPosID=" & vorposhandle
            End If

            With man.MainDevice.GenericConnection.OpenRecordset(sql)

                If Not .EOF Then
                    ' Same rule as in the purchase variant: a process position already referenced
                    ' by a normal position in this document is not linked a second time.
                    For Each p As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In beleg.Positionen
                        If p.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Normalposition And p.VorgangspositionsHandle = ConversionHelper.ToInt32(.Item("VorPosId")) Then Exit Sub
                    Next

                    ' Links pos to the first matching sales process position.
                    pos.SetVorgangspositionsReferenz(ConversionHelper.ToInt32(.Item("VorPosId")))

                    ' Any failure while copying abaGGVertrag is ignored, for example a missing
                    ' property or column. The link set above remains in place.
                    Try
                        Dim propInfo As Reflection.PropertyInfo = GetType(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition).GetProperty("abaGGVertrag", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)
                        propInfo.SetValue(pos, ConversionHelper.ToDecimal(.Item("abaGGVertrag")), Nothing)
                    Catch ex As Exception

                    End Try

                End If
            End With


        End If

    End Sub


    ''' <summary>
    ''' ValidateAbfBeleg ... common Checks des OL-Belegs
    ''' </summary>
    ''' <param name="beleg">OL-Beleg (by ref)</param>
    Private Sub ValidateAbfBeleg(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)

        ' Normalizes the positions of the document in place and resets the fulfilment flag on
        ' linked process positions. The first exception is logged to Errors and ends the loop, so
        ' later positions are left unprocessed.
        Try

            Dim pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
            Dim vpref As Renlarex.OfficeLine.Wawi.BelegEngine.BelegVorgangspositionsReferenz
            Dim idx As Integer
            Dim numLP As Integer
            Dim ersterfolgreich As Boolean
            Dim sSQL, sWhere As String

            Dim tableRef As String
            ' Purchase capture works on the purchase process position table, and every other
            ' capture type uses the sales table. The same table is read and updated below.
            If _erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.ErfVonBeschaffung Then
                tableRef = ("KHKEKVorgaengePositionen")
            Else
                tableRef = ("KHKVKVorgaengePositionen")
            End If

            For Each pos In beleg.Positionen

                If pos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Normalposition Then

                    ' A position with zero quantity also zeroes the quantity and base quantity of
                    ' each of its process position references.
                    If pos.Menge = 0 Then
                        For Each vpref In pos.VorgangspositionsReferenzen
                            vpref.Menge = 0D
                            vpref.MengeBasis = 0D
                        Next
                    End If


                    ' Counts storage places that have a real place (handle greater than 0) and a
                    ' non-zero quantity.
                    numLP = 0
                    For idx = 0 To pos.Lagerplatz.Count - 1
                        If pos.Lagerplatz(idx).PlatzHandle > 0 And pos.Lagerplatz(idx).Menge <> 0 Then  ' außer EWP wird Menge immer übernommen, auch bei 0...
                            numLP += 1
                        End If
                    Next

                    ' Places with a real handle but zero quantity are removed only when at least
                    ' one place carries quantity. If every place is empty they are kept. For
                    ' example, places (5,3), (6,0) and (0,0) give numLP 1, so (6,0) is removed.
                    ' Iterating backwards keeps RemoveAt from shifting indices not yet visited.
                    If pos.Lagerplatz.Count > numLP And numLP > 0 Then
                        For idx = pos.Lagerplatz.Count - 1 To 0 Step -1
                            If pos.Lagerplatz(idx).PlatzHandle > 0 And pos.Lagerplatz(idx).Menge = 0 Then
                                pos.Lagerplatz.RemoveAt(idx)
                            End If
                        Next
                    End If

                    ' Entries with neither a place nor a quantity are dropped regardless of the
                    ' others. In the example above this leaves only (5,3).
                    If pos.Lagerplatz.Count > 0 Then
                        For idx = pos.Lagerplatz.Count - 1 To 0 Step -1
                            If pos.Lagerplatz(idx).PlatzHandle = 0 And pos.Lagerplatz(idx).Menge = 0 Then
                                pos.Lagerplatz.RemoveAt(idx)
                            End If
                        Next
                    End If

                End If

                ' This runs for every position type. BOM components are stricter than the position
                ' itself: a place is removed if it lacks either a handle or a quantity.
                If pos.Stuecklistentyp <> Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Normalartikel Then
                    For Each stuexp As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In pos.Stueckliste
                        For idx = stuexp.Lagerplatz.Count - 1 To 0 Step -1
                            If stuexp.Lagerplatz(idx).PlatzHandle = 0 Or stuexp.Lagerplatz(idx).Menge = 0 Then
                                stuexp.Lagerplatz.RemoveAt(idx)
                            End If
                        Next
                    Next
                End If

                ' If the linked process position is flagged GGErfuellt (read with default False),
                ' the flag is written back to 0 directly in the process table chosen above.
                If pos.VorgangspositionsHandle > 0 Then

                    sWhere = "(Mandant = " & Man.Id & ")" & _
                             " AND (VorPosID = " & pos.VorgangspositionsHandle & ")"
                    ersterfolgreich = (ConversionHelper.ToBoolean(Man.MainDevice.GenericConnection.Lookup.GetBoolean("GGErfuellt", tableRef, _
                                                                                    sWhere, False)))
                    If ersterfolgreich Then
                        sWhere = "(Mandant = " & Man.Id & ")" & _
                                 " AND (VorPosID = " & pos.VorgangspositionsHandle & ")"
                        sSQL = "UPDATE " & tableRef & " SET GGErfuellt = 0"
                        sSQL &= " WHERE " & sWhere
                        Man.MainDevice.GenericConnection.ExecuteNonQuery(sSQL)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Logs to the class's Errors object. The document is not rejected here.
            LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' For each normal trade BOM position, this recalculates the parent base quantity from its
    ''' components and then checks each component, recursively, against factor times parent
    ''' quantity. It stops at the first failing component and returns True only if none failed. An
    ''' exception returns False.
    ''' </summary>
    Private Function validateAbfBelegStuecklistenMenge(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As Boolean
        Try
            Dim validationError As Boolean = False

            For Each pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition In beleg.Positionen

                If validationError Then Exit For

                If pos.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Normalposition Then

                    If pos.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handelsstuecklistenartikel Then

                        ' Components must all imply the same parent quantity. For example, A with
                        ' factor 2 and base 10 and B with factor 5 and base 25 both imply 5, so
                        ' the parent base quantity becomes 5. Inconsistent components throw in the
                        ' helper, and the exception is logged here. The component check below
                        ' still runs against the unchanged parent quantity.
                        Try 'ermittle menge des parents
                            Dim menge As Decimal = 0D
                            menge = calculateHandelsStuecklistenMenge(pos.Stueckliste)
                            If pos.MengeBasis <> menge Then
                                pos.MengeBasis = menge
                                ' The quantity is refreshed only when the base quantity actually
                                ' changed. The base quantity's decimal places are passed along
                                ' with it.
                                pos.RefreshMenge(True, pos.MengeBasisNks)
                            End If
                        Catch ex As Exception
                            LogError(ex, Errors)
                        End Try

                        For Each stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In pos.Stueckliste

                            If validationError Then Exit For
                            Dim text As String = ""
                            text = String.Format("Pos.{0}: Methode '{1}' für Stueckliste '{2}' St.-Element '{3}' (St.-Typ '{4}') aufgerufen. Menge: {5}, MengeFaktor: {6} ", _
                                                    pos.Positionsnummer, _
                                                    [TypeName](Me) & "::validateAbfBelegStuecklistenMenge", _
                                                    pos.Artikelnummer, stueck.Artikelnummer, stueck.Stuecklistentyp, stueck.MengeBasis, _
                                                    stueck.MengeFaktor)
                            Debug.Print(text)

                            ' The component check uses the base quantity as corrected above, so
                            ' with parent 5 the components A (2×5=10) and B (5×5=25) pass.
                            If Not (Me.validateAbfBelegStuecklistenMengeSub(stueck, pos.MengeBasis)) Then
                                validationError = True
                            End If
                        Next
                    End If
                End If
            Next

            Return Not validationError

        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Checks one component against factor × parentMenge and, for nested trade BOMs, checks its
    ''' children against the component's own base quantity. Each mismatch appends error 25020 to
    ''' Errors and makes the result False.
    ''' </summary>
    Private Function validateAbfBelegStuecklistenMengeSub(ByVal stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, _
                                                          ByVal parentMenge As Decimal) As Boolean

        Try
            Dim validationError As Boolean = False

            Dim stuecklistenMenge As Decimal = 0
            ' The expected quantity uses exact decimal multiplication. For example, factor 3 and
            ' parent 4 give 12, so a base quantity of 10 fails.
            stuecklistenMenge = stueck.MengeFaktor * parentMenge

            If stueck.MengeBasis <> stuecklistenMenge Then
                Dim msg As String
                validationError = True
                msg = String.Format(My.Resources.errStuecklistenmengeX0IstUngueltigX1X2X3, _
                                       stueck.Artikelnummer, _
                                       stuecklistenMenge, _
                                       stueck.MengeneinheitBasis, _
                                       stueck.MengeBasis)
                msg = String.Format(My.Resources.errPosMeldung, _
                                    stueck.Parent.Positionsnummer, _
                                    msg)
                [Errors].AppendError(25020, msg)
            End If

            ' Children of a nested trade BOM are only checked when the component itself passed.
            ' After a mismatch the loop exits at once, and the first failing child stops the rest.
            If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handelsstuecklistenartikel Then
                For Each substueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In stueck.Stuecklisten
                    If validationError Then Exit For
                    If Not (Me.validateAbfBelegStuecklistenMengeSub(substueck, stueck.MengeBasis)) Then
                        validationError = True
                    End If
                Next
            End If
            Return Not validationError

        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Derives the parent quantity that a component list implies: each component contributes its
    ''' own implied parent quantity, and all must agree. An empty list returns 0. The first
    ''' disagreeing value throws OfficeLineException.
    ''' </summary>
    Private Function calculateHandelsStuecklistenMenge(ByVal stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStuecklisteCollection) As [Decimal]

        Try
            Dim stuecklistenMenge As [Decimal] = 0D, mengeSub As [Decimal] = 0D
            Dim firstEntry As Boolean = True
            For Each stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste In stueckliste
                ' ermittle menge des childs
                If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handelsstuecklistenartikel Then
                    ' A nested trade BOM first gets its base quantity recomputed from its own
                    ' children and overwritten. Dividing by its factor then turns that into parent
                    ' units. For example, children implying 6 with factor 2 set base 6 and
                    ' contribute 3. A factor of 0 leaves the value undivided.
                    mengeSub = calculateHandelsStuecklistenMenge(stueck.Stuecklisten)
                    If mengeSub <> stueck.MengeBasis Then stueck.MengeBasis = mengeSub
                    If stueck.MengeFaktor <> 0D Then mengeSub = [Decimal].Divide(mengeSub, stueck.MengeFaktor)
                Else
                    mengeSub = calculateHandelsStuecklistenMengeStueck(stueck)
                End If
                If firstEntry Then
                    stuecklistenMenge = mengeSub
                    firstEntry = False
                Else
                    ' Comparison is exact, so 2.5 and 2.50 agree but 2.49 and 2.5 throw with this
                    ' component's article number.
                    If Not [Decimal].Equals(mengeSub, stuecklistenMenge) Then
                        Dim errtext As String
                        errtext = String.Format(My.Resources.errMengeFuerStuecklistenartikelX0Ungueltig, stueck.Artikelnummer)
                        errtext = String.Format(My.Resources.errPosMeldung, _
                                                stueck.Parent.Positionsnummer, _
                                                errtext)
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(errtext)
                    End If
                End If
            Next
            Return stuecklistenMenge

        Catch ex As Exception
            ' Rethrown unchanged so that validateAbfBelegStuecklistenMenge can log the message and
            ' carry on with the component checks.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Gives the parent quantity implied by one component: base quantity divided by factor, for
    ''' example 10 / 2 = 5. A factor of 0 throws OfficeLineException instead of dividing. A nested
    ''' trade BOM is resolved through its children.
    ''' </summary>
    Private Function calculateHandelsStuecklistenMengeStueck(ByVal stueck As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste) As [Decimal]

        Try
            Dim stuecklistenMenge As [Decimal] = 0D
            If stueck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handelsstuecklistenartikel Then
                stuecklistenMenge = calculateHandelsStuecklistenMenge(stueck.Stuecklisten)
            Else
                If (stueck.MengeFaktor) <> 0D Then
                    stuecklistenMenge = [Decimal].Divide(stueck.MengeBasis, stueck.MengeFaktor)
                Else
                    Dim errtext As String
                    errtext = String.Format(My.Resources.errMengenfaktorFuerStuecklistenartikelX0Ungueltig, stueck.Artikelnummer)
                    errtext = String.Format(My.Resources.errPosMeldung, _
                                            stueck.Parent.Positionsnummer, _
                                            errtext)
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(errtext)
                End If
            End If
            Return stuecklistenMenge
        Catch ex As Exception
            Throw
        End Try

    End Function


End Class
