' Shared routines that load and store load carriers (Ladungstraeger) and layer separators
' (Lagentrenner) for palettes, and the per-document carrier containers. On the load side, a reader
' helper runs a SqlPaletten select on the mandant's main device connection, and data2Object maps
' each row into a new Ladungstraeger. A row whose Typ is Ladungstraeger replaces
' palette.Ladungstraeger, and any other row is appended to palette.Lagentrenner. Most Save
' overloads first run a delete command for the given typ and then issue one save command per
' carrier. The print-job and tracking-event overloads skip the delete. No state is kept between
' calls; the mandant, palette and context object are passed in each time.
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports Renlarex.OfficeLine.Wawi.BelegBasic.ExtensionMethods
Imports Renlarex.OfficeLine.Data

Public Class LadungstraegerBaseDataProvider

    ''' <summary>
    ''' Copies the load carrier named in a production order's USER_CyrerenPalette column onto the
    ''' palette. Each early exit leaves palette.Ladungstraeger unchanged.
    ''' </summary>
    Public Shared Sub InitLadungstraegerCyreren(ByVal mandant As Renlarex.OfficeLine.Engine.Mandant, ByVal belId As Integer, ByVal palette As Palette)
        ' A BelID of 0 addresses no production order, so the method returns before touching the
        ' database.
        If (belId = 0) Then
            Exit Sub
        End If
        '  neu ab ver2340:
        'serchen nach der spalte in der db (Cyreren kann mehrere mandanten machen aber es ist nicht immmer der selbe, drum suchen wir in der aktuellen mandantendb, ob es die spalte "USER_CyrerenPalette" gibt. ansonst FALSE
        If Not belnetor.Shared.Data.Data.DataSchemaHelper.ColumnExists(belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealConnection(mandant.MainDevice), belnetor.Sage100.Integration.Data.GenericDeviceDapper.RealTransaction(mandant.MainDevice), "ELBELORPpsFaBelege", "USER_CyrerenPalette") Then
            Exit Sub
        End If

        ' Reads the article number stored on the production order row, filtered by mandant and
        ' BelID. If it comes back empty or whitespace, no carrier is assigned.
        Dim strLadungstraegerArtikelnummer As String = mandant.MainDevice.Lookup.GetString("USER_CyrerenPalette", "ELBELORPpsFaBelege", "Mandant = " & mandant.Id & " and BelID = " & belId)
        If (String.IsNullOrWhiteSpace(strLadungstraegerArtikelnummer) = True) Then
            Exit Sub
        End If

        ' Resolves the article number to a carrier Kennzeichen in abaLadungstraeger. Single quotes
        ' are doubled so the value stays inside the SQL literal; for example, AB'1 is written as
        ' 'AB''1'.
        Dim strLadungstraegerKenn As String = mandant.MainDevice.Lookup.GetString("Ladungstraeger", "abaLadungstraeger", "Mandant = " & mandant.Id & " and Artikelnummer = '" & strLadungstraegerArtikelnummer.Replace("'", "''") & "'")
        If (String.IsNullOrWhiteSpace(strLadungstraegerKenn) = True) Then
            Exit Sub
        End If

        Dim lt As Ladungstraeger = GetLadungstraeger(mandant, strLadungstraegerKenn, Ladungstraegertyp.Ladungstraeger)
        If (Not lt Is Nothing) Then
            palette.Ladungstraeger = lt
        End If
    End Sub

    ''' <summary>
    ''' gets a ladungstraeger, IF the Ladungstraeger does not exist yet it is created (ready for insertion)
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="kennzeichen"></param>
    ''' <param name="typ"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal kennzeichen As String, ByVal typ As Ladungstraegertyp) As Ladungstraeger
        ' A null or empty Kennzeichen returns Nothing without any database access.
        If String.IsNullOrEmpty(kennzeichen) Then Return Nothing

        ' The carrier is built with no owning palette (the third constructor argument is Nothing)
        ' and filled from the database. If no row matches, the exception from LoadLadungstraeger
        ' propagates and no instance is returned.
        Dim l As New Ladungstraeger(man, typ, Nothing)
        LoadLadungstraeger(man, l, kennzeichen, typ)

        Return l
    End Function

    ''' <summary>
    ''' load the a existing Ladungstrager from the database
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="lt"></param>
    ''' <param name="kennzeichen"></param>
    ''' <param name="typ"></param>
    ''' <remarks></remarks>
    Friend Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, lt As Ladungstraeger, kennzeichen As String, typ As Ladungstraegertyp)
        ' The reader starts as Nothing so the Finally block can dispose it conditionally, even
        ' when opening the reader itself throws.
        Dim rs As IGenericReader = Nothing
        Try
            rs = getLadungstraegerReader(man, kennzeichen, typ)
            ' Only the first row is mapped; any further rows for the same Kennzeichen and typ are
            ' ignored.
            If rs.Read() = True Then
                data2Object(man, lt, rs)
            Else

                ' The message is built from the resource format string, the localized object name
                ' and the Kennzeichen that was not found.
                Throw New ApplicationException(String.Format(My.Resources.ErrorObjectInit, My.Resources.Ladungstrager, kennzeichen))
            End If

        Catch
            Throw
        Finally
            ' Disposal runs on success and after the rethrow alike, so the reader never outlives
            ' this call.
            rs?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads every carrier row the select returns for the palette. The list is not cleared first,
    ''' so calling this twice appends the separators again.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, typ As Ladungstraegertyp)
        Dim rs As IGenericReader = Nothing
        Try
            rs = getLadungstraegerReader(man, palette, typ)

            Do While rs.Read()
                Dim l As New Ladungstraeger(man, typ, palette)
                data2Object(man, l, rs)
                ' The branch uses the Typ read from the row by data2Object, not the typ argument.
                ' The argument only shapes the select and the constructor.
                If l.Typ = Ladungstraegertyp.Ladungstraeger Then
                    ' Each Ladungstraeger row overwrites the previous one, so if several are
                    ' returned the last row read wins.
                    palette.Ladungstraeger = l
                Else
                    palette.Lagentrenner.Add(l)
                End If
            Loop

        Catch
            Throw
        Finally
            rs?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Position level: the BelID comes from the position's parent document handle, and the
    ''' parts-list ID is 0 to mark that no parts-list line is involved.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, typ As Ladungstraegertyp)
        LoadLadungstraeger(man, palette, belPos.Parent.Handle, belPos.Handle, 0, belPos.Erfassungsart, typ)
    End Sub

    ''' <summary>
    ''' Parts-list level: Parent.Parent is the document, PositionsHandle names the position and the
    ''' list's own Handle is the third key.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, typ As Ladungstraegertyp)
        LoadLadungstraeger(man, palette, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart, typ)
    End Sub

    ''' <summary>
    ''' Shared worker for the position and parts-list overloads. The key values and the
    ''' Erfassungsart go straight to the select, and rows are distributed as in the palette-only
    ''' overload.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, belId As Integer, belPosId As Integer, belPosStId As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, typ As Ladungstraegertyp)
        Dim rs As IGenericReader = Nothing
        Try
            rs = getLadungstraegerReader(man, palette, belId, belPosId, belPosStId, erfassungsart, typ)

            Do While rs.Read()
                Dim l As New Ladungstraeger(man, typ, palette)
                data2Object(man, l, rs)
                If l.Typ = Ladungstraegertyp.Ladungstraeger Then
                    palette.Ladungstraeger = l
                Else
                    palette.Lagentrenner.Add(l)
                End If
            Loop

        Catch
            Throw
        Finally
            rs?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Document-level variant; rows are distributed onto the palette in the same way as in the
    ''' other LoadLadungstraeger overloads.
    ''' </summary>
    Public Shared Sub LoadLadungstraeger(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, typ As Ladungstraegertyp)
        Dim rs As IGenericReader = Nothing
        Try
            rs = getLadungstraegerReader(man, palette, beleg, typ)  '104880

            Do While rs.Read()
                Dim l As New Ladungstraeger(man, typ, palette)
                data2Object(man, l, rs)
                If l.Typ = Ladungstraegertyp.Ladungstraeger Then
                    palette.Ladungstraeger = l
                Else
                    palette.Lagentrenner.Add(l)
                End If
            Loop

        Catch
            Throw
        Finally
            rs?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a document's carrier container. Master data comes from LadungstraegerDataProvider
    ''' or LagentrennerDataProvider according to the row's Typ, and the row's quantities and cause
    ''' then overwrite the loaded values.
    ''' </summary>
    Public Shared Sub LoadBelegLadungstraegerContainer(man As Renlarex.OfficeLine.Engine.Mandant, ltContainer As LadungstraegerContainer, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)     '104880
        Dim rs As IGenericReader = Nothing
        Try
            rs = GetBelegLadungstraegerContainerReader(man, beleg)

            Do While rs.Read()
                Dim lt As Ladungstraeger = Nothing
                ' The Int16 column is assigned to the enum, so a stored value matching neither
                ' branch below leaves lt as Nothing and the row is skipped.
                Dim ltTyp As Ladungstraegertyp = rs.GetInt16("Typ")
                If ltTyp = Ladungstraegertyp.Ladungstraeger Then
                    ' 104880
                    lt = LadungstraegerDataProvider.GetLadungstraeger(man, rs.GetString("Ladungstraeger"))
                ElseIf ltTyp = Ladungstraegertyp.Lagentrenner Then
                    ' 52501
                    lt = LagentrennerDataProvider.GetLagentrenner(man, rs.GetString("Ladungstraeger"))
                End If
                ' lt is also Nothing when the provider finds no carrier for the stored
                ' Kennzeichen. Such rows contribute nothing to the container.
                If lt IsNot Nothing Then
                    lt.Berechnungsart = rs.GetInt16("Berechnungsart")
                    lt.Anzahl = rs.GetInt32("Anzahl")
                    lt.AnzahlFaktor = rs.GetInt32("AnzahlFaktor")
                    lt.Verursacher = rs.GetInt16("Verursacher")
                    ' The stored Verursacher picks the bucket. Lieferant and Rueckgabe have their
                    ' own lists, and every other value, including Auto, goes to LtAuto.
                    If lt.Verursacher = AbfLadungstraegerVerursacher.Lieferant Then
                        ltContainer.LtLief.Merge(lt) '103715
                    ElseIf lt.Verursacher = AbfLadungstraegerVerursacher.Rueckgabe Then
                        ltContainer.LtRueck.Merge(lt) '103715
                    Else                                                                     'Eigentlich ===AbfLadungstraegerVerursacher.Auto)
                        ltContainer.LtAuto.Merge(lt) '103715
                    End If
                End If
            Loop

        Catch
            Throw
        Finally
            rs?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Handheld-device (MDE) variant, keyed by document ID, session and machine number. Every row
    ''' is treated as a Ladungstraeger, because no Typ column is consulted.
    ''' </summary>
    Public Shared Sub LoadMdeBelegLadungstraegerContainer(man As Renlarex.OfficeLine.Engine.Mandant, ltContainer As LadungstraegerContainer, mdeBelId As Long, sessionId As Integer, maschinenNr As String)
        Dim rs As IGenericReader = Nothing
        Try
            rs = GetMdeBelegLadungstraegerContainerReader(man, mdeBelId, sessionId, maschinenNr)

            Do While rs.Read()
                Dim lt As Ladungstraeger = Nothing
                ' Only Anzahl and Verursacher are taken from the row; Berechnungsart and
                ' AnzahlFaktor keep the values delivered by the provider.
                lt = LadungstraegerDataProvider.GetLadungstraeger(man, rs.GetString("Ladungstraeger"))
                If lt IsNot Nothing Then
                    lt.Anzahl = rs.GetInt32("Anzahl")
                    lt.Verursacher = rs.GetInt16("Verursacher")
                    ' Uses the same bucket rule as LoadBelegLadungstraegerContainer: anything
                    ' other than Lieferant or Rueckgabe lands in LtAuto.
                    If lt.Verursacher = AbfLadungstraegerVerursacher.Lieferant Then
                        '103715
                        ltContainer.LtLief.Merge(lt)

                    ElseIf lt.Verursacher = AbfLadungstraegerVerursacher.Rueckgabe Then
                        '103715
                        ltContainer.LtRueck.Merge(lt)
                    Else                                                                     'Eigentlich ===AbfLadungstraegerVerursacher.Auto)
                        '103715
                        ltContainer.LtAuto.Merge(lt)
                    End If
                End If
            Loop

        Catch
            Throw
        Finally
            rs?.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Saves all Ladungstraeger in the container  (Auto, Lief, Rück)
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="ltContainer"></param>
    ''' <param name="beleg"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveBelegLadungstraegerContainer(man As Renlarex.OfficeLine.Engine.Mandant, ltContainer As LadungstraegerContainer, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        ' 104880
        Dim cmd As IGenericCommand = Nothing

        ' All stored container rows for the document are deleted before the three lists are
        ' written back, so the table ends up mirroring the container. The delete must come first,
        ' or the re-inserted rows would sit next to the old ones.
        SqlPaletten.BelegLadungstraegerContainerDeleteCommand(man, beleg).ExecuteNonQuery()

        Dim ltCol As LadungstraegerCollection = ltContainer.GetLadungstraegerCol(man, AbfLadungstraegerVerursacher.Auto)
        Dim lt As Ladungstraeger


        ' Rows are written in the order Auto, Lief, Rueck, with one save command per carrier.
        For Each lt In ltContainer.LtAuto
            cmd = SqlPaletten.BelegLadungstraegerContainerSaveCommand(man, beleg, lt)
            cmd.ExecuteNonQuery()
        Next
        For Each lt In ltContainer.LtLief
            cmd = SqlPaletten.BelegLadungstraegerContainerSaveCommand(man, beleg, lt)
            cmd.ExecuteNonQuery()
        Next
        For Each lt In ltContainer.LtRueck
            cmd = SqlPaletten.BelegLadungstraegerContainerSaveCommand(man, beleg, lt)
            cmd.ExecuteNonQuery()
        Next

    End Sub

    ''' <summary>
    ''' Saves all Ladungstraeger in the (Auto, Lief, Rück) wird zurzeit nicht benötigt 
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="ltContainer"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveMdeBelegLadungstraegerContainer(man As Renlarex.OfficeLine.Engine.Mandant, ltContainer As LadungstraegerContainer, mdeBelId As Long, sessionId As Integer, maschinenNr As String)
        ' 104880
        Dim cmd As IGenericCommand = Nothing

        ' Uses the same delete-then-rewrite order as the document container, keyed by MDE document
        ' ID, session ID and machine number.
        SqlPaletten.MdeBelegLadungstraegerContainerDeleteCommand(man, mdeBelId, sessionId, maschinenNr).ExecuteNonQuery()


        Dim lt As Ladungstraeger
        For Each lt In ltContainer.LtAuto
            cmd = SqlPaletten.MdeBelegLadungstraegerContainerSaveCommand(man, mdeBelId, sessionId, maschinenNr, lt)
            cmd.ExecuteNonQuery()
        Next
        For Each lt In ltContainer.LtLief
            cmd = SqlPaletten.MdeBelegLadungstraegerContainerSaveCommand(man, mdeBelId, sessionId, maschinenNr, lt)
            cmd.ExecuteNonQuery()
        Next
        'v8 Neu: Rückgabe berücksichtigen!
        For Each lt In ltContainer.LtRueck
            cmd = SqlPaletten.MdeBelegLadungstraegerContainerSaveCommand(man, mdeBelId, sessionId, maschinenNr, lt)
            cmd.ExecuteNonQuery()
        Next

    End Sub

    '''''105208
    Friend Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, typ As Ladungstraegertyp)   '105208
        ' The delete for this typ runs before anything is saved. It executes even when the method
        ' exits early below.
        Dim cmd As IGenericCommand = Nothing

        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, typ)
        cmd.ExecuteNonQuery()

        ' typ selects between the single carrier and the separator list. When the relevant slot is
        ' Nothing, the method exits after the delete, so saving a palette without a carrier
        ' removes its stored rows of that type.
        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            ' Each separator in the list produces its own save command.
            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Print-job variant: it runs no delete step, and only the save commands carry the print job ID
    ''' and its sub ID.
    ''' </summary>
    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, druckJobId As Integer, druckJobIdSubID As Integer, typ As Ladungstraegertyp)   '105208
        Dim cmd As IGenericCommand = Nothing

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, druckJobId, druckJobIdSubID)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, druckJobId, druckJobIdSubID)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, belpos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, typ As Ladungstraegertyp)   '105208
        Dim cmd As IGenericCommand = Nothing

        ' Position-level save: the parts-list handle is 0, matching the key used by the
        ' position-level load.
        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, belpos, 0, typ)
        cmd.ExecuteNonQuery()

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, belpos, 0)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, belpos, 0)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, typ As Ladungstraegertyp)   '105208
        Dim cmd As IGenericCommand = Nothing

        ' Parts-list save: the position comes from stueckliste.Parent and the parts-list line from
        ' its Handle, in the same key shape as the parts-list load.
        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, stueckliste.Parent, stueckliste.Handle, typ)
        cmd.ExecuteNonQuery()

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, stueckliste.Parent, stueckliste.Handle)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, stueckliste.Parent, stueckliste.Handle)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Document-level save: the delete-then-save order and the early exits follow the palette-only
    ''' overload.
    ''' </summary>
    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, typ As Ladungstraegertyp)   '105208
        Dim cmd As IGenericCommand = Nothing

        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, beleg, typ)
        cmd.ExecuteNonQuery()

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, beleg)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, beleg)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tracking-event variant: like the print-job overload, it performs no delete before saving.
    ''' </summary>
    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, trackingEvent As TrackingEvent, typ As Ladungstraegertyp)
        Dim cmd As IGenericCommand = Nothing

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, trackingEvent)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, trackingEvent)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Production feedback variant: it deletes stale rows for the feedback and typ, then saves,
    ''' following the same early-exit rules.
    ''' </summary>
    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, typ As Ladungstraegertyp)
        Dim cmd As IGenericCommand = Nothing

        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, rueckmeldung, typ)
        cmd.ExecuteNonQuery()

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, rueckmeldung)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, rueckmeldung)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Storage-bin posting variant, keyed by the LagerplatzBuchung, with the same delete-then-save
    ''' sequence.
    ''' </summary>
    Public Shared Sub Save(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, lagerBuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung, typ As Ladungstraegertyp)
        Dim cmd As IGenericCommand = Nothing

        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommand(man, palette, lagerBuchung, typ)
        cmd.ExecuteNonQuery()

        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub

            cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, palette.Ladungstraeger, lagerBuchung)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub

            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommand(man, palette, l, lagerBuchung)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub
    
    ''' <summary>
    ''' Achtung: Wird direkt auf abaLadungstraeger / abaLadungstraegerOutboundIDs und BC3 geschrieben
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="palette"></param>
    ''' <param name="zaehllisteId"></param>
    ''' <param name="position"></param>
    ''' <param name="typ"></param>
    ''' <remarks></remarks>
    Public Shared Sub SaveInventur(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, zaehllisteId As Integer, position As Integer, typ As Ladungstraegertyp)
        ' A missing palette ends the call before any command is built, unlike the other Save
        ' overloads, which dereference palette directly.
        If palette Is Nothing Then Exit Sub

        Dim cmd As IGenericCommand = Nothing

        ' The stale-row delete for stock counts is keyed by count list ID and position. Like the
        ' other overloads, it runs before the Nothing checks below.
        cmd = SqlPaletten.PaletteLadungstraegerDeleteNotExistingCommandInventur(man, palette, zaehllisteId, position, typ)
        cmd.ExecuteNonQuery()
        If typ = Ladungstraegertyp.Ladungstraeger Then
            If palette.Ladungstraeger Is Nothing Then Exit Sub
            cmd = SqlPaletten.PaletteLadungstraegerSaveCommandInventur(man, palette, palette.Ladungstraeger, zaehllisteId, position)
            cmd.ExecuteNonQuery()
        Else
            If palette.Lagentrenner Is Nothing Then Exit Sub
            For Each l As Ladungstraeger In palette.Lagentrenner
                cmd = SqlPaletten.PaletteLadungstraegerSaveCommandInventur(man, palette, l, zaehllisteId, position)
                cmd.ExecuteNonQuery()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each reader helper executes its select on the main device's generic connection and hands the
    ''' open reader to the caller, which must dispose it.
    ''' </summary>
    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, ladungstraegerKennzeichen As String, typ As Ladungstraegertyp) As IGenericReader
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.LadungstraegerSelect(man, ladungstraegerKennzeichen, typ))
    End Function

    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, typ As Ladungstraegertyp) As IGenericReader
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.LadungstraegerSelect(man, palette, typ))
    End Function

    ''' <summary>
    ''' Derives the same position-level keys as the matching LoadLadungstraeger overload, with
    ''' parts-list ID 0.
    ''' </summary>
    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, typ As Ladungstraegertyp) As IGenericReader
        Return getLadungstraegerReader(man, palette, belPos.Parent.Handle, belPos.Handle, 0, belPos.Erfassungsart, typ)
    End Function

    ''' <summary>
    ''' Derives the same parts-list keys as the matching LoadLadungstraeger overload: document from
    ''' Parent.Parent, then position and list handle.
    ''' </summary>
    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, stueckliste As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste, typ As Ladungstraegertyp) As IGenericReader
        Return getLadungstraegerReader(man, palette, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart, typ)
    End Function

    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, belId As Integer, belPosId As Integer, belPosStId As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, typ As Ladungstraegertyp) As IGenericReader
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.LadungstraegerSelect(man, palette, belId, belPosId, belPosStId, erfassungsart, typ))
    End Function
    '105366
    Friend Shared Function getLadungstraegerReader(man As Renlarex.OfficeLine.Engine.Mandant, palette As Palette, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, typ As Ladungstraegertyp) As IGenericReader
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.LadungstraegerSelect(man, palette, beleg, typ))
    End Function

    ''' <summary>
    ''' Beleg-Level
    ''' v7 104880
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="beleg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetBelegLadungstraegerContainerReader(man As Renlarex.OfficeLine.Engine.Mandant, beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As IGenericReader
        ' The reader returned here feeds LoadBelegLadungstraegerContainer, which reads Typ,
        ' Ladungstraeger, Berechnungsart, Anzahl, AnzahlFaktor and Verursacher from it.
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.BelegLadungstraegerContainerSelect(man, beleg))
    End Function

    Friend Shared Function GetMdeBelegLadungstraegerContainerReader(man As Renlarex.OfficeLine.Engine.Mandant, mdeBelId As Long, sessionId As Integer, maschinenNr As String) As IGenericReader
        ' The reader returned here feeds LoadMdeBelegLadungstraegerContainer, which reads
        ' Ladungstraeger, Anzahl and Verursacher from it.
        Return man.MainDevice.GenericConnection.ExecuteReader(SqlPaletten.MdeBelegLadungstraegerContainerSelect(man, mdeBelId, sessionId, maschinenNr))
    End Function

    ''' <summary>
    ''' Maps one reader row onto an existing carrier. Columns read without a Contains check must be
    ''' present in every select passed in; the checked ones are optional and keep the object's prior
    ''' value when absent.
    ''' </summary>
    Friend Shared Sub data2Object(man As Renlarex.OfficeLine.Engine.Mandant, ladungstraeger As Ladungstraeger, rs As Renlarex.OfficeLine.Data.IGenericReader)

        Try
            ' The Int16 column is assigned straight to the enum property, so any stored number is
            ' accepted without validation.
            ladungstraeger.Typ = rs.GetInt16("Typ")
            ladungstraeger.Kennzeichen = rs.GetString("Ladungstraeger")
            If rs.Contains("Berechnungsart") Then
                ladungstraeger.Berechnungsart = rs.GetInt16("Berechnungsart")
            End If
            If rs.Contains("Anzahl") Then
                ladungstraeger.Anzahl = rs.GetInt32("Anzahl")
            End If
            If rs.Contains("AnzahlFaktor") Then
                ladungstraeger.AnzahlFaktor = rs.GetInt32("AnzahlFaktor")
            End If
            ' These descriptive and dimension columns are read unconditionally, which makes them
            ' required in every select used with this method.
            ladungstraeger.Bezeichnung = rs.GetString("Bezeichnung")
            ladungstraeger.Matchcode = rs.GetString("Matchcode")
            ladungstraeger.Laenge = rs.GetDecimal("Laenge")
            ladungstraeger.Breite = rs.GetDecimal("Breite")
            ladungstraeger.Hoehe = rs.GetDecimal("Hoehe")
            ladungstraeger.WandHoehe = rs.GetDecimal("WandHoehe")
            ladungstraeger.Gewicht = rs.GetDecimal("Gewicht")
            ladungstraeger.GewichtsFaktor = rs.GetDecimal("Gewichtsfaktor")
            ladungstraeger.Artikelnummer = rs.GetString("Artikelnummer")
            ladungstraeger.Lademeter = rs.GetDecimal("Lademeter")
            ' 59488
            If rs.Contains("IstMDE") Then
                ladungstraeger.IstMde = rs.GetDBBoolean("IstMDE")
            Else
                ladungstraeger.IstMde = False
            End If

            'Abschnitt: UserProperties
            For Each userDef As Renlarex.OfficeLine.Engine.UserDefinedField In ladungstraeger.UserProperties
                If rs.Contains(userDef.Name) Then
                    userDef.Value = rs(userDef.Name)
                End If
            Next

        Catch ex As Exception
            ' The exception is rethrown unchanged, so the caller's Finally block still disposes
            ' the reader.
            Throw
        End Try
    End Sub
End Class
