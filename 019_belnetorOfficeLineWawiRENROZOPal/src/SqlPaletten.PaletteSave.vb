' Builds the SQL text and parameterised commands that read and write palettes and their related
' rows: collis, Chargen, serial numbers, Ladungsträger containers, child palettes, document links,
' inventory and print rows. The select builders write key values straight into the SQL text and
' return either a string or, for Ladungsträger, a command. The save builders share one pattern.
' The column list and the matching parameter list both come from the same insert template, and the
' parameters are then added by the paletteFillCommand helpers. Most save builders wrap the insert
' in an IF NOT EXISTS … ELSE UPDATE batch keyed on the palette and its owning record. The
' tracking, BelegPosition, inventory and tracer builders only insert.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports belnetor.OfficeLine.Integration.Print
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Wawi.Verleihung
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen

Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine


Partial Public Class SqlPaletten

#Region "Sql Select Commands"

#Region "Collis, Chargen, Ladungsträger, Container"

  ''' <summary>
  ''' Reads serial-number rows for one palette position inside a production feedback, filtering by
  ''' the feedback's RueckmeldungsHandle together with the position's Versandeinheit, BelegJahr and
  ''' StID. All values go straight into the SQL text rather than into parameters. READUNCOMMITTED
  ''' reads without shared locks, so uncommitted rows of other transactions can appear.
  ''' </summary>
  Public Overloads Shared Function SerienNrnSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_PPS)
    sb.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungID = {1} AND Versandeinheit = {2} AND BelegJahr = {3} AND StId = {4}",
                    man.Id,
                    rueckmeldung.RueckmeldungsHandle,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID)
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Inventory counterpart of SerienNrnSelect. It narrows the serial-number rows by count list and
  ''' list position instead of by a feedback, plus the same three palette-position key values.
  ''' </summary>
  Public Shared Function SerienNrnSelectInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal zaehllisteid As Integer, ByVal position As Integer) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSSERIENNR_IV)
    sb.AppendFormat(" WHERE Mandant = {0} AND ZaehllisteId = {1} AND Position = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5}",
                    man.Id,
                    zaehllisteid,
                    position,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID)
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Reads the collis of a palette position with no link to a document. ORDER BY ColliID makes
  ''' callers receive them in a stable order.
  ''' </summary>
  Public Shared Function CollisSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLIS)
    '
    sb.AppendFormat(" WHERE Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2} AND StId = {3}",
                    man.Id,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID)
    '
    sb.Append(" ORDER BY ColliID")
    '
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Document-position variant. The document id comes from the position's Parent and 0 is passed as
  ''' the parts-list id. That 0 only reaches the SQL when Erfassungsart is Stueckliste.
  ''' </summary>
  Public Shared Function CollisSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belegPosition As BelegPosition) As String
    Return CollisSelect(man, palettePos, belegPosition.Parent.Handle, belegPosition.Handle, 0, belegPosition.Erfassungsart)
  End Function

  ''' <summary>
  ''' Parts-list variant. The document id is two Parent levels up, PositionsHandle gives the
  ''' position id and the parts-list row's own Handle becomes the BelPosStId filter.
  ''' </summary>
  Public Shared Function CollisSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal stueckliste As BelegStueckliste) As String
    Return CollisSelect(man, palettePos, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
  End Function

  ''' <summary>
  ''' Shared builder for document-linked collis. Einkauf reads the EK table and every other
  ''' Erfassungsart reads the VK table. Example: Erfassungsart Stueckliste with belId 10, belPosId 5
  ''' and belPosStId 3 selects from the VK table and ends the filter with "AND BelPosStId = 3". For
  ''' Einkauf the belPosStId argument is ignored.
  ''' </summary>
  Public Shared Function CollisSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
    Dim sb As New Text.StringBuilder
    If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLIS_EK)
    Else
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLIS_VK)
    End If
    '
    sb.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5}",
                    man.Id,
                    belId,
                    belPosId,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID)
    '
    If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then
      sb.AppendFormat(" AND BelPosStId = {0}",
                      belPosStId)
    End If
    '
    sb.Append(" ORDER BY ColliID")
    '
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Reads the Chargen of one colli on a palette position with no document link, keyed by the
  ''' position's three key values plus ColliId. Unlike CollisSelect it adds no ORDER BY, so row
  ''' order is left to the server.
  ''' </summary>
  Public Shared Function ColliChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal colli As Integration.Colli) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLISCHARGEN)
    '
    sb.AppendFormat(" WHERE Mandant = {0} AND Versandeinheit = {1} AND BelegJahr = {2} AND StId = {3} AND ColliId = {4}",
                    man.Id,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID,
                    colli.ColliId)
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Delegates to the full overload with the document and position handles and 0 as the parts-list
  ''' id, mirroring the CollisSelect overloads.
  ''' </summary>
  Public Shared Function ColliChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal colli As Integration.Colli, ByVal belegPosition As BelegPosition) As String
    Return ColliChargenSelect(man, palettePos, colli, belegPosition.Parent.Handle, belegPosition.Handle, 0, belegPosition.Erfassungsart)
  End Function

  ''' <summary>
  ''' Delegates with the parts-list's grandparent handle as document id, PositionsHandle as position
  ''' id and its own Handle as the parts-list id.
  ''' </summary>
  Public Shared Function ColliChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal colli As Integration.Colli, ByVal stueckliste As BelegStueckliste) As String
    Return ColliChargenSelect(man, palettePos, colli, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart)
  End Function

  ''' <summary>
  ''' Same table split and optional BelPosStId filter as the full CollisSelect overload, restricted
  ''' further to one ColliId. Callers must pass the same Erfassungsart as for the colli query, or
  ''' the Chargen are read from the other side's table.
  ''' </summary>
  Public Shared Function ColliChargenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As PalettePosition, ByVal colli As Integration.Colli, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, ByVal erfassungsArt As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As String
    Dim sb As New Text.StringBuilder
    If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLISCHARGEN_EK)
    Else
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTENPOSCOLLISCHARGEN_VK)
    End If
    '
    sb.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2} AND Versandeinheit = {3} AND BelegJahr = {4} AND StId = {5} AND ColliId = {6}",
                    man.Id,
                    belId,
                    belPosId,
                    palettePos.Versandeinheit,
                    palettePos.Belegjahr,
                    palettePos.StID,
                    colli.ColliId)
    '
    If erfassungsArt = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then
      sb.AppendFormat(" AND BelPosStId = {0}",
                      belPosStId)
    End If
    '
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Unlike the other selects, the Ladungsträger builders return a ready command. This overload
  ''' supplies the document and position handles with 0 as the parts-list id, plus the requested
  ''' Ladungsträgertyp.
  ''' </summary>
  Public Shared Function LadungstraegerSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal belegposition As BelegPosition, ByVal typ As Ladungstraegertyp) As Renlarex.OfficeLine.Data.IGenericCommand
    Return LadungstraegerSelect(man, palette, belegposition.Parent.Handle, belegposition.Handle, 0, belegposition.Erfassungsart, typ)
  End Function

  ''' <summary>
  ''' Parts-list variant passing grandparent handle, PositionsHandle and the parts-list Handle.
  ''' </summary>
  Public Shared Function LadungstraegerSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal stueckliste As BelegStueckliste, ByVal typ As Ladungstraegertyp) As Renlarex.OfficeLine.Data.IGenericCommand
    Return LadungstraegerSelect(man, palette, stueckliste.Parent.Parent.Handle, stueckliste.PositionsHandle, stueckliste.Handle, stueckliste.Erfassungsart, typ)
  End Function

  ''' <summary>
  ''' Reads all Ladungsträger container rows of a whole document, with no position filter. Einkauf
  ''' uses the EK table and every other Erfassungsart uses the VK table.
  ''' </summary>
  Public Shared Function BelegLadungstraegerContainerSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As String
    Dim sb As New Text.StringBuilder
    If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_LADUNGSTRAEGER_EK)
    Else
      sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_LADUNGSTRAEGER_VK)
    End If
    sb.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}",
                    man.Id,
                    beleg.Handle)
    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Reads Ladungsträger rows captured on a mobile data entry device, identified by machine,
  ''' session and device document id. Only the machine number is a string. It is passed through
  ''' SqlStrings.ToSqlString to become a SQL literal, while the numeric ids are written as they are.
  ''' </summary>
  Public Shared Function MdeBelegLadungstraegerContainerSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBelId As Long, ByVal sessionId As Integer, ByVal maschinenNr As String) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_LADUNGSTRAEGER_MDE)
    sb.AppendFormat(" WHERE Mandant = {0}",
                    man.Id)
    '
    sb.AppendFormat(" AND (MachineID = {0})",
                    Renlarex.Core.Tools.SqlStrings.ToSqlString(maschinenNr))
    sb.AppendFormat(" AND (SessionID = {0})",
                    sessionId)
    sb.AppendFormat(" AND (MdeBelID = {0})",
                    mdeBelId)
    Return sb.ToString()
  End Function

#End Region

#Region "Paletten"

  ''' <summary>
  ''' Returns the palettes nested in the given palette, found through the VaterVersandeinheit and
  ''' VaterBelegJahr columns. ISNULL(VaterPosIndex, 0) makes rows without an index sort alongside
  ''' index 0 at the front. For example, indexes NULL, 2 and 1 come back in the order NULL, 1, 2.
  ''' </summary>
  Public Shared Function PaletteChildrenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette) As String
    Dim sb As New Text.StringBuilder
    sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", TABLE_PALETTEN)
    sb.AppendFormat(" WHERE Mandant = {0}",
                   man.Id)
    sb.AppendFormat(" AND VaterVersandeinheit = {0} AND VaterBelegJahr = {1} ORDER BY ISNULL(VaterPosIndex, 0)",
                          palette.Versandeinheit,
                          palette.Belegjahr)
    Return sb.ToString()
  End Function

#End Region

#End Region

#Region "functions für Insert und Update- Statements der einzelnen Paletten"

  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                            ByVal palette As Palette) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sb As New Text.StringBuilder

    ' The same where text is used for the existence test and for the UPDATE, so the updated row is
    ' the one whose absence would have caused the insert.
    Dim where As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                          TABLE_PALETTEN,
                          where)
    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN)
    ' The insert template is formatted twice. An empty prefix yields the column list and "@"
    ' yields the parameter list, so an entry such as {0}Mandant becomes Mandant and @Mandant and
    ' both lists stay in the same order.
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, True), ""))
    ' FreigabeStatus is added to both lists in the same position: here as a column and, two lines
    ' down, as the function call that fills it.
    sb.Append(", FreigabeStatus ")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, True), "@"))
    sb.Append(", dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")

    sb.AppendFormat(" UPDATE {0} SET  ",
                    TABLE_PALETTEN)

    ' The update assignments come from paletteSqlUpdateCommandText with the same True flag used
    ' for the insert template. The flag passed to paletteFillCommand below must match, or the SQL
    ' would refer to parameters that were never added.
    sb.Append(paletteSqlUpdateCommandText(man, palette, True))
    sb.Append(", FreigabeStatus = dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")

    sb.AppendFormat(" WHERE {0}",
                    where)
    sb.Append(" END ")

    ' All values are bound as parameters here, unlike in the select builders. paletteFillCommand
    ' adds the parameters used by the template and by the where clause.
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, True)

    Return insertCommand
  End Function

  ''' <summary>
  ''' Neuen Tracking anlegen
  ''' </summary>
  ''' <param name="man"></param>
  ''' <param name="palette"></param>
  ''' <param name="trackingEvent"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                          ByVal palette As Palette,
                                          ByVal trackingEvent As TrackingEvent) As Renlarex.OfficeLine.Data.IGenericCommand

    ' Writes a tracking snapshot of the palette. There is no existence check, so every call adds a
    ' row, tagged with the event's TrackingId.
    Dim sb As New System.Text.StringBuilder

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_TRACKING)

    ' Uses the same template and flag as the main palette save, so a tracking row holds the same
    ' columns as the main row plus TrackingId.
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, True), ""))
    sb.Append(", TrackingId")
    sb.Append(", FreigabeStatus")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, True), "@"))
    sb.Append(", @TrackingId")
    sb.Append(", dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")
    sb.Append(")")

    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)

    paletteFillCommand(man, palette, insertCommand, True)

    ' TrackingId is added after paletteFillCommand, so it does not depend on anything that helper
    ' adds.
    insertCommand.AppendInParameter("TrackingId", GetType(Integer), trackingEvent.TrackingId)

    Return insertCommand

  End Function

  ''' <summary>
  ''' Einfügeanweisung für eine Paletten-Beleg-Beziehung
  ''' </summary>
  ''' <param name="palette"></param>
  ''' <param name="belPos"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                           ByVal palette As Palette,
                                           ByVal belPos As BelegPosition,
                                           ByVal belPosStId As Integer) As Renlarex.OfficeLine.Data.IGenericCommand
    ' Plain insert of a palette-to-document-position link, with no upsert. Calling it twice for
    ' the same position adds a second link row unless the table itself rejects it.
    Dim sb As New System.Text.StringBuilder
    Dim tableName As String
    ' Einkauf links go to the EK table and every other Erfassungsart goes to the VK table, the
    ' same split as the select builders.
    If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
      tableName = TABLE_PALETTEN_EK
    Else
      tableName = TABLE_PALETTEN_VK
    End If
    sb.AppendFormat(" INSERT INTO {0} ( ",
                           tableName)

    ' The False flag selects the template variant shared by all link-table saves, and the same
    ' flag goes to paletteFillCommand below.
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", BelId")
    sb.Append(", BelPosID")
    ' BelPosStId is added to the columns, the values and the parameters under the same Stueckliste
    ' test. For any other Erfassungsart the belPosStId argument is ignored.
    If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then sb.Append(", BelPosStId")
    sb.Append(", FreigabeStatus")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @BelId")
    sb.Append(", @BelPosID")
    If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then sb.Append(", @BelPosStId")
    sb.Append(", dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")
    sb.Append(")")


    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)

    ' BelID is taken from the position's BelegHandle, unlike the select overloads, which take it
    ' from Parent.Handle.
    insertCommand.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
    insertCommand.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
    If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then insertCommand.AppendInParameter("BelPosStId", GetType(Integer), belPosStId)


    Return insertCommand
  End Function


  ''' <summary>
  ''' Upsert of a palette link to a whole document. BelPosID is always bound as 0, marking a
  ''' document-level link, and it is part of the key, so this row sits next to any position-level
  ''' links without matching them.
  ''' </summary>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                            ByVal palette As Palette,
                                            ByVal beleg As Beleg) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sb As New Text.StringBuilder

    Dim where As String
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand

    Dim tableName As String
    If beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
      tableName = TABLE_PALETTEN_EK
    Else
      tableName = TABLE_PALETTEN_VK
    End If

    ' The key is the palette plus document and position. The same text is used for the existence
    ' test and for the UPDATE.
    where = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BelId = @BelID AND BelPosID = @BelPosID"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                          tableName,
                          where)
    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    tableName)
    ' This insert lists no FreigabeStatus column, so the FreigabeStatus function is not called for
    ' document-level links.
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", BelId")
    sb.Append(", BelPosID")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @BelId")

    sb.Append(", @BelPosID")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")

    sb.AppendFormat(" UPDATE {0} SET  ",
                    tableName)

    sb.Append(paletteSqlUpdateCommandText(man, palette, False))

    sb.AppendFormat(" WHERE {0}",
                    where)
    sb.Append(" END ")

    insertCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)

    insertCommand.AppendInParameter("BelID", GetType(Integer), beleg.Handle)
    ' BelPosID is bound as a fixed 0 to give a document-level link row.
    insertCommand.AppendInParameter("BelPosID", GetType(Integer), 0)
    Return insertCommand
  End Function

  ''' <summary>
  ''' Upsert of a palette link to a picking document in the Kom table. The position id is written
  ''' into the SQL as the literal 0, both in the key and in the inserted values.
  ''' </summary>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                            ByVal palette As Palette,
                                            ByVal komBeleg As KomBeleg) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sb As New Text.StringBuilder

    Dim where As String
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand

    ' The key uses the literal BelPosID = 0, so only document-level picking links can match.
    where = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BelId = @BelID AND BelPosID = 0"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                          TABLE_PALETTEN_KOM,
                          where)
    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_KOM)
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", BelId")
    sb.Append(", BelPosID")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @BelId")

    ' Literal 0 for BelPosID, matching the key above, so a later save finds this row and updates
    ' it.
    sb.Append(", 0")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")

    sb.AppendFormat(" UPDATE {0} SET  ",
                    TABLE_PALETTEN_KOM)

    sb.Append(paletteSqlUpdateCommandText(man, palette, False))

    sb.AppendFormat(" WHERE {0}",
                    where)
    sb.Append(" END ")

    insertCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)

    ' BelID comes from the picking document's BelID property.
    insertCommand.AppendInParameter("BelID", GetType(Integer), komBeleg.BelID)
    insertCommand.AppendInParameter("BelPosID", GetType(Integer), 0)
    Return insertCommand
  End Function

  ''' <summary>
  ''' Upsert of a palette link to a stock-location booking, keyed on the palette and BuchungsId. It
  ''' has no document or position columns.
  ''' </summary>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                            ByVal palette As Palette,
                                            ByVal lagerbuchung As LagerplatzBuchung) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sb As New Text.StringBuilder

    Dim where As String
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand

    where = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BuchungsId = @BuchungsId"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                          TABLE_PALETTEN_LAGER,
                          where)
    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_LAGER)
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", BuchungsId")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @BuchungsId")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")

    sb.AppendFormat(" UPDATE {0} SET  ",
                    TABLE_PALETTEN_LAGER)

    sb.Append(paletteSqlUpdateCommandText(man, palette, False))

    sb.AppendFormat(" WHERE {0}",
                    where)
    sb.Append(" END ")

    insertCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)

    ' BuchungsId is the booking's BuchungsHandle, and it is used both in the key and in the
    ' inserted row.
    insertCommand.AppendInParameter("BuchungsId", GetType(Integer), lagerbuchung.BuchungsHandle)
    Return insertCommand
  End Function

  ''' <summary>
  ''' Upsert of a palette link to a production feedback, keyed on the palette and RueckmeldungID. It
  ''' stores IstAutoNVE both on insert and on update.
  ''' </summary>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                            ByVal palette As Palette,
                                            ByVal rueckmeldung As Rueckmeldung) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sb As New Text.StringBuilder

    Dim where As String
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand

    where = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND RueckmeldungID = @RueckmeldungID"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                          TABLE_PALETTEN_PPS,
                          where)
    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_PPS)
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", RueckmeldungID")
    sb.Append(", IstAutoNVE")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @RueckmeldungID")
    sb.Append(", @IstAutoNVE")
    sb.Append(")")
    sb.Append(" END ")

    sb.Append(" ELSE ")

    sb.Append(" BEGIN ")
    sb.AppendFormat(" UPDATE {0} SET  ",
                    TABLE_PALETTEN_PPS)

    sb.Append(paletteSqlUpdateCommandText(man, palette, False))
    ' IstAutoNVE is appended after the shared assignments so that an existing row also gets the
    ' palette's current value.
    sb.Append(", IstAutoNVE = @IstAutoNVE")

    sb.AppendFormat(" WHERE {0}",
                    where)
    sb.Append(" END ")

    insertCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)

    insertCommand.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldung.RueckmeldungsHandle)
    ' IstAutoNVE is bound as a Short parameter, converted with CShort.
    insertCommand.AppendInParameter("IstAutoNVE", GetType(Short), CShort(palette.IstAutoNVE))
    Return insertCommand
  End Function

  ''' <summary>
  ''' Clears all inventory data for one count-list position in one batch: palettes, their
  ''' Ladungsträger, positions, Chargen and serial numbers. Each DELETE repeats the same where text,
  ''' and its trailing semicolon ends the statement.
  ''' </summary>
  Public Shared Function DeletePalettenFromInventurPosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal zaehllisteID As Integer, ByVal position As Integer) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sb As New Text.StringBuilder
    Dim where As String

    where = "Mandant = @Mandant AND ZaehllisteID = @ZaehllisteID AND Position = @Position;"
    '
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTEN_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENLADUNGSTRAEGER_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOS_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOSCHARGEN_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOSSERIENNR_IV, where.ToString)

    Dim command As Renlarex.OfficeLine.Data.IGenericCommand
    command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)

    ' The three parameters cover every name in the where text, and all five DELETE statements
    ' share them.
    command.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
    command.AppendInParameter("Mandant", GetType(Short), man.Id)
    command.AppendInParameter("Position", GetType(Long), position)

    Return command

  End Function

  ''' <summary>
  ''' Removes one palette from a count list across the same five inventory tables, keyed on the
  ''' palette's Versandeinheit and BelegJahr plus ZaehllisteID, whatever the list position.
  ''' </summary>
  Public Shared Function DeletePaletteFromInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal zaehllisteID As Integer) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sb As New Text.StringBuilder
    Dim where As String

    where = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND ZaehllisteID = @ZaehllisteID;"
    '
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTEN_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENLADUNGSTRAEGER_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOS_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOSCHARGEN_IV, where.ToString)
    sb.AppendFormat(" DELETE FROM {0} WHERE {1} ", TABLE_PALETTENPOSSERIENNR_IV, where.ToString)

    Dim command As Renlarex.OfficeLine.Data.IGenericCommand
    command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)

    ' Binds Mandant, ZaehllisteID and the palette's two key values, which together cover the names
    ' in the where text.
    command.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
    command.AppendInParameter("Mandant", GetType(Short), man.Id)
    command.AppendInParameter("Versandeinheit", GetType(Long), palette.Versandeinheit)
    command.AppendInParameter("Belegjahr", GetType(Short), palette.Belegjahr)

    Return command

  End Function

  ''' <summary>
  ''' Records a palette in the inventory table for a count-list position, then stamps the main
  ''' palette row with that count list as AktuelleInventurBelegID. Both statements run in one batch.
  ''' If the main palette row does not exist, the UPDATE changes zero rows and the inventory row is
  ''' still inserted.
  ''' </summary>
  Public Shared Function PaletteSaveCommandInventur(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                             ByVal palette As Palette, ByVal zaehllisteID As Integer, ByVal position As Integer) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sb As New Text.StringBuilder
    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_IV)

    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), ""))
    sb.Append(", ZaehllisteID")
    sb.Append(", Position")
    sb.Append(", FreigabeStatus")
    sb.Append(") VALUES (")
    sb.Append(String.Format(paletteSqlInsertCommandTemplate(man, palette, False), "@"))
    sb.Append(", @ZaehllisteID")
    sb.Append(", @Position")
    sb.Append(", dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")
    sb.Append(");")
    ' The UPDATE reuses @Mandant, @Versandeinheit and @BelegJahr from paletteFillCommand, so no
    ' extra parameters are needed beyond ZaehllisteID.
    sb.AppendFormat(" UPDATE {0} SET AktuelleInventurBelegID = @ZaehllisteID WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr;", TABLE_PALETTEN)

    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    paletteFillCommand(man, palette, insertCommand, False)
    insertCommand.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
    insertCommand.AppendInParameter("Position", GetType(Integer), position)
    Return insertCommand
  End Function

  ''' <summary>
  ''' Writes a palette row for a print job. Unlike the other upserts it only inserts, and only when
  ''' no row with the same Mandant, DruckJobId and ID exists, so a repeated call leaves the existing
  ''' row unchanged.
  ''' </summary>
  Public Shared Function PaletteSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palette As Palette, ByVal druckJobId As Integer, ByVal druckJobIdSubID As Integer,
                                            ByVal belid As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal printConfig As PrintConfig) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sb As New Text.StringBuilder

    Dim where As String
    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand

    ' @DruckJobId and @ID are not added in this method. They must come from the print overload of
    ' paletteFillCommand, which also receives the job, sub id, document id, Erfassungsart and
    ' print configuration.
    where = "Mandant = @Mandant AND DruckJobId = @DruckJobId AND ID = @ID"

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
TABLE_PALETTEN_PRINT,
where)

    sb.Append(" BEGIN ")

    sb.AppendFormat(" INSERT INTO {0} ( ",
                    TABLE_PALETTEN_PRINT)
    ' The print rows use their own template, formatted with "" for columns and "@" for parameter
    ' names as with the other saves.
    sb.Append(String.Format(palettePrintSqlInsertCommandTemplate(man, palette, True), ""))
    sb.Append(", FreigabeStatus")
    sb.Append(", PpsVkVerursacherVorID")
    sb.Append(") VALUES (")
    sb.Append(String.Format(palettePrintSqlInsertCommandTemplate(man, palette, True), "@"))
    sb.Append(", dbo.abaGetFreigabeStatusPalette(@Mandant,@Versandeinheit,@BelegJahr,@IstFreigegeben)")
    ' PpsVkVerursacherVorID is resolved in the database from @PpsVkVerursacherBelPosID, so the
    ' fill call must supply that parameter as well.
    sb.Append(", dbo.abaGetPpsVkVerursacherVorID(@Mandant,@PpsVkVerursacherBelPosID)")
    sb.Append(")")
    sb.Append(" END ")

    insertCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)

    paletteFillCommand(man, palette, druckJobId, druckJobIdSubID, belid, erfassungsart, printConfig, insertCommand, True)

    Return insertCommand
  End Function

#End Region

#Region "Tracing - Funktionen"
  ''' <summary>
  ''' Inserts a trace row for a palette position with the given event type and TraceLevel. The
  ''' template takes no palette argument and is formatted into a column list and a parameter list in
  ''' the same order as the other saves.
  ''' </summary>
  Public Shared Function PalettePositionTracerSaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
                                                           ByVal palettePos As PalettePosition,
                                                           ByVal eventTyp As String,
                                                           ByVal eventLevel As Diagnostics.TraceLevel) As Renlarex.OfficeLine.Data.IGenericCommand

    Dim sb As New Text.StringBuilder
    sb.AppendFormat(" INSERT INTO {0} ( ",
TABLE_PALETTENPOS_TRACER)

    sb.Append(String.Format(palettePositionTracerSqlInsertCommandTemplate(), ""))
    sb.Append(") VALUES (")
    sb.Append(String.Format(palettePositionTracerSqlInsertCommandTemplate(), "@"))
    sb.Append(")")

    Dim insertCommand As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' palettePositionTracerFillCommand receives the event type and level along with the position,
    ' and it binds every parameter named by the template.
    palettePositionTracerFillCommand(man, palettePos, eventTyp, eventLevel, insertCommand)
    Return insertCommand
  End Function

#End Region

End Class
